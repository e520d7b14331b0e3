#Region " Imports "

Imports pelrito.pelritoMaths
Imports pelrito.pelritoUtils
Imports pelrito.pelritoDataEngine
Imports System.IO

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "


    'Testing Parallel lines

#End Region

#Region " Properties "

#End Region

#Region " Feature Selection "


    ''' <summary>
    ''' Routes feature selection in one of two ways. "DoRecord" and "DoSelect" are stored as the
    ''' menu's selection function and cleared, so the plain "FeatureList" menu loads. Any other
    ''' sPage is added to the menu name and leaves the stored function as it was. A schema with a
    ''' "+" shows the feature menu. A single schema skips the menu and goes straight to the menu
    ''' handler.
    ''' </summary>
    Private Sub ShowFeatureSelection(ByVal sPage As String)

        Dim bSimpleFeature As Boolean
        ' Only the exact text "True" turns on the simple feature list; any other value, including
        ' empty, keeps the full list.
        If GetConfigSetting("SIMPLEFEATURES") = "True" Then bSimpleFeature = True

        MoveMenuLocation(False)
        Dim sSchema As String = GetConfigSetting("SCHEMA")
        If sPage = "DoRecord" Then
            myMenu.sFeatureSelectionFunction = sPage
            sPage = ""
        End If
        If sPage = "DoSelect" Then
            myMenu.sFeatureSelectionFunction = sPage
            sPage = ""
        End If
        ' The GPS control is hidden before the checks, so it stays hidden even when a check below
        ' sends the user home.
        GetGPSControl().Visible = False

        If Not DateTimeOK() Then GoHome() : Exit Sub

        If sSchema = "" Then
            MessageBox.Show("No collection schema defined", GetAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            GoHome()
            Exit Sub
        End If

        'Change for multiple schema, if there is a + in the schema name, always show menu 
        If pelritoUtils.getCharCount(sSchema, "+") > 0 Then
            ' With several schemas the user must pick from the menu, so the map is hidden unless
            ' split view brings back a side map.
            myMapView.Visible = False
            If bSimpleFeature Then
                myMenu.LoadMenu("SimpleFeatureList")
            Else
                myMenu.LoadMenu("FeatureList" & sPage)
            End If

            If pelritoUtils.isSplitView Then ShowSideMap()
        Else
            ' With a single schema the stored function and schema are joined by a space, e.g.
            ' "DoRecord" and "Roads" give "DoRecord Roads".
            myMenu_eMenuSelect(myMenu.sFeatureSelectionFunction & " " & sSchema)
        End If

    End Sub
#End Region

#Region " Analyst "

    ''' <summary>
    ''' Splits the plus-separated job defaults into key=value entries and writes each value to
    ''' Cache\&lt;key&gt;.TXT. For example, "Crew=A+Area=North" writes "A" to Crew.TXT and "North"
    ''' to Area.TXT.
    ''' </summary>
    Private Sub SetAlljobDefaults(ByVal sJobDefaults As String)

        Dim Coms As String()
        Dim sDefVals As String
        Dim sDefKey As String
        Dim sFile As String

        Coms = sJobDefaults.Split(New Char() {Chr(43)})
        For Each sDefVals In Coms
            ' The loop variable first holds the whole entry, then is reassigned to just the value
            ' after the "=".
            sDefKey = pelritoUtils.getCSVField(0, sDefVals, "=")
            sDefVals = pelritoUtils.getCSVField(1, sDefVals, "=")
            ' Keys holding a directory, alternate or volume separator are skipped, so each default
            ' file is placed directly in the Cache folder.
            If sDefKey.IndexOfAny(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar, Path.VolumeSeparatorChar}) >= 0 Then Continue For
            sFile = GetMyDaldarixFolder() & "\Cache\" & sDefKey & ".TXT"
            pelritoUtils.WriteCompleteFile(sFile, sDefVals)
        Next
    End Sub

    ''' <summary>
    ''' Returns True without prompting when the job header has neither JobDesc nor JobDefaults.
    ''' Otherwise the defaults files and any "$" settings are written first, and only then is the
    ''' user asked to confirm. Those writes stay in place even when the user picks Cancel and False
    ''' is returned.
    ''' </summary>
    Private Function AcceptJobDetails(ByVal sSelectedJob As String) As Boolean

        Dim sJobPath As String = GetJobPath(sSelectedJob)
        Dim sHeaderJSON As String = GetSpecificJobHeader(sJobPath)
        Dim sJobdesc As String = ExtractJSONfield("JobDesc", sHeaderJSON)
        Dim sJobDefaults As String = ExtractJSONfield("JobDefaults", sHeaderJSON)

        If sJobdesc = "" And sJobDefaults = "" Then Return True

        If sJobDefaults <> "" Then SetAlljobDefaults(sJobDefaults)

        Dim colHeaderFields As List(Of String) = ExtractJSONFieldNames(sHeaderJSON)

        Dim sDefVals As String = ""
        For Each sDefKey As String In colHeaderFields
            Dim sval As String = ExtractJSONfield(sDefKey, sHeaderJSON)
            ' Header fields starting with "$" become config settings with every "$" removed, e.g.
            ' "$UNITS" sets UNITS.
            If sDefKey.StartsWith("$") Then
                SetConfigSetting(sDefKey.Replace("$", ""), sval)
            Else
                sDefVals &= sDefKey & ":" & sval & Environment.NewLine
            End If
        Next

        ' The prompt shows the description, then each default entry on its own line, because the
        ' plus separators become line breaks.
        sDefVals = sJobdesc & Environment.NewLine & sJobDefaults.Replace("+", Environment.NewLine)

        ' askQuestion returns the 1-based position of the chosen button, so 2 here is "Cancel".
        Dim iRval As Integer = myPopup.askQuestion(sDefVals, "Open,Cancel")
        If iRval = 2 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' A named job is confirmed through AcceptJobDetails before it is selected. With no name, the
    ''' current job is kept unless it fails validation, and then "My First Job" is selected. The
    ''' reload steps run only when the job changed. False is returned only when the user cancels the
    ''' confirmation.
    ''' </summary>
    Private Function ProcessOpenJob(ByVal sSelectedJob As String) As Boolean

        Dim bChangedJob As Boolean

        If sSelectedJob <> "" Then
            If Not AcceptJobDetails(sSelectedJob) Then Return False

            SelectJob(sSelectedJob, "")
            bChangedJob = True
        Else
            If Not myJobManager.ValidateCurrentJob Then
                SelectJob("My First Job", "")
                bChangedJob = True
            End If
        End If

        If bChangedJob Then

            _myDataEngine.LoadCurrentJob()
            myDataView.SetOutOfDateFlag()

            ' An INITIALZOOM value such as "GPS50" turns on GPS tracking with 50. Any value not
            ' starting with "GPS" zooms to the job extents.
            If GetConfigSetting("INITIALZOOM").StartsWith("GPS") Then
                myMapView.ForceGPStracking(ToInt(GetConfigSetting("INITIALZOOM").Replace("GPS", "")))
            Else
                myMapView.ZoomJobExtents()
            End If

            GPSkmtStartLogging(LoggingRequired)

            SetJobBasedFeatureLibrary()

        End If
        Return True

    End Function

    ''' <summary>
    ''' Creates a job from the data entry form. Mandatory fields are checked first, then the form
    ''' header JSON is read, COMPANY is added to it, and its Name field becomes the job name. After
    ''' selecting the job it runs the same reload sequence as ProcessOpenJob, but always zooms to
    ''' the job extents.
    ''' </summary>
    Private Function CreateNewJob() As Boolean

        Dim dCoordLeft As Boolean
        Dim sName As String = ""
        Dim sAttributes As String = ""
        Dim sGeom As String = ""
        Dim sFormHeaderJSON As String = ""

        Dim sUnfilled As String = myDataEntry.GetUnfilledMandatoryFields
        If sUnfilled <> "" Then
            myPopup.askQuestion("The following mandatory fields have not been completed" & Environment.NewLine & Environment.NewLine & sUnfilled, "OK")
            Return False
        End If

        ' The header is reset before the name check, so it is reset even when an empty Name makes
        ' this return False.
        ResetAppHeader()

        'Get the current attributes
        myDataEntry.GetUpdatedDataGrid(dCoordLeft, sName, sAttributes, sGeom, sFormHeaderJSON, True)

        'Add in COMPANY
        sFormHeaderJSON = pelritoUtils.ReplaceJSONfield("COMPANY", GetConfigSetting("COMPANY"), sFormHeaderJSON)

        Dim sNewName As String = ExtractJSONfield("Name", sFormHeaderJSON)

        If sNewName = "" Then Return False

        SelectJob(sNewName, sFormHeaderJSON)
        _myDataEngine.LoadCurrentJob()
        myDataView.SetOutOfDateFlag()
        myMapView.ZoomJobExtents()

        SetJobBasedFeatureLibrary()

        GPSkmtStartLogging(pelritoDataEngine.LoggingRequired)

        Return True

    End Function

    ''' <summary>
    ''' Writes every field of the form's header JSON into config under its own name. Unlike
    ''' AcceptJobDetails, no "$" prefix is needed or stripped. ProcessSettingsChanges then applies
    ''' the new values.
    ''' </summary>
    Private Function SaveSettingsDataEntry() As Boolean

        Dim dCoordLeft As Boolean
        Dim sName As String = ""
        Dim sAttributes As String = ""
        Dim sGeom As String = ""
        Dim sFormHeaderJSON As String = ""

        Dim sUnfilled As String = myDataEntry.GetUnfilledMandatoryFields
        If sUnfilled <> "" Then
            myPopup.askQuestion("The following mandatory fields have not been completed" & Environment.NewLine & Environment.NewLine & sUnfilled, "OK")
            Return False
        End If

        'Get the current attributes
        myDataEntry.GetUpdatedDataGrid(dCoordLeft, sName, sAttributes, sGeom, sFormHeaderJSON, True)

        Dim colHeaderFields As List(Of String) = ExtractJSONFieldNames(sFormHeaderJSON)

        For Each sSettingName As String In colHeaderFields

            Dim sVal As String = ExtractJSONfield(sSettingName, sFormHeaderJSON)

            SetConfigSetting(sSettingName, sVal)

        Next

        ResetAppHeader()
        ProcessSettingsChanges(True)

        Return True

    End Function

#End Region

#Region " Feaure Selection "


#Region " Feature Preview "

    ''' <summary>
    ''' Fills the symbol number and colour used for a feature's preview. It starts from symbol 1 and
    ''' yellow, and returns False only when the form file reads as empty. The first FeatureStyling
    ''' field is the colour name. For a Point, or a blank type, the second field is the symbol, so
    ''' "Red,5" gives symbol 5. Linear and Area use the line and polygon codes. Other types keep
    ''' symbol 1 with the styled colour.
    ''' </summary>
    Private Function GetSymbologyPreview(ByVal sFeature As String, ByRef iSym As Integer, ByRef c As Color) As Boolean

        iSym = 1
        c = Color.Yellow

        Dim sFile As String = GetFormFilePath(sFeature)
        Dim sJSON As String = ReadCompleteFile(sFile)
        If sJSON = "" Then Return False

        Dim sType As String = ExtractJSONfield("FeatureType", sJSON)
        Dim sStyling As String = ExtractJSONfield("FeatureStyling", sJSON)
        If sStyling = "" Then Return True 'No symbology to show
        c = GetColorFromName(getCSVField(0, sStyling, ","))
        If sType = "Point" Or sType = "" Then
            iSym = CInt(getCSVFieldN(1, sStyling, ","))
        ElseIf sType = "Linear" Then
            iSym = -1 'lnSTY_FLINE = -1 'itegers to represent line and area styles
        ElseIf sType = "Area" Then
            iSym = -2 'lnSTY_FPOLY = -2
        End If

        Return True

    End Function

    ''' <summary>
    ''' Draws the preview into the menu's picture box at a fixed pixel-scaled point. Nothing is
    ''' drawn when the form file is empty.
    ''' </summary>
    Private Sub myMenu_eMenuRequestFeaturePreview(ByRef pic As System.Windows.Forms.PictureBox, ByVal sFeature As String) Handles myMenu.eMenuRequestFeaturePreview
        Dim sf As Color
        Dim s As Integer
        If Not GetSymbologyPreview(sFeature, s, sf) Then Exit Sub

        Dim p As New Point(pixels(36), pixels(44))
        myMapView.FeaturePreview(pic, s, p, sf)

    End Sub

