' Drives a data-entry grid for one feature. LoadDataEntryGrid resets the form state, loads the
' form definition and the saved JSON into the grid, fills values derived from the geometry, and
' may arm an automatic accept timer. SetNewGeom is the later entry point when a new geometry
' arrives, and both feed UpdateGeomRelatedAttributes, which walks the grid rows and fills fields
' whose definition default is a token such as !AREA or !E. For pipe features,
' UpdatePipeConnectivity reads the current job file line by line to find nodes at each end of the
' pipe, or a pipe to connect into, and writes up/down references, cover levels and a pipe
' reference back to the grid. State lives in shared fields (_sGEOM, _sClass, _bNew and several
' flags) set during loading and read by the later methods.
Imports pelrito.pelritoMaths
Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Raised by UpdatePipeConnectivity with the node's WKT point, its reference, a JSON fragment
    ''' of its attributes and the class "CN", so the host can store a connector node.
    ''' </summary>
    Public Event eStoreConstructionPoint As eStoreConstructionPointEventHandler
    ''' <summary>
    ''' Raised by SnapToClosestBKGND with the point and a ByRef string that the handler fills with
    ''' comma-separated name:value pairs; if the string is left empty, the snap reports "False".
    ''' </summary>
    Public Event eSnapToNetwork As eSnapToNetworkEventHandler
    ''' <summary>
    ''' Reset to empty on every load, together with _bIsChild.
    ''' </summary>
    Private _sParentFOID As String

    ''' <summary>
    ''' Hidden on load; ReCalcScrollBar re-evaluates it once field visibility is settled.
    ''' </summary>
    Friend WithEvents myVScroll As System.Windows.Forms.VScrollBar

    ''' <summary>
    ''' Order matters here: the form definition must be in the grid before the GEOM row and the JSON
    ''' values are set, and the auto-entry and hidden-field passes run after the values exist. bNew
    ''' selects new-feature behaviour (default style, geometry fill, possible auto accept, title
    ''' "New ...") over edit behaviour (title "Edit ...").
    ''' </summary>
    Public Sub LoadDataEntryGrid(ByVal bNew As Boolean, ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sJSON As String)
        ShowDrainageFields()
        InitialSetup()

        _bNew = bNew                                'save args in private globals so we can use them elsewhere during the form's life
        _sClass = sClass
        _sFOID = sFOID
        _sGEOM = sGEOM

        ' Every load starts as a non-child feature with no parent.
        _bIsChild = False
        _sParentFOID = ""

        mySIP.Visible = False  'ensure SIP is closed

        lstDataEntry.ScrollWidth = pixels(32)   'HACK to shorts the SIP button column
        myVScroll.Visible = False
        panelBusy.Visible = False
        panelAutoAccepting.Visible = False

        _gbLoadedGeomAsAttributes = False

        ' Next is offered on the SIP by default; class names containing "JobCard" and the class
        ' "Settings" turn it off.
        _bShowNextOnSIP = True
        If sClass.Contains("JobCard") Or sClass = "Settings" Then
            _bShowNextOnSIP = False   'for jobcard, no SUBMIT allowed  - it's just SETTINGS now      
        End If

        'extract STYLE (if present) from JSON and use it to CONFIGURE the form
        _STYLE = pelritoUtils.ExtractJSONfield("_STYLE", sJSON)
        ' Only new features get the fallback style; an edit whose JSON has no _STYLE keeps an
        ' empty style.
        If bNew And _STYLE = "" Then
            _STYLE = "Blue,1" 'default for new only - edits use saved JSON field
        End If


        'read form layout spec into the SMART GRID
        LoadFormDefinitionIntoGrid(pelritoUtils.GetFormFilePath(sClass))

        'if geom present, load feature's TYPE and inforce REQUIREMENTS  
        If bNew And Not (_sFeatureType = "Point") And _sGEOM.StartsWith("POINT") Then
            ' This test reads _sFeatureType after the form definition is loaded. For example, a
            ' new "Linear" feature opened with a "POINT (...)" geometry starts with no geometry at
            ' all.
            _sGEOM = "" 'if new non point feature, then dont leave the point geom
        End If
        ' The GEOM row shows GetGeomStatus for the possibly cleared _sGEOM.
        SetGridField("GEOM", GetGeomStatus())   'no GPS, but WFS match (if job open)


        'LOAD JSON into attribute values
        LoadJSNintoGrid(sJSON)

        ' Both automatic passes run after LoadJSNintoGrid, so they act on the feature's loaded
        ' values.
        UpdateAutoEntryFields()
        UpdateAutoSetFields()

        'Read immediate save private flags
        ReadImmediateSaveFlags()

        ' Close conditions are read only for classes whose name starts with "DVI".
        If sClass.StartsWith("DVI") Then
            ReadCloseConditions()
        End If


        If bNew Then
            'only IF there is geom to snap to
            If sGEOM <> "" Then
                ' The argument keeps the original geometry even when _sGEOM was cleared above for
                ' a non-point feature. With no geometry attributes and no QA, only tokens that
                ' need the full geometry or the stored GPS values are filled; !AREA, !LENGTH and
                ' !QA keep their loaded values.
                UpdateGeomRelatedAttributes("", "", sGEOM)  'yes sGEOM not _sGEOM it has not yet been set elsewhere

                'attributes not in WFS but depends mainly on Geom e.g. AREA, LENGTH, E,N,Z, 
            End If

            'form.text for new
            Me.Parent.Text = "New " + sClass


            'so if we are preventing edits it is ok to automatically now save this feature here...
            If _bImmedieteSave And _sGEOM <> "" Then
                'BUT ensure there is no AUTOenter field with a default

                If sClass = "RD8K" Then
                    ' For class "RD8K", DoDepthTest runs instead of the auto-accept timer being
                    ' armed.
                    DoDepthTest() 'special case
                Else

                    'the accept is done in another timed context
                    If GetUnfilledMandatoryFields() = "" Then
                        ' The timer is armed only when GetUnfilledMandatoryFields returns an empty
                        ' string, meaning no mandatory field is left unfilled.
                        Me.TimerAutoAccept.Enabled = True
                    End If
                End If
            End If
            ' Builds the id of a new plot box from PlotSection, PlotRow and PlotNumber joined by
            ' "~", then "-" and the PTNUM setting; section "A", row "3", number "12" and PTNUM "7"
            ' give "A~3~12-7".
            If _bIsPlotBox And bNew Then
                _sFOID = GetGridField("PlotSection") & "~" & GetGridField("PlotRow") & "~" & GetGridField("PlotNumber") & "-" & GetConfigSetting("PTNUM")
            End If

        Else

            'form.text for edits
            Me.Parent.Text = "Edit " + sClass
        End If
        ' The sound plays on load in relocate mode or for plot boxes, for new and edited features
        ' alike.
        If _bRelocateMode Or _bIsPlotBox Then
            PlaySoundFile("Load.WAV")
        End If


        ' Paged forms refresh section counts and show only main sections before hiding fields,
        ' then always recompute the scroll bar. Unpaged forms recompute it only when
        ' HideAllHiddenFields returns True.
        If _bPaged Then
            UpdateSectionCounts()
            ShowMainHideSubSections()
            HideAllHiddenFields()
            ReCalcScrollBar()
        Else
            If HideAllHiddenFields() Then
                ReCalcScrollBar()
            End If
        End If

        ' New features flagged photo-then-save open the photo field's SIP straight away through
        ' JumpToPhotoField.
        If _bPhotoThenSave And bNew Then
            JumpToPhotoField()
        End If
    End Sub
    ''' <summary>
    ''' Returns the parsed point for a WKT string starting with "POINT", and the origin (0,0,0) for
    ''' any other geometry. So !E, !N and !Z on a line or polygon are written as "0.000".
    ''' </summary>
    Private Function GetWKTNode(ByVal sGEOM As String) As dPT3d
        Dim d As New dPT3d(0, 0, 0)
        If sGEOM.StartsWith("POINT") Then
            d = WKTtoPT(sGEOM)
        End If
        Return d
    End Function
    ''' <summary>
    ''' With empty geometry, a fixed pair list is used; otherwise the eSnapToNetwork handler
    ''' supplies the pairs. Each "name:value" pair sets the grid field of that name, so
    ''' "SECTION_CODE:NA_SEC,ROAD_UID:NA_ROAD" sets SECTION_CODE to NA_SEC and ROAD_UID to NA_ROAD.
    ''' Pairs without a colon are skipped. The "True"/"False" string returned is what the !CLOSESTBK
    ''' field receives.
    ''' </summary>
    Private Function SnapToClosestBKGND(ByVal sFullGEOM As String) As String
        Dim sReturn As String = ""
        If sFullGEOM = "" Then
            sReturn = "SECTION_CODE:NA_SEC,ROAD_UID:NA_ROAD"

        Else
            Dim dPT As New dPT3d(sFullGEOM)
            RaiseEvent eSnapToNetwork(dPT, sReturn)
        End If
        ' An empty reply changes no fields.
        If sReturn = "" Then
            Return "False"
        End If

        Dim sNameValues As String() = sReturn.Split(",")
        For Each sPair As String In sNameValues
            If sPair.Contains(":") Then
                SetGridField(getCSVField(0, sPair, ":"), getCSVField(1, sPair, ":"))
            End If
        Next
        Return "True"
    End Function
    ''' <summary>
    ''' Walks every grid row with the counter m and skips rows that isFieldValueRow reports as value
    ''' rows; the other rows hold the field definition JSON in column 1, and its "Default" token
    ''' picks what to write. Tokens needing geometry attributes, QA or full geometry are skipped
    ''' when that argument is empty, while !LAT, !LNG, !ALT, !ACC, !SATS and !HADAM are written on
    ''' every call.
    ''' </summary>
    Private Sub UpdateGeomRelatedAttributes(ByVal sGEOMattributes As String, ByVal sQA As String, ByVal sFullGEOM As String)
        Dim m As Integer = 0
        ' QA "PEN" overwrites the stored GPS position with -1, accuracy with 999 and satellites
        ' with 0 before the loop, so those fields show these values; !ACC becomes "999.00".
        If sQA = "PEN" Then
            ' ANY GEOM is SUSPECT!!!!
            _dptLatLng.X = -1
            _dptLatLng.Y = -1
            _dptLatLng.Z = -1
            _dAcc = 999
            _iSats = 0
        End If

        Dim r As Resco.Controls.SmartGrid.Row
        Dim s, sFieldName, sFieldDesc, sFieldValue As String
        For Each r In lstDataEntry.Rows
            ' The empty Then branch passes over value rows; definition rows are handled in Else.
            If isFieldValueRow(m) Then
            Else
                s = r(1).ToString().Trim()  'column 2 = JSON etc
                sFieldName = pelritoUtils.ExtractJSONfield("FieldName", s)
                sFieldDesc = pelritoUtils.ExtractJSONfield("FieldDesc", s)
                Select Case pelritoUtils.ExtractJSONfield("Default", s)
                    Case "!AREA"
                        If sGEOMattributes <> "" Then
                            sFieldValue = pelritoUtils.ExtractJSONfield("Area", sGEOMattributes)
                            ' When the description contains "Ha", the area is divided by 10000 and
                            ' given two decimals, so an Area of "12500" becomes "1.25".
                            If sFieldDesc.Contains("Ha") Then   ' if in the fielddesc then convert
                                sFieldValue = (ToDouble(sFieldValue) / 10000).ToString("0.00")
                            End If
                            SetGridField(sFieldName, sFieldValue)
                        End If
                    Case "!LENGTH"
                        If sGEOMattributes <> "" Then
                            sFieldValue = pelritoUtils.ExtractJSONfield("Length", sGEOMattributes)
                            SetGridField(sFieldName, sFieldValue)
                        End If
                    Case "!QA"
                        If sQA <> "" Then
                            SetGridField(sFieldName, sQA)
                        End If

                    Case "!E" 'Easting
                        If sFullGEOM <> "" Then
                            SetGridField(sFieldName, GetWKTNode(sFullGEOM).X.ToString("0.000"))
                        End If
                    Case "!N" 'Northing
                        If sFullGEOM <> "" Then
                            SetGridField(sFieldName, GetWKTNode(sFullGEOM).Y.ToString("0.000"))
                        End If
                    Case "!Z" 'Height or elevation
                        If sFullGEOM <> "" Then
                            SetGridField(sFieldName, GetWKTNode(sFullGEOM).Z.ToString("0.000"))
                        End If

                    '!LAT & !LNG
                    Case "!LAT"
                        ' Latitude comes from Y and longitude from X of the stored point, at eight
                        ' decimals.
                        SetGridField(sFieldName, _dptLatLng.Y.ToString("0.00000000"))

                    Case "!LNG"
                        SetGridField(sFieldName, _dptLatLng.X.ToString("0.00000000"))
                    Case "!ALT"
                        SetGridField(sFieldName, _dptLatLng.Z.ToString("0.000"))
                    Case "!ACC"
                        SetGridField(sFieldName, _dAcc.ToString("0.00"))
                    Case "!SATS"
                        SetGridField(sFieldName, _iSats.ToString("0"))
                    Case "!CLOSESTBK"
                        If sFullGEOM <> "" Then
                            SetGridField(sFieldName, SnapToClosestBKGND(sFullGEOM))
                        End If
                    Case "!HADAM"
                        SetGridField(sFieldName, GenDalvelorKey(sFullGEOM, sFieldName))
                End Select
            End If
            ' m stays in step with the For Each, so it is the row index passed to isFieldValueRow.
            m = m + 1   'inc the counter
        Next
    End Sub
    ''' <summary>
    ''' Each value row is preceded by its definition row, which holds the description in column 0
    ''' and the definition in column 1; the value row holds the value in column 0 and the field name
    ''' in column 1. Fills the four ByRef arguments from the first field whose definition contains
    ''' "Photo" and returns True; otherwise returns False and leaves them unchanged.
    ''' </summary>
    Private Function FindAPhotoField(ByRef sFieldName As String, ByRef sFieldDesc As String, ByRef sFieldValue As String, ByRef sFieldDef As String) As Boolean
        ' Starting at 1 keeps n - 1 a valid row index.
        For n = 1 To lstDataEntry.Rows.Count - 1
            If isFieldValueRow(n) Then
                Dim r As Resco.Controls.SmartGrid.Row = lstDataEntry.Rows(n - 1)
                sFieldDef = r(1)
                If sFieldDef.Contains("Photo") Then
                    sFieldDesc = r(0).ToString.Trim
                    r = lstDataEntry.Rows(n)
                    sFieldValue = r(0).ToString.Trim
                    sFieldName = r(1).ToString.Trim
                    Return True
                End If
            End If
        Next

        Return False


    End Function
    ''' <summary>
    ''' Handle of the started camera process, kept so KillYumaCameraApp can end it; it is Nothing
    ''' when none was started or after a kill.
    ''' </summary>
    Private _CameraProcess As Process
    ''' <summary>
    ''' Starts the camera executable at a fixed path and tells the user if the file is absent or the
    ''' start throws. On failure, _CameraProcess keeps its previous value.
    ''' </summary>
    Private Sub StartYumaCamera()
        Dim sAppPath As String = "c:\program files\Trimble\Camera\Yuma2Camera.exe"
        If Not System.IO.File.Exists(sAppPath) Then
            MessageBox.Show("Yuma Camera App not found")
            Return
        End If

        Dim ps As New ProcessStartInfo
        ps.FileName = sAppPath
        ps.Arguments = ""

        Try
            _CameraProcess = Process.Start(ps)
        Catch ex As Exception
            MessageBox.Show("Problem Starting Camera")
        End Try
    End Sub
    ''' <summary>
    ''' Errors from Kill, such as the process having already exited, are ignored, and the handle is
    ''' cleared either way, so a second call returns at once.
    ''' </summary>
    Private Sub KillYumaCameraApp()
        If _CameraProcess Is Nothing Then
            Return
        End If

        Try
            _CameraProcess.Kill()
        Catch ex As Exception

        End Try
        _CameraProcess = Nothing
    End Sub
    ''' <summary>
    ''' Reads two comma-separated values from a text file in the temp folder and writes the first to
    ''' Review and the second to PlotSize; "OK,4" sets Review to "OK" and PlotSize to "4". Does
    ''' nothing if the file is absent.
    ''' </summary>
    Private Sub DoAdditionalPlotBoxStuff()
        Dim sTemp As String = GetTempFolder() & "\pelritoPreview.txt"
        'in takephotocell click on plotbox we write 2 COMMA separated values to here
        'we read them out and update the attributes - 
        'during the photo we will use the real time WRITTENSIZe value to display ongoing results

        If System.IO.File.Exists(sTemp) Then
            Dim sText As String = pelritoUtils.ReadCompleteFile(sTemp)
            SetGridField("Review", getCSVField(0, sText, ","))
            SetGridField("PlotSize", getCSVField(1, sText, ","))
        End If
    End Sub
    ''' <summary>
    ''' Opens the SIP for the first photo field only while its value is empty, so an existing photo
    ''' is not replaced.
    ''' </summary>
    Private Sub JumpToPhotoField()
        Dim sFieldName As String = "", sFieldDesc As String = "", sFieldValue As String = "", sFieldDef As String = ""

        'FIND THE PHOTO FIELD AND JUMP TO IT 
        If FindAPhotoField(sFieldName, sFieldDesc, sFieldValue, sFieldDef) Then
            If sFieldValue = "" Then ' Do NOT Add Photo if there is a value
                ShowAppropiateSIP(sFieldName, sFieldDesc, sFieldValue, sFieldDef)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores the new geometry, refreshes the GEOM row and the geometry-derived fields, and jumps
    ''' to the photo field for an edited plot box. Under immediate save, it arms the auto-accept
    ''' timer when no mandatory field is unfilled, without the non-empty geometry and RD8K checks
    ''' made on load. A pending delayed capture field is then completed through the SIP handler with
    ''' "Captured" and cleared, so it fires once.
    ''' </summary>
    Public Sub SetNewGeom(ByVal sGEOM As String, ByVal sGEOMattributes As String, ByVal sQA As String)
        _sGEOM = sGEOM
        SetGridField("GEOM", GetGeomStatus()) 'gps and WFS match
        UpdateGeomRelatedAttributes(sGEOMattributes, sQA, sGEOM)
        If _bIsPlotBox And Not _bNew Then
            JumpToPhotoField()
        End If

        If _bImmedieteSave Then

            'AND SO NOW - SAVE THE EDIT AUTOMATICALLY
            'ACCEPT action as if accept button pressed
            If GetUnfilledMandatoryFields() = "" Then
                Me.TimerAutoAccept.Enabled = True
            End If

        End If
        If _sDelayedCaptureField <> "" Then
            mySIP_eSIPcomplete(True, _sDelayedCaptureField, "Captured", True)
            _sDelayedCaptureField = ""
        End If
    End Sub
    ''' <summary>
    ''' Case-insensitive test, since the input is upper-cased, against a fixed list of node class
    ''' names; it picks out manhole-type features in the job file. "CN" is the class given to
    ''' connector nodes raised by UpdatePipeConnectivity.
    ''' </summary>
    Private Function isManholeTypeFeature(ByVal sFeature As String) As Boolean
        Select Case sFeature.ToUpper
            Case "MANHOLE" : Return True
            Case "CATCHPIT" : Return True
            Case "BIFURACTION" : Return True
            Case "GHOST NODE" : Return True
            Case "GRIP INLET" : Return True
            Case "GULLY" : Return True
            Case "INLET" : Return True
            Case "INSPECTION CHAMBER" : Return True
            Case "INTERCEPTOR" : Return True
            Case "PUMPING STATION" : Return True
            Case "RODDING EYE" : Return True
            Case "SOAKAWAY" : Return True
            Case "PHANTOM NODE" : Return True
            Case "FLOW CONTROL DEVICE" : Return True
            Case "CN" : Return True   'shorthand for temp connector node
            Case "END OF ACCO" : Return True
            Case "END OF BEENIE" : Return True
            Case "END OF CHANNEL" : Return True
            Case "END OF DITCH" : Return True
            Case "END OF INFORMAL" : Return True
            Case "END OF KERB" : Return True
            Case "MARKER POST" : Return True
            Case "OIL SEPERATOR" : Return True
            Case "OTHERSPECIALCHAMBER" : Return True
            Case "OUTFALL" : Return True
            Case "OUTLET" : Return True
            Case "START OF ACCO" : Return True
            Case "START OF BEENIE" : Return True
            Case "START OF CHANNEL" : Return True
            Case "START OF DITCH" : Return True
            Case "START OF INFORMAL" : Return True
            Case "START OF KERB" : Return True
            Case "STCMH" : Return True
        End Select
        Return False

    End Function
    ''' <summary>
    ''' The same upper-cased test for the class names treated as pipes; it gates
    ''' UpdatePipeConnectivity and the search in FindConnectingPipeDetails.
    ''' </summary>
    Private Function isPipeTypeFeature(ByVal sFeature As String) As Boolean
        Select Case sFeature.ToUpper
            Case "PIPE" : Return True
            Case "PIPE CONNECTION" : Return True
            Case "SURFACEITEMS" : Return True
            Case "DRAIN" : Return True
            Case "STCPIPE" : Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Reads the current job file one line per feature JSON and, for manhole-type classes, compares
    ''' the point with the feature's point in plan only, ignoring Z. A match closer than 0.01 fills
    ''' the reference, cover level and sketch through the special field names. The loop does not
    ''' stop at a match, so when several nodes are that close, the last in the file wins.
    ''' </summary>
    Private Function FindMHDetails(ByVal dPT As dPT3d, ByRef sMhRef As String, ByRef dCovLevel As Double, ByRef sSketch As String) As Boolean
        Dim bFound As Boolean = False
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sJob)
        While (True)
            Dim s As String = sr.ReadLine()
            If s Is Nothing Then
                ' End of the file, so exit the loop.
                Exit While
            End If
            If isManholeTypeFeature(pelritoUtils.ExtractJSONfield("_CLASS", s)) Then
                Dim d2 As dPT3d
                Dim sOldWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", s)
                d2 = WKTtoPT(sOldWKT)
                If GetDist(dPT.X, dPT.Y, d2.X, d2.Y) < 0.01 Then
                    sMhRef = pelritoUtils.ExtractJSONfield(pelritoUtils.GetSpecialFieldName("MHRef"), s)
                    dCovLevel = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield(pelritoUtils.GetSpecialFieldName("CoverLevel"), s))
                    sSketch = pelritoUtils.ExtractJSONfield(pelritoUtils.GetSpecialFieldName("Sketch"), s)
                    bFound = True
                End If
            End If
        End While
        sr.Close()
        Return bFound
    End Function
    ''' <summary>
    ''' Finds pipe-type features in the job file passing within 0.5 of the point and records each as
    ''' "class:ref:WKT" of the nearest point on it, along with its chainage. A single hit is used
    ''' directly; with several, the user is asked pipe by pipe, and declining all returns False.
    ''' After a final confirmation, dPT is set from the snapped point, the reference becomes
    ''' "CNxxxx", the cover level 0, and the connected pipe ref is returned.
    ''' </summary>
    Private Function FindConnectingPipeDetails(ByRef dPT As dPT3d, ByRef sMhRef As String, ByRef dCovLevel As Double, ByRef sConnectedPipeRef As String) As Boolean
        Dim iFoundCount As Integer = 0
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sJob)
        Dim dTolerance = 0.5
        Dim dChn As Double = -1
        Dim dLastXYZ As New dPT3d
        Dim sResults As New List(Of String)
        Dim dChns As New List(Of Double)
        While (True)                    'count the number of  pipe touching the clicked POINT 
            Dim sLine As String = sr.ReadLine()
            If sLine Is Nothing Then
                ' End of the file, so exit the loop.
                Exit While
            End If

            'find a pipe type feature with vertex(s) close to the click
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If isPipeTypeFeature(sClass) Then
                Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                Dim sPipeRef As String = pelritoUtils.ExtractJSONfield(pelritoUtils.GetSpecialFieldName("PipeRef"), sLine)
                Dim aPTS As New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sWKT, aPTS)
                Dim dTotalLength As Double = pelritoMaths.CalcTotalLength(aPTS)
                Dim dChnOnLine As Double = 0
                Dim dDistToLine As Double = 0

                'find closest point down the line 
                If pelritoMaths.CalcChainageDownLine(aPTS, dPT, dChnOnLine, dDistToLine) Then
                    ' The distance may come back signed, so its absolute value is tested against
                    ' the tolerance.
                    If Math.Abs(dDistToLine) < dTolerance Then
                        dChn = dChnOnLine
                        dLastXYZ = CalcXYDownLine(aPTS, dChn)
                        iFoundCount = iFoundCount + 1
                        sResults.Add(sClass & ":" & sPipeRef & ":" & dLastXYZ.asWKT)
                        dChns.Add(dChn)
                    End If
                End If
            End If
        End While

        sr.Close()


        If iFoundCount = 0 Then
            Return False      ' no pipe found
        Else
            Dim sSelected As String = "" ' for single find then the one - for more than one then the chosen string (multiple found then prompt) 
            If iFoundCount = 1 Then
                sSelected = sResults.First
            ElseIf iFoundCount > 1 Then
                'prompt for which pipe to use
                For Each s As String In sResults
                    If MessageBox.Show("Snap to " & s.Replace(":", Environment.NewLine), "Multiple Pipe Selection", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                        sSelected = s
                        ' The WKT is the third colon-separated part of the chosen string; the
                        ' chainage is found by the string's position in sResults.
                        dLastXYZ = WKTtoPT(getCSVField(2, s, ":"))
                        dChn = dChns(sResults.IndexOf(s))
                        Exit For
                    End If
                Next
                If sSelected = "" Then     'no pipe selected
                    Return False
                End If
            End If

            'from here a single pipe has been selected
            If MessageBox.Show("Insert Connection Node at chn" & dChn.ToString("0.0") & " on " & sSelected.Replace(":", Environment.NewLine), "Pipe Connection", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> Windows.Forms.DialogResult.Yes Then
                Return False
            End If

            dPT.clone(dLastXYZ)
            sMhRef = "CNxxxx"    'unknown
            dCovLevel = 0
            sConnectedPipeRef = getCSVField(1, sSelected, ":")
            Return True
        End If

    End Function
    ''' <summary>
    ''' Counts job-file lines whose UpRef field equals the given reference, meaning pipes already
    ''' leaving that node.
    ''' </summary>
    Private Function FindNumPipesFromMH(ByVal sMhRef As String) As Integer
        Dim iCount As Integer = 0
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(sJob)
        While (True)
            Dim s As String = sr.ReadLine()
            If s Is Nothing Then
                ' End of the file, so exit the loop.
                Exit While
            End If
            If pelritoUtils.ExtractJSONfield(pelritoUtils.GetSpecialFieldName("UpRef"), s) = sMhRef Then
                iCount = iCount + 1
            End If
        End While
        sr.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' The new pipe ref is the upstream reference, "-", and the existing count plus one; node
    ''' "MH12" with two pipes already listed gives "MH12-3".
    ''' </summary>
    Private Sub SetManholePipeRef()
        Dim sManholeRef As String = GetGridField(pelritoUtils.GetSpecialFieldName("UpRef"))
        Dim iPipeCount As Integer = FindNumPipesFromMH(sManholeRef)
        iPipeCount = iPipeCount + 1
        Dim sPipeRef As String = sManholeRef + "-" + iPipeCount.ToString
        SetGridField(pelritoUtils.GetSpecialFieldName("PipeRef"), sPipeRef)
    End Sub

    ''' <summary>
    ''' Clears the slot "Dual&lt;n&gt;.JPG" in the temp folder first, so an empty sketch name leaves
    ''' the slot empty rather than showing an older sketch. The sketch is copied from the current
    ''' job file's folder; a failed delete or a missing sketch is reported and stops the copy.
    ''' </summary>
    Private Sub CopySketchToDualView(sSketchName As String, sDualNumber As String)
        Dim sFile As String = GetTempFolder() & "\Dual" & sDualNumber & ".JPG"
        If Not DeleteFile(sFile) Then
            MessageBox.Show("Unable to Clear View Space:" & sDualNumber)
            Return
        End If

        If sSketchName = "" Then
            Return ' no sketch name so leave no photo - ok
        End If

        Dim sPhotoPath As String = System.IO.Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob()) & "\" & sSketchName
        If Not System.IO.File.Exists(sPhotoPath) Then
            MessageBox.Show("Not Found:" & sPhotoPath)
            Return
        End If
        CopyFile(sPhotoPath, sFile)
    End Sub

    ''' <summary>
    ''' Joins JSON pairs for the connector node: its reference, the connected pipe, and
    ''' easting/northing from the point's X and Y at three decimals.
    ''' </summary>
    Private Function BuildConnectorNodeJSON(sMHRef As String, sConnectedPipeRef As String, dPt As pelritoMaths.dPT3d) As String
        Dim s As String = mkJSONpair(pelritoUtils.GetSpecialFieldName("MHRef"), sMHRef)
        s = s & "," & mkJSONpair(pelritoUtils.GetSpecialFieldName("ConnectedPipe"), sConnectedPipeRef)
        s = s & "," & mkJSONpair("EASTING", dPt.X.ToString("0.000"))
        s = s & "," & mkJSONpair("NORTHING", dPt.Y.ToString("0.000"))
        Return s
    End Function
    ''' <summary>
    ''' Works only for pipe classes with at least two vertices. The first vertex must sit on a
    ''' manhole-type node; the last may sit on one, or else on another pipe, where a connector node
    ''' is then raised. Writes up/down refs and cover levels, copies each end's sketch into dual
    ''' views 1 and 2, and assigns a pipe ref when the grid has none. Returns False with a message
    ''' when an end cannot be resolved.
    ''' </summary>
    Public Function UpdatePipeConnectivity() As Boolean
        If Not isPipeTypeFeature(_sClass) Then
            Return False    'non pipes no longer checked
        End If

        Dim dPT As New List(Of pelritoMaths.dPT3d)
        If pelritoMaths.WKTtoPTS(_sGEOM, dPT) < 2 Then
            Return False
        End If

        Dim sMhRef As String = ""
        Dim sMHRefDn As String = ""
        Dim sSketch2 As String = ""
        Dim dCovLevel As Double = 0
        Dim dCovLevelDn As Double = 0
        Dim sSketch1 As String = ""
        If Not FindMHDetails(dPT.First, sMhRef, dCovLevel, sSketch1) Then
            MessageBox.Show("No Up Found")
            Return False
        End If
        If Not FindMHDetails(dPT.Last, sMHRefDn, dCovLevelDn, sSketch2) Then
            Dim sPipeRefDisconnected As String = ""
            If Not FindConnectingPipeDetails(dPT.Last, sMHRefDn, dCovLevelDn, sPipeRefDisconnected) Then
                MessageBox.Show("No Down MH or Pipe Found")
                Return False
            Else 'simulate creation of the connected node
                ' FindConnectingPipeDetails moved the last vertex onto the other pipe, so the
                ' geometry is rebuilt to end at that connection point.
                _sGEOM = PolyLinetoWKT(dPT, False)
                ' The placeholder takes the upstream reference: upstream "MH12" turns "CNxxxx"
                ' into "CNMH12".
                sMHRefDn = sMHRefDn.Replace("xxxx", sMhRef)

                ' Its class "CN" is one that isManholeTypeFeature accepts.
                RaiseEvent eStoreConstructionPoint(dPT.Last.asWKT, sMHRefDn, BuildConnectorNodeJSON(sMHRefDn, sPipeRefDisconnected, dPT.Last), "CN")
            End If
        End If
        SetGridField(pelritoUtils.GetSpecialFieldName("UpRef"), sMhRef)
        SetGridField(pelritoUtils.GetSpecialFieldName("UpCovLev"), dCovLevel.ToString("0.000"))

        CopySketchToDualView(sSketch1, "1")

        SetGridField(pelritoUtils.GetSpecialFieldName("DnRef"), sMHRefDn)
        SetGridField(pelritoUtils.GetSpecialFieldName("DnCovLev"), dCovLevelDn.ToString("0.000"))


        CopySketchToDualView(sSketch2, "2")

        ' An existing pipe reference is kept; only an empty one is generated.
        If GetGridField(pelritoUtils.GetSpecialFieldName("PipeRef")) = "" Then
            SetManholePipeRef()
        End If
        Return True
    End Function
    Private Sub SwapValues(ByVal sField1 As String, ByVal sField2 As String)
        Dim s1 As String = GetGridField(sField1)
        Dim s2 As String = GetGridField(sField2)
        SetGridField(sField1, s2)
        SetGridField(sField2, s1)
    End Sub
    ''' <summary>
    ''' Reverses the vertex order and swaps each up/down pair (reference, cover level, depth,
    ''' invert) so the attributes follow the new direction. The pipe ref is then regenerated from
    ''' the new upstream reference even if one was set. Returns with no change for fewer than two
    ''' vertices.
    ''' </summary>
    Private Sub SwapManholeRefs()
        Dim dPT As New List(Of pelritoMaths.dPT3d)
        If pelritoMaths.WKTtoPTS(_sGEOM, dPT) < 2 Then
            Return 'no pipe no geom to be reversed
        End If
        dPT.Reverse()
        _sGEOM = PolyLinetoWKT(dPT, False)
        SwapValues(pelritoUtils.GetSpecialFieldName("UpRef"), pelritoUtils.GetSpecialFieldName("DnRef"))
        SwapValues(pelritoUtils.GetSpecialFieldName("UpCovLev"), pelritoUtils.GetSpecialFieldName("DnCovLev"))
        SwapValues(pelritoUtils.GetSpecialFieldName("UpDepth"), pelritoUtils.GetSpecialFieldName("DnDepth"))
        SwapValues(pelritoUtils.GetSpecialFieldName("UpInv"), pelritoUtils.GetSpecialFieldName("DnInv"))
        SetManholePipeRef()

    End Sub
    Public Sub SetNewFieldValue(sField As String, sValue As String)
        ' "_STYLE" goes to the form's style field rather than a grid row; every other name goes to
        ' the grid.
        If sField = "_STYLE" Then
            _STYLE = sValue
            Return
        End If

        SetGridField(sField, sValue)

    End Sub
    ''' <summary>
    ''' Returns the stored geometry. With none, it returns an empty WKT shell for "Linear" or "Area"
    ''' features, and an empty string for any other type, points included.
    ''' </summary>
    Public Function GetCurrentGeom() As String
        If _sGEOM <> "" Then
            Return _sGEOM
        End If
        If _sFeatureType = "Linear" Then
            Return "LINESTRING()"
        ElseIf _sFeatureType = "Area" Then
            Return "POLYGON()"
        End If
        Return ""
    End Function

End Class
