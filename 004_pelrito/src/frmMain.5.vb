Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Collections.Generic
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports pelritoMaths
Imports System.Drawing

Imports System.Windows.Forms

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub ProcessSettingsChanges(bSettingsSave As Boolean)
        Dim sPort, sAH, sAH2, sTrac As String
        Dim sSound, sRec As String
        sPort = GetConfigSetting("LASERPORT")
        Dim sMisc As String
        sMisc = GetConfigSetting("MISCPORT")

        ' The laser starts only when LASERPORT or MISCPORT names a port other than "Off" and the
        ' laser is not already running, so a settings save does not restart it.
        If (((sPort <> "" And sPort <> "Off") Or (sMisc <> "" And sMisc <> "Off")) AndAlso NMEA.bLaserON = False) Then 'a port specified and the laser not running
            NMEA.pelritoLoadConfig()
            NMEA.StartLaser()
        End If

        sAH = GetConfigSetting("ANTENNAHGT")
        If sAH <> "" Then _dAH = ToDouble(sAH) Else _dAH = 0
        ' Antenna height is ANTENNAHGT plus the first "|" field of ANTENNAOFF, e.g. "2.0" and
        ' "0.15|x" give 2.15.
        sAH2 = GetConfigSetting("ANTENNAOFF")
        If sAH2 <> "" Then
            If sAH2.Contains("|") Then sAH2 = getCSVField(0, sAH2, "|")
            _dAH += ToDouble(sAH2)
        End If

        Dim sPPfeat As String
        sPPfeat = GetConfigSetting("POSTPRO")
        If sPPfeat = "Yes" Then
            _bRecordSSF = True
        Else
            _bRecordSSF = False
        End If

        ' Both pen modes are cleared before parsing, so changing PENRECORD drops the old mode.
        ' Only the "Active" and "Rapid" prefixes set them.
        _bAlwaysRecordFromMap = False
        _bRapidRecordFromMap = False
        sRec = GetConfigSetting("PENRECORD")
        If sRec.StartsWith("Active") Then _bAlwaysRecordFromMap = True
        If sRec.StartsWith("Rapid") Then _bRapidRecordFromMap = True

        sTrac = GetConfigSetting("TARGETACC")
        If sTrac <> "" Then _dTargetAccuracy = ToDouble(sTrac)
        Dim sTrac2 As String
        sTrac2 = GetConfigSetting("ABSTARGETACC")
        If sTrac2 <> "" Then _dAbsoluteAccuracy = ToDouble(sTrac2)

        ' A GPSBEEPS value outside these four leaves _iPlayGPSSound as it was.
        sSound = GetConfigSetting("GPSBEEPS")
        If sSound = "No Beeps" Then _iPlayGPSSound = 0
        If sSound = "In Tolerance" Then _iPlayGPSSound = 1
        If sSound = "Out of Tolerance" Then _iPlayGPSSound = 2
        If sSound = "Both" Then _iPlayGPSSound = 3

        If GetConfigSetting("DELAYEDGPS") = "True" Then
            _bCheckForDelayedGPS = True
        Else
            _bCheckForDelayedGPS = False
        End If

        ' SENDNMEA "True" gives 1 and "XYZ" gives 2; other values leave _iSendNMEAToBT as it was.
        If GetConfigSetting("SENDNMEA") = "True" Then _iSendNMEAToBT = 1
        If GetConfigSetting("SENDNMEA") = "XYZ" Then _iSendNMEAToBT = 2

        ' Only a settings save raises the battery event; the first GPS start passes False.
        If bSettingsSave Then BatteryEvent("SettingsChange")

    End Sub


    Private Sub ShowGPS()
        ' A Static local keeps this flag for the life of the form. GPS loading, the coordinate
        ' transformer and tracking start once, and later calls only toggle visibility.
        Static bGPSstarted As Boolean = False

        ' Position and size are worked out on every call, so the panel follows the current menu
        ' layout.
        GetGPSControl().Left = 12
        GetGPSControl().Width = myMenu.Width - 24
        GetGPSControl().Top = myMenu.GetRowPos(4)
        GetGPSControl().Height = myMenu.GetRowHeight(1)
        If isPC() Then GetGPSControl().Height = myMenu.GetRowHeight(2)
        'correctly resize the NMEA window for BT Receiver (visual studio and winmo5 - like on the skidsteer)
        If isLandscape() = True And isSplitView() = False Then
            GetGPSControl().Top = myMenu.GetRowPos(0)
        End If

        'This side of it runs once, the first time GPS Window of panel shown
        If bGPSstarted = False Then
            bGPSstarted = True
            GetGPSControl().Visible = True
            GetGPSControl().BringToFront()
            GetGPSControl().Refresh()
            GPSkmtLoadGPS()
            GPSkmtLoadCoordTransformer()
            GPSkmtStartTracking()
            ProcessSettingsChanges(False)
        Else
            GetGPSControl().Visible = Not GetGPSControl().Visible
        End If

    End Sub


    Private Sub PostDataEntryReturnToAppropiateScreen(bNew As Boolean)
        _bInRecordingProcess = False
        _bAsBuiltMode = False
        If bNew = True Then
            If _bRecordFromMap = True Then
                ShowMapView(True)
                myMapView.JobRedraw(False)
            Else
                GoHome()
            End If
        Else
            If (_bEditedFromMainMenu = True) Then
                _bEditedFromMainMenu = False
                GoHome()
            ElseIf (_bEditedFromMap = True) Then
                ShowMapView(True)
            Else
                ShowDataView()
            End If
        End If
    End Sub

    ''' <summary>
    ''' "+1" increments the class counter and returns the value before the increment, e.g. stored 4
    ''' writes 5 and returns "4". "READ" returns the file with line breaks removed and outer commas
    ''' trimmed. "CLR" deletes the file and returns "0". "EXIST" returns "True" or "". Any other
    ''' sFunc returns "".
    ''' </summary>
    Private Function UpdateMetrics(sClass As String, sFunc As String) As String
        Dim slfn As String
        Dim iCount As Integer
        slfn = GetMyDaldarixFolder() & "\K-metrics.txt"

        UpdateMetrics = ""
        If sFunc = "+1" Then
            iCount = ToInt(GetSetting(sClass, slfn, -1))
            SetSetting(sClass, (iCount + 1).ToString, slfn)
            Return iCount.ToString 'show if we're updating
        End If

        If sFunc = "READ" Then
            UpdateMetrics = ReadCompleteFile(slfn)
            UpdateMetrics = UpdateMetrics.Replace(Environment.NewLine, "").Trim(","c) 'cleanup file
        End If

        If sFunc = "CLR" Then
            If System.IO.File.Exists(slfn) = True Then System.IO.File.Delete(slfn)
            UpdateMetrics = "0"
        End If

        If sFunc = "EXIST" Then
            If System.IO.File.Exists(slfn) = True Then UpdateMetrics = "True"
        End If
    End Function

    Private Sub ResetAppHeader()
        Me.Text = GetAppName()
    End Sub
    Private Sub myMapView_eCapturePointForPostPro(ByVal X As Double, ByVal y As Double, ByVal Z As Double) Handles myMapView.eCapturePointForPostPro
        GPSRecordPPdata(X, y, Z)
    End Sub

    Private Sub myMapView_eFullScreenRequest() Handles myMapView.eFullScreenRequest

        If GetConfigSetting("WORKFLOW").ToUpper = "LANDSCAPE" Then Exit Sub 'ignore landscape settings, always go up full screen
        If GetConfigSetting("WORKFLOW").ToUpper = "GOLF" Then Exit Sub 'ignore Golf settings, always go up full screen
        If GetConfigSetting("PREVENTFULLSCREEN") = "True" Then Exit Sub

        If isLandscape() Then Exit Sub 'if the app is already showing Landscape, this control does not make sense

        'Managed way to proactively change window sizes
        Dim iInput As Integer
        ' askQuestion returns the 1-based position of the answer: Portrait gives mode 1, Landscape
        ' mode 2 and Normal mode 0. Any other answer leaves the mode unchanged.
        iInput = myPopup.askQuestion("Select Full Screen Mode", "Portrait,Landscape,Normal")
        If iInput = 1 Then myMapView.SetFullScreenMode(1)
        If iInput = 2 Then myMapView.SetFullScreenMode(2)
        If iInput = 3 Then myMapView.SetFullScreenMode(0)
    End Sub

    Private Sub myMapView_eOverlayManager(ByVal iZoomLevel As Integer) Handles myMapView.eOverlayManager
        Dim myOverMan As frmOverMan2 = Nothing
        If (myOverMan Is Nothing) = False AndAlso myOverMan.IsDisposed Then myOverMan = Nothing
        myOverMan = New frmOverMan2
        myOverMan.initOverMap(iZoomLevel)
        myOverMan.ShowDialog()
        Dim sZoom As String
        ' The chosen overlay is read before Dispose. An empty value means the dialog was
        ' cancelled.
        sZoom = myOverMan.sZoomOverlay
        myOverMan.Dispose()

        If sZoom <> "" Then myMapView.ZoomToOverlay(sZoom) 'zoom to the selected overlay - if empty then was cancelled.
        ' The style is reset even on cancel, since the manager may have changed it.
        myMapView.ResetMasterMapStyle() 'overlay manager changes this 
    End Sub

    Private Sub myMapView_eProgress(ByVal sMSG As String) Handles myMapView.eProgress
        If sMSG = "TOGGLENMEA" Then
            NMEA.Visible = Not NMEA.Visible
            NMEA.Top = 0
            NMEA.BringToFront()
        End If
        If sMSG = "LOCK" Then
            panelLock.BringToFront()
            panelLock.Dock = DockStyle.Fill
            panelLock.Visible = True
        End If
        If sMSG = "DELETEMAPFEATURE" Then 'mostly just to do a map redraw and unselect the current deleted feature
            Dim acurfeature As pelritoDataEngine.pelritoFeature
            acurfeature = myMapView.GetSelectedFeature()
            ' The feature is removed before the redraw, so the redraw no longer draws or selects
            ' it.
            _myDataEngine.DeleteFeature(acurfeature)
            myDataView.SetOutOfDateFlag() 'force the data view to check for recent changes
            myMapView.FullMapRedraw(True)
        End If
        If sMSG.StartsWith("SIP ") = True Then
            Dim sSIP As String
            ' The label is the text after "SIP ", e.g. "SIP Distance" asks "Enter Distance" for up
            ' to 8 numeric characters. The whole message goes back so the map can tell which field
            ' it answers.
            sSIP = QuickSIP("Enter " & sMSG.Substring(4), "", "FieldType:""Numeric"",FieldLength:""8""")
            myMapView.update2distForm(sMSG, sSIP)
        End If
    End Sub
    ''' <summary>
    ''' Each cache entry is one text file per field under Cache; a missing file reads as "".
    ''' </summary>
    Private Function GetCacheEntry(sField As String) As String
        Dim sPath, sW As String
        sPath = GetMyDaldarixFolder() & "\" & "Cache" & "\" & sField & ".txt"
        If System.IO.File.Exists(sPath) = False Then Return ""

        sW = pelritoUtils.ReadCompleteFile(sPath)
        Return sW
    End Function
    Private Sub SetCacheEntry(sField As String, sValue As String)
        Dim sPath As String
        sPath = GetMyDaldarixFolder() & "\" & "Cache" & "\" & sField & ".txt"
        pelritoUtils.WriteCompleteFile(sPath, sValue)
    End Sub
    ''' <summary>
    ''' Returns JSON pairs without braces, so the caller appends them after a comma. Each call
    ''' consumes DEER_GROUP and stores the next number, e.g. an empty cache gives group 1 and stores
    ''' 2.
    ''' </summary>
    Private Function GenDeerJSON() As String
        Dim sJSON As String
        sJSON = ""
        sJSON &= pelritoUtils.mkJSONpair("EDITTED", LongReadableDateAndTime(DateTime.Now)) & ","
        sJSON &= pelritoUtils.mkJSONpair("DEVICEID", GetConfigSetting("DEVICE")) & ","
        sJSON &= pelritoUtils.mkJSONpair("USERNAME", GetConfigSetting("USERNAME")) & ","
        sJSON &= pelritoUtils.mkJSONpair("COUNT_ID", GetCacheEntry("COUNT_ID")) & ","
        sJSON &= pelritoUtils.mkJSONpair("HELI_ID", GetCacheEntry("HELI_ID")) & ","
        sJSON &= pelritoUtils.mkJSONpair("DAY_ID", GetCacheEntry("DAY_ID")) & ","
        sJSON &= pelritoUtils.mkJSONpair("NAVIGATOR", GetCacheEntry("NAVIGATOR")) & ","
        sJSON &= pelritoUtils.mkJSONpair("JOB_NAME", pelritoDataEngine.GetCurrentJob()) & ","
        Dim sDeerGroup As String
        sDeerGroup = GetCacheEntry("DEER_GROUP")
        If sDeerGroup = "" Then sDeerGroup = "1"
        sJSON &= pelritoUtils.mkJSONpair("DEER_GROUP", sDeerGroup)
        SetCacheEntry("DEER_GROUP", (ToInt(sDeerGroup) + 1).ToString)
        Return sJSON
    End Function
    Private Sub myMapView_eStoreConstructionLine(ByVal sGEOM As String, ByVal sConstructionJSON As String, ByVal sFeature As String) Handles myMapView.eStoreConstructionLine
        Dim fn As String
        ' The feature ID is the first 12 digits of the tick count. With an 18-digit tick count
        ' those digits change every 10^6 ticks, so the ID has a resolution of 0.1 s.
        fn = System.DateTime.Now.Ticks.ToString.Substring(0, 12)
        ' Laser features skip class styling: they are always red, width 3, and carry no DATE_TIME.
        If sFeature.StartsWith("Laser") Then
            Dim sLaserResult As String
            sLaserResult = "_STYLE:""Red,3"""
            If sConstructionJSON <> "" Then sLaserResult = sLaserResult & "," & sConstructionJSON
            _myDataEngine.StoreNewFeature(sFeature, fn, sGEOM, sLaserResult)
            myMapView.JobRedraw(False)
            Exit Sub
        End If

        Dim sSTYLE As String
        Dim sJSON, sDate As String
        sSTYLE = _myDataEngine.GetFeatureStyling(sFeature)
        If sSTYLE = "" Then sSTYLE = "Blue,1" 'unstyled feature - assume blue line for now
        sDate = StandardDate(DateTime.Now, True)
        sJSON = "_STYLE:""" & sSTYLE & """,DATE_TIME:""" & sDate & """"
        If sConstructionJSON <> "" Then sJSON = sJSON & "," & sConstructionJSON

        ' Deer fields go after the construction JSON, and each DEER_COUNT line advances the group
        ' counter.
        If sFeature = "DEER_COUNT" Then
            sJSON &= "," & GenDeerJSON()
        End If
        _myDataEngine.StoreNewFeature(sFeature, fn, sGEOM, sJSON)

        myMapView.JobRedraw(False)
    End Sub

    ''' <summary>
    ''' Returns True only when WORKFLOW is exactly "Inspection", the class is not an inspection
    ''' itself, and "&lt;class&gt;-Inspection" has a form file, e.g. "Tank" gives "Tank-Inspection".
    ''' sNewChildFeature is set even when the form is missing.
    ''' </summary>
    Private Function AddInspection(sClass As String, ByRef sNewChildFeature As String) As Boolean
        AddInspection = False

        If pelritoUtils.GetConfigSetting("WORKFLOW") <> "Inspection" Then Return False
        If sClass.Contains("Inspection") Then Return False 'probably not likely but no recursive inspections
        sNewChildFeature = sClass & "-Inspection"
        If System.IO.File.Exists(pelritoUtils.GetFormFilePath(sNewChildFeature)) = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' ForceChild.txt is read once and then deleted. With "a|b" the second field is used. A
    ''' "Default " prefix is stripped and ImmediateSave.TXT is written so that no screen asks the
    ''' user. Returns True even when the form file is missing; sForcedChild is then "", so callers
    ''' must check for empty.
    ''' </summary>
    Private Function doForceChild(ByRef sForcedChild As String) As Boolean
        'Hack in a way to force the next child form, up to the user to set it up correctly!
        Dim sPath As String
        sPath = GetMyDaldarixFolder() & "\Cache\ForceChild.txt"
        If System.IO.File.Exists(sPath) = False Then Return False
        Dim sChild As String
        sChild = ReadCompleteFile(sPath)
        DeleteFile(sPath)

        If sChild.Contains("|") Then sChild = getCSVField(1, sChild, "|") 'get CPXXXX

        If sChild.StartsWith("Default ") Then 'if defaults set, then do not prompt user 
            'This function used to do with the least number of screen interactions - now NO screen interactions, with data collector defining default FOID
            sChild = sChild.Replace("Default ", "")
            pelritoUtils.WriteCompleteFile(GetMyDaldarixFolder() & "\Cache\ImmediateSave.TXT", "Next one")
        End If

        If System.IO.File.Exists(pelritoUtils.GetFormFilePath(sChild)) = False Then sChild = "" 'user may have uninstalled this form, then it cant be actioned
        sForcedChild = sChild
        Return True
    End Function
    Private Function BuildChildListDescriptions(sChildList As String, sParentFOID As String) As String
        Dim sRet As String
        ' A trailing comma is added so that Replace can match the last item as "Class,". For
        ' example, "Tank,Well" with a Well holding the parent FOID gives "Tank,Well(Added)".
        sRet = sChildList & ","
        Dim bUnsaved As List(Of String) = sChildList.Split(","c).ToList

        For Each oFeature As pelritoDataEngine.pelritoFeature In _myDataEngine.pelritoFeatureList
            If bUnsaved.Contains(oFeature.sCLASS) Then
                Dim sData As String
                sData = oFeature.GetFullSourceData
                If sData.Contains(sParentFOID) Then
                    sRet = sRet.Replace(oFeature.sCLASS & ",", oFeature.sCLASS & "(Added),")
                End If
            End If
        Next
        sRet = sRet.Trim(","c)
        Return sRet
    End Function
    ''' <summary>
    ''' A child is chosen in this order: a lone child in an Inspection workflow, a lone "+" child,
    ''' the ForceChild file, and otherwise a prompt listing sChildList.
    ''' </summary>
    Private Function AddChildFeature(sClass As String, ByRef sNewChildFeature As String, bNew As Boolean, ByRef bForcedChild As Boolean, bParentFOID As String) As Boolean
        Dim sChildList As String
        sChildList = myDataEntry.GetChildList
        If sChildList.ToLower = "forcechild" Then sChildList = ""

        AddChildFeature = False
        'Some classes allow you to add another child feature (e.g. Tank +Well) , but some configurations only have one option, so no need to popup questions
        Dim bSingleForceChild As Boolean
        bSingleForceChild = True
        Dim sForcedChildItem As String
        sForcedChildItem = ""
        ' There is nothing to offer with no child list and no ForceChild file.
        If sChildList = "" And System.IO.File.Exists(GetMyDaldarixFolder() & "\Cache\ForceChild.txt") = False Then Return False
        If pelritoUtils.GetConfigSetting("ALLOWAUTOSELECTIONOFSINGLECHILD") = "0" Then bSingleForceChild = False

        Dim bCurCursorWasWait As Boolean
        bCurCursorWasWait = False
        ' The wait cursor is cleared while questions are shown and is put back after the choice is
        ' made.
        If System.Windows.Forms.Cursor.Current.Equals(System.Windows.Forms.Cursors.WaitCursor) Then
            'near special exception for the inspection + laser types
            System.Windows.Forms.Cursor.Current = Cursors.Default
            bCurCursorWasWait = True
        End If

        If sChildList <> "" And sChildList.Contains(",") = False And GetConfigSetting("WORKFLOW").Contains("Inspection") And bSingleForceChild Then 'If a single child item only, less interaction needed
            sForcedChildItem = sChildList
            If sForcedChildItem.StartsWith("+") Then
                sForcedChildItem = sForcedChildItem.Replace("+", "")
                bForcedChild = True
            End If
        ElseIf sChildList.Contains(",") = False And sChildList.StartsWith("+") Then 'a configuration may dictate that a child item will ALWAYS be recorded incase of faulty data collectors
            sForcedChildItem = sChildList.Replace("+", "")
            bForcedChild = True
        Else
            If doForceChild(sForcedChildItem) Then
                bForcedChild = True
                ' New forms and Inspection workflows take the forced child without asking; only
                ' edits outside those ask first.
                If bNew Then 'if a new form, nothing more to do 
                ElseIf GetConfigSetting("WORKFLOW").Contains("Inspection") Then 'if in an inspection workflow
                ElseIf MessageBox.Show("Add a New Inspection?" & sForcedChildItem, GetAppName(), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                    sForcedChildItem = ""
                    bForcedChild = False
                End If
            Else
                'add in list of child features 
                'ask user to see what extra they want to add
                Dim sChoice As String
                sChoice = BuildChildListDescriptions(sChildList, bParentFOID)

                Dim iInput As Integer
                ' "None" is answer 1, so answer n picks zero-based child n-2 of sChildList, e.g.
                ' answer 3 gives the second child. The index is read from sChildList rather than
                ' sChoice, so the "(Added)" labels never reach the chosen name.
                iInput = myPopup.askQuestion("Record additional feature", "None," & sChoice)
                If iInput > 1 Then sForcedChildItem = getCSVField(iInput - 2, sChildList, ",")
            End If
        End If
        If bCurCursorWasWait = True Then System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        If sForcedChildItem = "" Then Return False
        If System.IO.File.Exists(GetFormFilePath(sForcedChildItem)) = False Then Return False
        sNewChildFeature = sForcedChildItem
        'Activate a new form 
        Return True
    End Function
    Private Function ExpandGrid(sGEOM As String, sJSON As String) As String
        MessageBox.Show("Expand")
        Dim iRows, iCols As Integer
        Dim dSpacing As Double
        Dim iBaseLineOption As Integer

        iRows = 0 : iCols = 0 : dSpacing = 0.0 : iBaseLineOption = 0
        iRows = ToInt(pelritoUtils.ExtractJSONfield("Rows", sJSON))
        If iRows = 0 Then iRows = 10
        iCols = ToInt(pelritoUtils.ExtractJSONfield("Cols", sJSON))
        If iCols = 0 Then iCols = 10
        dSpacing = ToDouble(pelritoUtils.ExtractJSONfield("Spacing", sJSON))
        If dSpacing = 0.0 Then dSpacing = 10.0
        ' Yard spacing is turned into metres, e.g. 10 yd / 1.0936133 = 9.144 m. A zero or missing
        ' Rows, Cols or Spacing becomes 10.
        If pelritoUtils.ExtractJSONfield("Units", sJSON) = "Yards" Then dSpacing = dSpacing / 1.0936133
        ' These checks run in order and the last match wins, so a value containing both "Left" and
        ' "Base" gives 3.
        If pelritoUtils.ExtractJSONfield("BaseLine", sJSON).Contains("Centred") Then iBaseLineOption = 1
        If pelritoUtils.ExtractJSONfield("BaseLine", sJSON).Contains("Left") Then iBaseLineOption = 2
        If pelritoUtils.ExtractJSONfield("BaseLine", sJSON).Contains("Base") Then iBaseLineOption = 3

        Dim sR As String
        sR = pelritoMaths.ConvertGeomtoGrid(sGEOM, iRows, iCols, dSpacing, iBaseLineOption)
        MessageBox.Show("Return" & sGEOM)
        If sR = "" Then Return sGEOM
        Return sR
    End Function
    ''' <summary>
    ''' Same defaults as ExpandGrid: missing or zero NumRings and Spacing become 10, and yards are
    ''' converted to metres. An empty conversion result returns the geometry unchanged.
    ''' </summary>
    Private Function ExpandGridCircles(sGEOM, sJSON) As String
        Dim iNumRings As Integer
        Dim dSpacing As Double

        iNumRings = 0 : dSpacing = 0.0
        iNumRings = ToInt(pelritoUtils.ExtractJSONfield("NumRings", sJSON))
        If iNumRings = 0 Then iNumRings = 10
        dSpacing = ToDouble(pelritoUtils.ExtractJSONfield("Spacing", sJSON))
        If dSpacing = 0.0 Then dSpacing = 10.0
        If pelritoUtils.ExtractJSONfield("Units", sJSON) = "Yards" Then dSpacing = dSpacing / 1.0936133

        Dim sR As String
        sR = pelritoMaths.ConvertGeomtoGridCircles(sGEOM, iNumRings, dSpacing)
        If sR = "" Then Return sGEOM
        Return sR
    End Function


    Private Sub StartFreeStationSetup(sJSON As String)
        'Hack, used for Total Stations Only, lots of parameters tied to the small base station display.
        WriteCompleteFile(GetTempFolder() & "\TotalStn Setup.TXT", sJSON)
        WriteCompleteFile(GetTempFolder() & "\Precision.instruction", "SHOWME")
    End Sub
    ''' <summary>
    ''' Returns "" when no last position is stored or iStyle is not 1 or 2. Style 2 fixes six
    ''' decimals, while style 1 uses default number formatting.
    ''' </summary>
    Private Function CreateGoogleMapLink(iStyle As Integer) As String
        Dim sLink As String
        sLink = ""
        Dim dx, dy, tz As Double
        If GPSkmtRequestLastLatLng(dx, dy, tz) = False Then Return sLink 'no GPS point stored
        If iStyle = 1 Then 'the STATIC MAP API
            sLink = "http://maps.googleapis.com/maps/api/staticmap?center=" & dx & "," & dy & "&zoom=13&size=600x600&maptype=roadmap"
            sLink = sLink & "&markers=color:red%7Clabel:%7C" & dx & "," & dy
        End If
        If iStyle = 2 Then 'the simpler style
            sLink = "https://maps.google.com/maps?q=" & dx.ToString("0.000000") & "," & dy.ToString("0.000000") & "&z=12&t=m"
        End If

        Return sLink
    End Function

    Private Sub ExtractEmailAsPriorityMessage(sJSON As String, sClass As String, sGEOM As String)
        'Function used to extract those fields of the JSON that are desired to be sent as emailed messages
        Dim sEmailTo As String
        sEmailTo = ExtractJSONfield("emailto", sJSON)
        ' Recipients are separated by "+", which is turned into commas. Fields starting with "_"
        ' or "emailto" and empty values are left out of the body.
        If sEmailTo = "" Or sEmailTo = "NA" Then Exit Sub
        Dim sLink As String = CreateGoogleMapLink(1)
        'Next write all class info as the priority message into email uff folder!!!!
        Dim sMSG As String
        Dim sMsgFileName As String
        Dim sFile As String
        ' The message ID is "P" plus the first 11 tick digits, which change once per second with
        ' an 18-digit tick count. It names the queued .msg file.
        sMsgFileName = "P" & System.DateTime.Now.Ticks.ToString.Substring(0, 11)
        sEmailTo = sEmailTo.Replace("+", ",")
        Dim asubject As String
        asubject = GetAppName() & " Priority Message"
        Dim sBody As String
        ' VB strings have no escape sequences, so each "\n" here is the two characters backslash
        ' and n rather than a line break; the body is one line of text.
        sBody = GetAppName() & " user " & GetConfigSetting("USERNAME") & " has recorded a priority " & sClass & " at " & pelritoUtils.StandardDate(DateTime.Now, True) & "\n\n"
        Dim lFieldNames As List(Of String)
        lFieldNames = ExtractJSONFieldNames(sJSON)
        For Each sFieldName As String In lFieldNames
            If sFieldName.StartsWith("_") = False And sFieldName.StartsWith("emailto") = False Then
                Dim sData As String
                sData = ExtractJSONfield(sFieldName, sJSON)
                If sData <> "" Then sBody = sBody & sFieldName & ":" & sData & "\n"
            End If
        Next
        If sLink <> "" Then sBody = sBody & sLink
        sMSG = "&msgId=" & sMsgFileName & "&sRecipient=" & Uri.EscapeDataString(sEmailTo) & "&sTitle=" & Uri.EscapeDataString(asubject) & "&sBody=" & Uri.EscapeDataString(sBody)
        sFile = GetMyDaldarixFolder() & "\Cache\" & sMsgFileName & ".msg"
        WriteCompleteFile(sFile, sMSG)
        ' The message is written to the Cache folder before the queue is sent, so it stays queued
        ' if sending does not happen now.
        SendNextQueuedMessage()
    End Sub


    Private Sub ClearAnyJobImages()
        Dim sPath As String
        sPath = pelritoDataEngine.GetCurrentJob()
        ' Every JPG in the current job's folder is deleted, not just the images of one feature.
        pelritoUtils.DeleteFiles(System.IO.Path.GetDirectoryName(sPath), "*.JPG")
    End Sub


    Private Function ReverseLaserSetup(sJSN As String)
        Dim sWKT As String
        sWKT = ""
        'Work out the occupied point of the laser setup in order to support reverse laser setups and now back-sight
        Dim sData As String
        sData = pelritoUtils.ExtractJSONfield("ObservedCP", sJSN)
        If sData = "" Then
            MessageBox.Show("No Control Info")
            Return ""
        End If
        sData = pelritoUtils.getCSVField(1, sData, "@").Trim()
        ' The text after "@" in ObservedCP is "X Y Z" separated by spaces, e.g. "CP1@ 100 200 5"
        ' gives the point (100, 200, 5).
        Dim ptOccupied As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, sData, " "), pelritoUtils.getCSVFieldN(1, sData, " "), pelritoUtils.getCSVFieldN(2, sData, " "))

        'just work out as a laser reading offset 
        'We would have liked to do a full BS3 transformation - but we dont space a BS
        If myMapView.ReverseLaserObs Then
            myMapView.HandleLaserOffset(ptOccupied.X, ptOccupied.Y, ptOccupied.Z)
            sWKT = pelritoMaths.PTtoWKT(ptOccupied)
            myMapView.SetFixedOccupiedLocation(sWKT)

        End If
        ' Returns "" when ReverseLaserObs is off, so no occupied location is set.
        Return sWKT
    End Function

    ''' <summary>
    ''' Copies files of the current job's folder that were written today into
    ''' &lt;card&gt;\Backup\&lt;today&gt;. A file is copied only when its length differs from the
    ''' backup copy, so a same-length edit is not copied again.
    ''' </summary>
    Private Sub BackupNow()
        'It was decided by various engineers that the best way to backup data is to have the devices automatically backup after inspection
        ' for them (thus meaning they dont need to leave the device at home at night!), this would copy the current job's folder from the data card
        '  to another folder on the data card.
        'only copy files if they do not already exist, or are not the same length
        If System.IO.Directory.Exists(_sBackupCard) = False Then
            'There was a backup card, but this time it did not appear - possibly a drawer has fallen open and the card has become disconnected
            myPopup.askQuestion("Critial Warning! Backup folder not found, please report this to a manager as soon as possible", "OK")
            Exit Sub
        End If
        'A backup folder directory.
        Dim sBackupPath As String
        sBackupPath = _sBackupCard & "\Backup"
        If System.IO.Directory.Exists(sBackupPath) = False Then System.IO.Directory.CreateDirectory(sBackupPath)
        'only backup today's changed or new files - not every file

        sBackupPath = sBackupPath & "\" & ShortReadableDate(DateTime.Now)
        If System.IO.Directory.Exists(sBackupPath) = False Then System.IO.Directory.CreateDirectory(sBackupPath)

        'Now do only the current job for the backup...
        Dim sCurJob As String
        sCurJob = pelritoDataEngine.GetCurrentJob
        Dim a As String()
        a = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(sCurJob))
        Dim sFilename As String
        Dim s As System.DateTime
        For Each sFilename In a
            s = System.IO.File.GetLastWriteTime(sFilename)
            If s.Date = System.DateTime.Now.Date Then
                Dim iLen, iLen2 As Integer
                iLen = GetFileLength(sFilename)
                Dim sTo As String
                sTo = sBackupPath & "\" & System.IO.Path.GetFileName(sFilename)
                iLen2 = GetFileLength(sTo)
                If iLen <> iLen2 Then CopyFile(sFilename, sTo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A "Yes" in Inspect1 means the child form was done on this screen, so the ForceChild file is
    ''' removed. Any other value is rewritten to "Yes" in the caller's JSON, and the file is kept so
    ''' the follow-on prompt still appears.
    ''' </summary>
    Private Sub HandleSingleInspectionLogic(ByRef sJSON As String)
        'If a child feature wished to be made missed with the + character - then there is only 1 possible form available 
        If sJSON.Contains("Inspect1") = False Then Exit Sub

        Dim sInspected As String
        sInspected = ExtractJSONfield("Inspect1", sJSON)
        If sInspected = "Yes" Then
            'If the child form has been completed on this screen - then do not complete it next screen 
            DeleteFile(GetMyDaldarixFolder() & "\Cache\ForceChild.TXT")
        Else
            'Else the DC has not completed the child form on this screen - and instead has selected the Inspect1 flag in order to NOT prompt for the follow on form.
            'hence the follow on child prompt will reappear.
            sJSON = ReplaceJSONfield("Inspect1", "Yes", sJSON)
        End If
    End Sub
    Private Function UndoParentFlags() As Boolean
        Dim sLastInspectionFOID As String = ""
        Dim sPath As String
        sPath = GetMyDaldarixFolder() & "\Cache\LastParentID.TXT"
        If System.IO.File.Exists(sPath) = False Then Return False
        sLastInspectionFOID = pelritoUtils.ReadCompleteFile(sPath)
        ' Inspect1 on the parent FOID stored in LastParentID.TXT is set back to "No".
        _myDataEngine.UpdateSingleFieldValue(sLastInspectionFOID, "Inspect1", "No", True, True)
        Return True
    End Function
    Private Sub AddChunkToCurrentJob(sChunk As String)
        Dim sPath As String
        sPath = pelritoDataEngine.GetCurrentJob()
        AppendToFile(sPath, sChunk)
    End Sub
End Class