#End Region

    ''' <summary>
    ''' Restores a part-captured feature from the Cache files written by SegmentateFeature and
    ''' SuspendFeature. Each file holds the geometry on line one and the JSON on line two. While a
    ''' point is being inserted into a line, only the start point saved for that line is previewed.
    ''' That file is left in place and sJSON is not touched.
    ''' </summary>
    Private Sub RestoreFeature(ByVal sClass As String, ByRef sGeom As String, ByRef sJSON As String)

        'If Restoring points in string
        If _sInsertingPointInString <> "" Then
            Dim sFile As String = GetMyDaldarixFolder() & "\Cache\Continue-" & _sInsertingPointInString & ".txt"
            If Not File.Exists(sFile) Then Exit Sub
            Dim ls As List(Of String) = ReadAllLines(sFile)
            Dim geomP As New dPT3d(ls.First)
            sGeom = geomP.asWKT
            myMapView.SetPreviewGeom(sGeom)
            Exit Sub
        End If

        ' A Continue file is restored without asking. A Suspend file needs a Yes, and Discard
        ' deletes it. Either file is deleted once read, so a feature is restored only once.
        Dim sContinueFile As String = GetMyDaldarixFolder() & "\Cache\Continue-" & sClass & ".txt"
        If Not File.Exists(sContinueFile) Then
            sContinueFile = GetMyDaldarixFolder() & "\Cache\Suspend-" & sClass & ".txt"
            If Not File.Exists(sContinueFile) Then Exit Sub
            Dim iAnswer1 As Integer = myPopup.askQuestion("Do you want to restore the previously suspended feature", "Yes,No,Discard")
            If iAnswer1 = 2 Then Exit Sub 'No 
            If iAnswer1 = 3 Then File.Delete(sContinueFile) : Exit Sub 'Discard
        End If

        Dim ls1 As List(Of String) = ReadAllLines(sContinueFile)
        File.Delete(sContinueFile)
        sGeom = ls1.First

        ' Reading the second line assumes the file has both lines, which is the format both
        ' writers use.
        sJSON = ls1(1)

        myMapView.SetPreviewGeom(ls1.First)

    End Sub

#End Region

#Region " Feature Editing "

    ''' <summary>
    ''' Saves the current feature and then starts recording a new one from the same place. The last
    ''' vertex of the saved geometry is kept in _sDuplicateGeom. For example, a line through (1
    ''' 1),(2 2),(3 3) leaves the WKT of (3 3).
    ''' </summary>
    Private Sub InsertFeatureWihDuplicateCoord()

        Dim sGeom As String = ""
        Dim dCoordLeft As Boolean = False

        Dim myFOID As String = ""
        Dim sNewGeom As String = ""
        Dim sJSON As String = ""

        myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)
        ' The fourth output is the saved geometry; it is used below for the last vertex.
        myDataEntry.GetUpdatedDataGrid(dCoordLeft, myFOID, sNewGeom, sGeom, sJSON, True)

        If FinishDataEntry(True, dCoordLeft) Then

            If myDataEntry.Visible Then myDataEntry.Visible = False

            'We need to add the point back into the grid
            Dim dpts As New List(Of dPT3d)
            WKTtoPTS(sGeom, dpts)
            _sDuplicateGeom = PTtoWKT(dpts.Last)

            ShowFeatureSelection("DoRecord")

        End If

    End Sub

    ''' <summary>
    ''' Ends the current line at the present vertex and continues capture from there. The digitised
    ''' geometry is cut to its opening bracket plus its last vertex, so "LINESTRING(1 1,2 2,3 3)"
    ''' becomes "LINESTRING(3 3)". That start point and the attributes go to
    ''' Continue-&lt;id&gt;.txt, where RestoreFeature finds them. Yes records the same id again.
    ''' Insert records the INSERTFEATURE class, or "POI" if that is unset, and marks the line as
    ''' having a point inserted.
    ''' </summary>
    Private Sub SegmentateFeature()

        StartAutoRecord(False)

        Dim sGeom As String = ""
        Dim dCoordLeft As Boolean = False
        Dim sJSON As String = ""

        Dim fOID As String = ""
        Dim sNewGeom As String = ""

        myDataEntry.GetUpdatedDataGrid(dCoordLeft, fOID, sNewGeom, sGeom, sJSON, True)

        Dim sFile As String = GetMyDaldarixFolder() & "\Cache\Continue-" & fOID & ".txt"

        sGeom = myMapView.GetDigitisedGeom

        Dim firstk As Integer = sGeom.IndexOf("(")
        Dim lastk As Integer = sGeom.LastIndexOf(",")

        ' A geometry with no "(" or no "," has fewer than two vertices, so there is nothing to
        ' split.
        If firstk < 0 Or lastk < 0 Then Exit Sub

        'ONLY NEED TO SAVE IF THE STARTING POINT IS NEEDED
        sGeom = sGeom.Substring(0, firstk + 1) & sGeom.Substring(lastk + 1)

        If sGeom = "" Then Exit Sub 'To avoid segmentation before start

        Dim IRval As Integer
        Dim sNextFeature As String = GetConfigSetting("INSERTFEATURE")
        If sNextFeature = "" Then sNextFeature = "POI"

        IRval = myPopup.askQuestion("Do you want to change the attributes of this linear feature", "Yes,Insert " & sNextFeature & ",Cancel")
        If IRval = 3 Then Exit Sub 'cancel
        WriteCompleteFile(sFile, sGeom & Environment.NewLine & sJSON)

        If Not pelritoUtils.isSplitView Then myMapView.Visible = False
        ' Data entry gets the full digitised geometry; only the file keeps the cut-down start
        ' point.
        myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)

        ReturnToDataEntryView()

        If FinishDataEntry(True, dCoordLeft) Then

            If myDataEntry.Visible Then myDataEntry.Visible = False

            myMenu.RemoveAll()
            If IRval = 2 Then
                _sInsertingPointInString = fOID
                fOID = sNextFeature
            End If
            SimpleGPSRecord(fOID, "")

        End If

    End Sub

    ''' <summary>
    ''' Scans every feature in the job and returns the last one whose class matches, or Nothing when
    ''' none match.
    ''' </summary>
    Private Function FindFOIDToSwitchTo(ByVal sNewFeature As String) As pelritoFeature

        Dim fReturn As pelritoFeature = Nothing

        For Each f As pelritoFeature In _myDataEngine.pelritoFeatureList
            If f.sCLASS = sNewFeature Then fReturn = f
        Next
        Return fReturn

    End Function

    ''' <summary>
    ''' Scans every feature in the job and returns the last one with the given id, or Nothing.
    ''' </summary>
    Private Function FindFeatureByFOID(ByVal sFOID As String) As pelritoFeature

        Dim fReturn As pelritoFeature = Nothing

        For Each f As pelritoFeature In _myDataEngine.pelritoFeatureList
            If f.sFOID = sFOID Then fReturn = f
        Next
        Return fReturn

    End Function

    ''' <summary>
    ''' Saves the current feature and moves capture to another class listed in FEATURESWITCH. For
    ''' example, "Fence,Hedge" shows "Fence,Hedge,Cancel". Cancel points past the listed names, and
    ''' an empty name leaves before anything is saved. If the job already has a feature of the new
    ''' class, that feature is opened for editing and digitising restarts. Otherwise a new one is
    ''' recorded.
    ''' </summary>
    Private Sub SwitchFeatures()


        StartAutoRecord(False)

        Dim sListOfFeatures As String = GetConfigSetting("FEATURESWITCH")
        Dim iResponse As Integer = myPopup.askQuestion("Switch feature to", sListOfFeatures & ",Cancel")
        Dim sNewFeature As String = getCSVField(iResponse - 1, sListOfFeatures, ",")
        MessageBox.Show("Switch to" & sNewFeature)
        If sNewFeature = "" Then Exit Sub

        Dim dCoordLeft As Boolean = False

        Dim sJSON As String = ""
        Dim sFOID As String = ""
        Dim sNewGeom As String = ""
        Dim sGeom As String = ""

        ' The GPS function is reset before saving, so no auto-record step runs during the switch.
        myMapView.SetNextGPSFunction(0) 'GPSfsNEXT_NOTHING

        myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)
        myDataEntry.GetUpdatedDataGrid(dCoordLeft, sFOID, sNewGeom, sGeom, sJSON, True)

        If FinishDataEntry(True, dCoordLeft) Then

            Dim fInFoCuS As pelritoFeature = FindFOIDToSwitchTo(sNewFeature)

            If fInFoCuS Is Nothing Then
                SimpleGPSRecord(sNewFeature, "")
            Else
                ShowDataEdit(fInFoCuS)
                myDataEntry.StartDigitiseProcess()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves the digitised geometry and attributes to Suspend-&lt;id&gt;.txt, then cancels data
    ''' entry through the menu handler. RestoreFeature later offers to bring them back. Nothing
    ''' happens if no geometry has been digitised.
    ''' </summary>
    Private Sub SuspendFeature()

        StartAutoRecord(False)

        Dim sNewGeom As String = ""
        Dim dCoordLeft As Boolean = False

        Dim sJSON As String = ""
        Dim fOID As String = ""
        Dim sNewGeom1 As String = ""

        myDataEntry.GetUpdatedDataGrid(dCoordLeft, fOID, sNewGeom1, sNewGeom, sJSON, True)

        Dim sFile As String = GetMyDaldarixFolder() & "\Cache\Suspend-" & fOID & ".txt"

        ' This replaces the grid's geometry output with the map's digitised geometry, which is
        ' what gets saved.
        sNewGeom = myMapView.GetDigitisedGeom
        If sNewGeom = "" Then Exit Sub

        Dim IRval As Integer = myPopup.askQuestion("Do you want to suspend capture of this linear feature", "Suspend,Cancel")
        If IRval = 2 Then Exit Sub 'cancel
        WriteCompleteFile(sFile, sNewGeom & Environment.NewLine & sJSON)

        If Not pelritoUtils.isSplitView Then myMapView.Visible = False

        myMenu_eMenuSelect("DataEntryCancel")

    End Sub

    Private Sub JoinSegments() 'here we need to show all the centroid in the map view
        myMapView.SetClickMode(70) 'clmJOINSEGMENTS
    End Sub

#End Region

#Region " Laser "

    ''' <summary>
    ''' The popup is hidden and a short pause allowed before the laser config is loaded and the
    ''' laser started. Both steps are skipped when the laser is already on.
    ''' </summary>
    Private Sub InitLaser()

        myPopup.Visible = False

        pelritoUtils.pauseForSecs(0.1)
        If Not NMEA.bLaserON Then
            NMEA.pelritoLoadConfig()
            NMEA.StartLaser()
        End If

    End Sub

#End Region



#Region " Animal Tracking "

    ''' <summary>
    ''' Switches the GPS function between auto-record and nothing. Button 1 is relabelled to offer
    ''' the opposite action. The editing routines call this with False first, so auto-recording
    ''' stops before they read the geometry.
    ''' </summary>
    Private Sub StartAutoRecord(ByVal bStart As Boolean)

        If bStart Then
            myMapView.SetNextGPSFunction(13)
            myMenu.mButton1.ManualConfigure(-99, -99, "Suspend", "AutoRecSuspend")
        Else
            myMapView.SetNextGPSFunction(0)
            myMenu.mButton1.ManualConfigure(-99, -99, "Start", "AutoRecStart")
        End If

    End Sub

#End Region

#Region ""

    ''' <summary>
    ''' Offers filter types and passes the data view a filter code: 1 show all, 2 hide updated, 4
    ''' plot inventory, or 5 followed by a comma and the entered search text. The plot option
    ''' appears only when PlotNo.txt has content, e.g. "7" adds "Plot 7 Inventory". "Single feature"
    ''' hides the data view and opens feature selection in select mode.
    ''' </summary>
    Private Sub DisplayFilterMenu()

        Dim sFilters As String = "Show all,Hide updated,Single feature,Attribute"
        Dim sPlotNo As String = ReadCompleteFile(GetMyDaldarixFolder() & "\Cache\PlotNo.txt")
        If sPlotNo <> "" Then sFilters &= ",Plot " & sPlotNo & " Inventory"
        Dim [iN] As Integer = myPopup.askQuestion("Select filter type?", sFilters)
        Dim sFilter As String = getCSVField([iN] - 1, sFilters, ",")
        If sFilter = "Show all" Then myDataView.ApplyFilter("1") : Exit Sub
        If sFilter = "Hide updated" Then myDataView.ApplyFilter("2") : Exit Sub
        If sFilter.StartsWith("Plot") Then myDataView.ApplyFilter("4") : Exit Sub
        If sFilter = "Single feature" Then myDataView.Visible = False : ShowFeatureSelection("DoSelect") : Exit Sub

        If sFilter = "Attribute" Then

            Dim sWhereConverted As String = QuickSIP("Search Attribute", "", "")

            myDataView.ApplyFilter("5," & sWhereConverted)
            Exit Sub
        End If

    End Sub

    Private Sub AddDistanceToDataView()
        'The parameter controls whether the distances are cumulative..
        myDataView.AddDistanceText(True)
    End Sub

#End Region

#Region " Map View "

    ''' <summary>
    ''' Copies the newly accepted GPS geometry into data entry, then gives audio pass/fail feedback.
    ''' Accuracy above the target plays the poor sound, so 6.0 against a target of 5.0 fails. Equal
    ''' to or below the target plays the good sound, so 5.0 against 5.0 passes.
    ''' </summary>
    Private Sub myMapView_eAcceptNewGPS() Handles myMapView.eAcceptNewGPS

        myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom, myMapView.GetDigitisedGeomAttribute, myMapView.GetGeomQA)

        'Using pass/fail feedback
        If _dGPSacc > _dTargetAccuracy Then
            PlaySoundFile("PoorGPS.WAV")
        Else
            PlaySoundFile("GoodGPS.WAV")
        End If

    End Sub

#End Region

#Region "Basic Collect"

    ''' <summary>
    ''' If the job already holds a feature of this class, the first match is opened for editing and
    ''' flagged as edited from the main menu. Otherwise a new one is recorded through the "FSRecord
    ''' &lt;class&gt;" menu command.
    ''' </summary>
    Private Sub EditOrRecord(ByVal sClass As String)

        'Check if feature already collected IF Rules apply
        For Each f As pelritoFeature In _myDataEngine.pelritoFeatureList
            If f.sCLASS = sClass Then
                'Collect allowed by rules
                _bEditedFromMainMenu = True
                ShowDataEdit(f)
                Exit Sub
            End If
        Next

        myMenu_eMenuSelect("FSRecord " & sClass)

    End Sub

#End Region

#Region " Worker Management "

    ''' <summary>
    ''' When LONEWORKER is exactly "Active", this writes "Disable" to LoneWorker.txt in the temp
    ''' folder. Otherwise it starts the background worker program from the app folder, and shows a
    ''' message if the program is missing.
    ''' </summary>
    Private Sub ToggleLoneWorker()

        Dim bActive As Boolean = False
        If GetConfigSetting("LONEWORKER") = "Active" Then bActive = True

        If bActive Then
            WriteCompleteFile(GetTempFolder() & "\LoneWorker.txt", "Disable")
        Else
            Dim sExe As String = getAppPath() & "\pelritoLoneWorkerBackground.exe"
            If Not File.Exists(sExe) Then
                MessageBox.Show("Background Worker not found") : Exit Sub
            End If
            StartNewApp(sExe, "", True, False, False)
        End If

    End Sub

#End Region

#Region " Edit Geometry "

#Region " Menu"

    ''' <summary>
    ''' Clears the stored source linear feature on every call, then adds "Connect to point" only
    ''' when the selected feature's type is 2.
    ''' </summary>
    Private Sub AppendConnectivityOption(ByRef sOpts As String)

        _fSourceLinearFeature = Nothing
        Dim f As pelritoFeature = myMapView.GetSelectedFeature
        If f Is Nothing Then Exit Sub
        If f.iFeaturetype = 2 Then sOpts &= ",Connect to point"
    End Sub

    ''' <summary>
    ''' Also clears the stored source linear feature. Type 2 adds the two offset options and type 3
    ''' adds "Split area"; with no selection nothing is added.
    ''' </summary>
    Private Sub AppendLinearOptions(ByRef sOpts As String)

        _fSourceLinearFeature = Nothing
        Dim f As pelritoFeature = myMapView.GetSelectedFeature
        If f Is Nothing Then Exit Sub
        If f.iFeaturetype = 2 Then sOpts &= ",Offset line,Double offset"
        If f.iFeaturetype = 3 Then sOpts &= ",Split area"

    End Sub

#Region " Undo"

    ''' <summary>
    ''' Undo is offered only when a file with the job's name and a ".undo" extension exists, e.g.
    ''' "Site.jfl" needs "Site.undo".
    ''' </summary>
    Private Sub AppendUndoOptions(ByRef sOpts As String)

        Dim sJFL As String = GetCurrentJob()
        Dim sFileUndo As String = Path.ChangeExtension(sJFL, ".undo")
        If Not File.Exists(sFileUndo) Then Exit Sub
        sOpts &= ",Undo"

    End Sub

    ''' <summary>
    ''' Picks the undo snapshot named by GetLastUnique, copies it over the job file and deletes it,
    ''' so the same snapshot is not applied twice. The job is then reloaded and the data and map
    ''' views refreshed. An empty name means there is nothing to undo.
    ''' </summary>
    Private Sub Undo()

        Dim sJFL As String = GetCurrentJob()
        Dim sFileUndo As String = Path.ChangeExtension(sJFL, ".undo")
        sFileUndo = GetLastUnique(sFileUndo)
        If sFileUndo = "" Then Exit Sub 'No more undos 
        CopyFile(sFileUndo, sJFL)
        DeleteFile(sFileUndo)
        _myDataEngine.LoadCurrentJob()
        myDataView.SetOutOfDateFlag()
        myMapView.FullMapRedraw(True)

    End Sub

#End Region

#End Region

#End Region

#Region " Home Menu Options "

    ''' <summary>
    ''' Warns when unsynced forms reach UNSENTALARM. A limit below 1 becomes 20, so with the
    ''' default, 20 unsynced forms trigger the warning. True is returned only when "Sync Now" was
    ''' chosen. Every other path reaches the end of the function and returns the default False.
    ''' </summary>
    Private Function CheckForSyncBacklog() As Boolean

        Dim iSyncLimit As Integer
        Dim iRval As Integer

        Dim iUnsynced As Integer = myMenu.mButton1.CalcUnSyncedCounts

        iSyncLimit = ToInt(GetConfigSetting("UNSENTALARM"))
        If iSyncLimit < 1 Then iSyncLimit = 20

        If iUnsynced >= iSyncLimit Then
            Dim sText As String = "Warning: " & iUnsynced & " forms that have not been synced"
            iRval = myPopup.askQuestion(sText, "Sync Now,Ignore")
            If iRval = 1 Then

                myMenu_eMenuSelect("Sync")
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Does nothing unless VERSIONREQUIRED is set and differs from the running version. A version
    ''' starting with "2" asks the user to download it; "Download Now" opens the updates page,
    ''' closes the form and returns True. Any other version is a batch patch, looked up as ZIP files
    ''' under Temp\Patches with the dots removed, e.g. "1.4.2" looks in Patches\142. A message is
    ''' shown whether or not the ZIP files are present.
    ''' </summary>
    Private Function CheckForUpdates() As Boolean

        Dim sVerReq As String = GetConfigSetting("VERSIONREQUIRED")
        If sVerReq = "" Then Return False
        If sVerReq = GetAppVer() Then Return False

        Dim iRval As Integer
        If sVerReq.StartsWith("2") Then
            'Full internet version required, do not force download 
            iRval = myPopup.askQuestion("A new " & GetAppName() & " version has been approved (v" & sVerReq & "). Please download as soon as possible", "Download Now,Later")
            If iRval = 1 Then
                OpenUpdatesPage()
                Close()
                Return True
            End If
        Else
            'Batch version 
            Dim sFolder As String = pelritoUtils.GetTempFolder & "\Patches\" & sVerReq.Replace(".", "")

            If pelritoUtils.GetFileCount(sFolder, "*.ZIP") <= 0 Then
                MessageBox.Show("A new " & GetAppName() & " version has been approved but not yet downloaed (v" & sVerReq & "). Please resync Now.", GetAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return False
            End If
            MessageBox.Show("A new " & GetAppName() & " version has been downloaded (v" & sVerReq & "), and will be installed on restart.", GetAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Without a required version it opens CUSTOMURL, or a default page when that is unset. With
    ''' one, it opens a CAB download named after the version with the dots removed. In both cases it
    ''' waits five seconds and then exits the application.
    ''' </summary>
    Private Sub OpenUpdatesPage()

        Dim sVerReq As String = GetConfigSetting("VERSIONREQUIRED")
        If sVerReq = "" Then
            Dim sURL As String = GetConfigSetting("CUSTOMURL")
            If sURL = "" Then sURL = "http://updates.example"
            StartNewApp("iexplore", sURL, False, False, False)
        Else
            Dim sURL As String = "http://updates.example/apps/k-mobile" & sVerReq.Replace(".", "") & ".CAB"
            StartNewApp("iexplore", sURL, False, False, False)
        End If
        pauseForSecs(5)
        ExitApp()

    End Sub

    ''' <summary>
    ''' Hides the drive lines, loads the Home menu and, when GPRS is managed, refreshes the
    ''' connectivity status.
    ''' </summary>
    Private Sub GoHome()

        Me.mDriveLines.Visible = False

        myMenu.LoadMenu("Home")
        'Show the connectivity status 
        If _bManagedGPRS Then UpdateConnectivityStatus()

    End Sub

    Private Function GetMessagingStatus() As String

        Dim sMessagerStatus As String = ""

        ' Counts the .msg files in the Cache folder, e.g. "Queued Messages:3".
        sMessagerStatus &= "Queued Messages:" & GetFileCount(GetMyDaldarixFolder() & "\Cache", "*.msg")

        Return sMessagerStatus

    End Function

    ''' <summary>
    ''' Shows the version, the registered company and the message queue count. "Check for updates"
    ''' is offered only when no version is required. Choosing it opens the updates page, which exits
    ''' the app, so going home and sending the next queued message are skipped.
    ''' </summary>
    Private Sub ShowAboutScreen()

        Dim sVerReq As String = GetConfigSetting("VERSIONREQUIRED")
        Dim sMessagerStatus As String = GetMessagingStatus()

        If sVerReq = "" Then
            Dim iRval As Integer = myPopup.askQuestion(GetAppName() & " v" & GetAppVer() & Environment.NewLine & "Registered to " & GetConfigSetting("Company") & Environment.NewLine & sMessagerStatus, "Check for updates,OK")
            If iRval = 1 Then 'Check for updates
                OpenUpdatesPage()
                Exit Sub
            End If
        Else
            myPopup.askQuestion(GetAppName() & " v" & GetAppVer() & Environment.NewLine & "Registered to " & GetConfigSetting("Company") & Environment.NewLine & sMessagerStatus, "OK")
        End If

        GoHome()

        SendNextQueuedMessage()

    End Sub

    ''' <summary>
    ''' With no admin password configured the test always passes. Otherwise the entered text must
    ''' match exactly.
    ''' </summary>
    Private Function PasswordTestPassed() As Boolean

        Dim sTest As String
        Dim sREQ As String = GetConfigSetting("ADMINPASSWORD")
        If sREQ = "" Then Return True

        sTest = QuickSIP("Admin Password", "", "")
        If sTest = sREQ Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Builds the exit choices as "Yes", the optional extras, then "No", and returns the chosen
    ''' label rather than its position. For example, with no extras the choices are "Yes,No", and
    ''' picking 2 returns "No". Powerdown needs the power program to exist, a non-PC device and a
    ''' COMPANY not starting with the excluded prefix.
    ''' </summary>
    Private Function CloseDownOptions() As String

        Dim sOpts As String = "Yes"

        Dim bPowerDown As Boolean = True
        If Not File.Exists(getAppPath() & "\pelritoPower.exe") Then bPowerDown = False
        If isPC() Then bPowerDown = False ' Currently on the desktop version turning it off prevents it running again (even when the power button is pressed
        If GetConfigSetting("COMPANY").StartsWith("BRIRERA") Then bPowerDown = False
        If bPowerDown Then sOpts &= ",Powerdown"

        If GetConfigSetting("LONEWORKER").Contains("Active") Then sOpts &= ",Disable lone worker"
        If GetConfigSetting("LONEWORKER").Contains("Suspended") Then sOpts &= ",Enable lone worker"
        sOpts &= ",No"

        Dim iChoice As Integer = myPopup.askQuestion("Do you want to exit?", sOpts)

        Return getCSVField(iChoice - 1, sOpts, ",")

    End Function

    ''' <summary>
    ''' Writes a PowerDown.mrk marker for a powerdown or reboot request. When Encryption is "True"
    ''' it encrypts the current job and reports the result. On a device that is not a PC it launches
    ''' the splash program before exiting.
    ''' </summary>
    Private Sub ExitToFrontScreen(ByVal bPowerDown As Boolean, ByVal bREBOOT As Boolean)

        If bPowerDown Then
            WriteCompleteFile(GetTempFolder() & "\PowerDown.mrk", "powerdown")
        End If

        If bREBOOT Then
            WriteCompleteFile(GetTempFolder() & "\PowerDown.mrk", "REBOOT")
        End If

        If GetConfigSetting("Encryption") = "True" Then
            If Not EncryptJFL(GetCurrentJob) Then
                MessageBox.Show("failed EN 1")
            Else
                MessageBox.Show("Encryted")
            End If
        End If

        Dim sFScreen As String = getAppPath() & "\pelritoDeviceSplash.exe"
        If Not isPC() Then StartNewApp(sFScreen, "", True, False, False)

        ExitApp()

    End Sub

#End Region

End Class
