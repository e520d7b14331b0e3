' Event handling for the main form: one menu handler takes a command string from the menu or popup
' and dispatches it to the map, data view, data entry, job manager or external programs. Some
' commands arrive as a prefix plus a feature name, or as a command plus a comma-separated
' parameter, and are normalised before the main Select Case. Popup toolboxes stamp myPopup.Tag
' with their view, so shared popup commands such as Delete and Navigate act on the right view.
' Shared form fields such as _bMapIsDigitising and _bRecordFromMap link one command to a later
' one. Helpers find the oldest queued message file, time the last tracking message, and store the
' last GPS position in config.
Imports pelritoGPS
Imports pelritoDSP.TrackingMessage
Imports pelritoDSP.PathLoggerConnect
Imports pelritoDSP.mLaserImporter

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region "Menu and Popup Events"
    ''' <summary>
    ''' Prefixed record, select and switch commands return early, so they skip the Select Case and
    ''' its Case Else that sends the user home.
    ''' </summary>
    Private Sub myMenu_eMenuSelect(ByVal s As String) Handles myMenu.eMenuSelect
        Dim optList As String = ""

        ' The pending alert icon is shown before any command runs, including those that return
        ' early.
        If _bShowMessagesIconOnNextGPS Then ShowAlertIcon()

        ' The prefix plus one separator character is stripped to leave the feature name, e.g.
        ' "DoRecord,Pipe" (8 letters plus comma) becomes "Pipe" via Substring(9).
        If s.StartsWith("DoRecord") Or s.StartsWith("FSRecord") Then
            s = s.Substring(9)
            SimpleGPSRecord(s, "")

            Return 'the action will clear the menu when it completes
        ElseIf s.StartsWith("DVIQuickClose") Then
            ' "DVIQuickClose" has 13 letters, so Substring(14) also drops the separator after it.
            s = s.Substring(14)
            SimpleGPSRecord(s, "")
            Return 'the action will clear the menu when it completes
        ElseIf s.StartsWith("DoSelect") Or s.StartsWith("FSSelect") Then 'Select item from the data view
            ' Only the FSSelect form has to open the data view first, then both forms filter it
            ' with "3," and the remaining name, e.g. "DoSelect,Pipe" gives filter "3,Pipe".
            If s.StartsWith("FSSelect") Then ShowDataView()
            s = s.Substring(9)
            myDataView.Visible = True
            myDataView.ApplyFilter("3," & s)
            myMenu.LoadMenu("Data View")
            Return 'the action will clear the menu when it completes
        ElseIf s.StartsWith("Switch to") Or s.StartsWith("FSSelect") Then 'Oportunity to switch
            ' "Switch to" is 9 characters with its space, so "Switch to Pipe" yields "Pipe" for
            ' QuickSwitchForm.
            s = s.Substring(10)

            QuickSwitchForm(s)

            Return 'the action will clear the menu when it completes
        End If


        ' Field 0 becomes the command tested below and field 1 is kept in optList as its
        ' parameter, used by LoadMenu and FSFindRecord.
        If s.Contains(",") Then 'Contains comma separated params?
            optList = getCSVField(1, s, ",")
            s = getCSVField(0, s, ",")
        End If

        'Handle a queued Accept selection
        If s = "DigitiseAccept999" Then 'Is a queued process
            If Not _bMapIsDigitising Then
                'This option does not work on this screen.
                Exit Sub
            Else
                s = "DigitiseAccept"
                'Do the accept process below
            End If
        End If

        Select Case s
            Case "Windows" 'The windows key has been pressed. Quit the app?
                ' Pending updates or a sync backlog each end the handler before the close-down
                ' question is asked.
                myMapView.SaveMapLocation() 'Save the map position so that it will re-open at the same place and zoom
                CheckFolderSizes()
                If CheckForUpdates() Then Exit Sub
                If CheckForSyncBacklog() Then Exit Sub

                ' The answer chooses one of three outcomes: "Yes" exits to the front screen,
                ' "Powerdown" exits with the first flag set, and any answer containing "lone
                ' worker" toggles that mode and stays in the app.
                Dim ans As String = CloseDownOptions()
                If ans = "Yes" Then ExitToFrontScreen(False, False)
                If ans.Contains("lone worker") Then ToggleLoneWorker()
                If ans = "Powerdown" Then ExitToFrontScreen(True, False)


            Case "About"
                ShowAboutScreen()
            Case "FullDataView"
                ShowDataView()
                myDataView.ApplyFilter("1")
            Case "DataView"
                ShowDataView()
            Case "JobManager"
                GPSStopPPdata()
                ShowJobManager()
            Case "MapView"
                SaveLatestLocations()
                ShowMapView(True)

            Case "DataViewMap"
                ZoomOver(myDataView.GetSelectedFeature())

            Case "DataViewEdit"
                _bEditedFromMap = False 'tells the "Data Entry screen" to come back here
                ShowDataEdit(myDataView.GetSelectedFeature())

            Case "MapViewEdit"
                _bEditedFromMap = True 'tells the "Data Entry screen" to come back here
                ShowDataEdit(myMapView.GetSelectedFeature())


            Case "Settings"
                ' A failed password check goes home without opening the settings screen.
                If PasswordTestPassed() Then ShowSettingsDataEntry(True) Else GoHome()

            Case "AbortSettings"
                ResetAppHeader()
                ShowHome()
                GoHome()

            Case "SaveSettings"
                ' When saving fails the settings menu is reloaded so the user stays on the
                ' settings screen.
                If Not SaveSettingsDataEntry() Then
                    myMenu.LoadMenu("ReShowSettingsMenu")
                Else
                    ShowHome()
                    GoHome()
                End If


            Case "Home"
                _bRecordFromMap = False
                ShowHome()
                GoHome()

            Case "GPS"
                ShowGPS()
                ShowHome()
                GoHome()

            Case "MenuRecord" 'Create a new shape via the menu
                ' With the big display panel enabled, the big panel replaces feature selection and
                ' the last location is not saved.
                If _bDisplayBIG Then
                    ShowBigPanel()
                Else
                    'Just help set up the menu
                    SaveLatestLocations()
                    _bRecordFromMap = False
                    ShowFeatureSelection("DoRecord")
                End If

            Case "MapRecord" 'Create a new shape via the map
                SaveLatestLocations()
                ' The map flag is set before the branch, so rapid mode and normal feature
                ' selection both treat the record as started from the map.
                _bRecordFromMap = True

                If _bRapidRecordFromMap Then
                    ToggleRapidMode()
                Else
                    ShowFeatureSelection("DoRecord")
                End If


            Case "MenuRecord+1"
                ' Here "+1" and "-1" go to ShowFeatureSelection in place of a command prefix such
                ' as "DoRecord".
                ShowFeatureSelection("+1")

            Case "MenuRecord-1"
                ShowFeatureSelection("-1")

            Case "CancelRecord", "NextPageRecord"
                PostDataEntryReturnToAppropiateScreen(True)

            Case "MapToolbox"
                ' Pressing the toolbox button again while the popup is open closes it in place of
                ' rebuilding the list.
                If Not myPopup.Visible Then
                    optList = "Delete,Navigate,Select from background"
                    AppendConnectivityOption(optList)
                    AppendLinearOptions(optList)
                    AppendUndoOptions(optList)
                    ' "Map Sync" and "2 Dist" are offered only when isPC() is true.
                    If isPC() Then optList &= ",Map Sync"
                    If isPC() Then optList &= ",2 Dist"

                    ' One extra option depends on the start of the upper-cased COMPANY setting, so
                    ' the test ignores the case of that setting.
                    If isPC() And GetConfigSetting("COMPANY").ToUpper.StartsWith("VALTAVIA") Then
                        optList &= ",DriveLines"
                    End If

                    If GetConfigSetting("WORKFLOW").Contains("Inspection") Then
                        optList &= ",Show ToDo,Show All"
                    End If


                    ' Removing "Delete," works because "Delete" is always first in the list and
                    ' followed by a comma, e.g. "Delete,Navigate,..." becomes "Navigate,...".
                    If GetConfigSetting("PREVENTDELETE") = "Yes" Then
                        optList = optList.Replace("Delete,", "")
                    End If

                    ' The tag tells the shared "Delete" and "Navigate" cases below which view's
                    ' selected feature to act on.
                    myPopup.Tag = "MapView"
                    myPopup.popupMenu(optList, myMenu.GetLastRowPos - 2)

                Else
                    myPopup.Visible = False
                End If

            Case "DriveLines"
                ' The visibility flag is flipped first and the new value is passed to
                ' InitDriveLines, so one command both shows and hides the lines.
                mDriveLines.Visible = Not mDriveLines.Visible
                InitDriveLines(mDriveLines.Visible)


            Case "MapZoomIn"
                myMapView.Zoom(1)

            Case "MapZoomOut"
                myMapView.Zoom(-1)

            Case "MapZoomGPS"
                myMapView.Zoom(0)

            Case "MapZoomWindow"
                myMapView.toggleZoomMode()

            Case "2 Dist"
                myMapView.SetClickMode(130)

            Case "Show ToDo"
                myMapView.ShowToDo(True)
                myDataView.ShowToDo(True)
            Case "Show All"
                myMapView.ShowToDo(False)
                myDataView.ShowToDo(False)
            Case "Select from background"
                myMapView.SetClickMode(80) 'set this up as a selection tool now.

            Case "MapDeleteLast"
                DeleteLastFeature()

            Case "Map Sync"
                myMapView.InitiateWMScalls(False)

            Case "Undo"
                Undo()

            Case "Split area"
                myMapView.SetClickMode(110)

            Case "Offset line"
                Dim ans = QuickSIP("Enter Offset", "", "FieldType:""Numeric"",FieldLength:""8""")
                If ans = "" Then Exit Sub
                myMapView.SetOffsetValue(pelritoUtils.ToDouble(ans), False)
                myMapView.SetClickMode(120)


            Case "Double offset"
                Dim ans = QuickSIP("Enter Offset", "", "FieldType:""Numeric"",FieldLength:""8""")
                If ans = "" Then Exit Sub
                ' Double offset only stores the value with the second flag True and, unlike
                ' "Offset line", does not change the click mode here.
                myMapView.SetOffsetValue(pelritoUtils.ToDouble(ans), True)


            Case "Connect to point"
                ' The selected feature is stored in a form field before the click mode changes, so
                ' it remains available when the user picks the point.
                _fSourceLinearFeature = myMapView.GetSelectedFeature()
                myMapView.SetClickMode(90) 'Connect to point

            Case "JobManToolbox"
                Dim bJobOpen As Boolean = True
                If Not myPopup.Visible Then
                    myPopup.Tag = "JobManagerView"
                    optList = "Show All/Hide Finished,Delete Job,Delete All Finished"
                    ' The Replace inserts "Duplicate Job" just before "Delete Job".
                    If bJobOpen Then optList = optList.Replace("Delete Job", "Duplicate Job,Delete Job")
                    ' The first Replace needs the trailing comma to match, and the second removes
                    ' "Delete All Finished" wherever it is.
                    If GetConfigSetting("PREVENTDELETE") = "Yes" Then
                        optList = optList.Replace("Delete Job,", "").Replace("Delete All Finished", "")
                    End If
                    myPopup.popupMenu(optList, myMenu.GetLastRowPos - 2)
                Else
                    myPopup.Visible = False
                End If

            Case "Show All/Hide Finished"
                myJobManager.ToggleShowAll()

            Case "Portal Assignment"
                myJobManager.PortalAssignment()

            Case "DataViewToolbox"
                If Not myPopup.Visible Then
                    myPopup.Tag = "DataView"
                    optList = "Delete,Navigate,Filter,Show Distance"
                    If GetConfigSetting("PREVENTDELETE") = "Yes" Then
                        optList = optList.Replace("Delete,", "")
                    End If
                    myPopup.popupMenu(optList, myMenu.GetLastRowPos - 2)
                Else
                    myPopup.Visible = False
                End If

            Case "DataViewSearch"
                ' "..." is the default text, so an unchanged answer applies no filter, while any
                ' other text is filtered with the "5," prefix; the Data View menu is reloaded
                ' either way.
                Dim p As String = QuickSIP("Search", "...", "")
                If Not p = "..." Then myDataView.ApplyFilter("5," & p)
                myMenu.LoadMenu("Data View")

            Case "DataEntryRepeat"
                myDataEntry.RepeatRemeberedFields()


            Case "QuickSwitch"
                If myPopup.Visible = False Then
                    ShowQuickSwap()
                Else
                    myPopup.Visible = False
                End If

            Case "AirCamSync"
                ' The helper app is found relative to the application folder.
                Dim sPath = getAppPath() & "\AirCam\pelritoAirPhoto.exe"
                StartNewApp(sPath, "", True, False, False)

            Case "View PDF"
                SwitchToPDF()


            Case "Delete"
                ' The Boolean says whether the request came from the data view (True) or the map
                ' (False), based on the tag set when the popup opened.
                If myPopup.Tag = "DataView" Then DeleteSelectedFeature(True)
                If myPopup.Tag = "MapView" Then DeleteSelectedFeature(False)

            Case "Navigate"
                If myPopup.Tag = "DataView" Then NavigateToSelectedFeature(True)
                If myPopup.Tag = "MapView" Then NavigateToSelectedFeature(False)

            Case "Edit"
                MessageBox.Show("Do " & s)


            Case "Filter"
                DisplayFilterMenu()

            Case "Show Distance"
                AddDistanceToDataView()

            Case "DataEntrySave"
                Dim bHasSegmented As Boolean = False
                ' FinishDataEntry reports through its ByRef argument whether the feature was
                ' segmented, which decides the follow-up screen.
                If FinishDataEntry(True, bHasSegmented) Then

                    PlaySoundFile("Store.WAV")

                    If myDataEntry.Visible = True Then myDataEntry.Visible = False
                    ' Feature selection reopens only when all three hold: the feature was
                    ' segmented, RETURNTOFEATURES is "True", and SCHEMA has at least one "+", e.g.
                    ' "A+B" has a count of 1.
                    If bHasSegmented And GetConfigSetting("RETURNTOFEATURES") = "True" And getCharCount(GetConfigSetting("SCHEMA"), "+") > 0 Then
                        ShowFeatureSelection("DoRecord")
                    End If


                End If

            Case "DataEntryCancel"
                ' Answer 2 ("Return to data entry") leaves the form open and the feature
                ' untouched.
                Dim Ans As Integer = myPopup.askQuestion("Do you want to abort this feature?", "Abort capture,Return to data entry")
                If Ans = 2 Then Exit Sub

                Dim bShowMenu As Boolean = False

                If myDataEntry.Visible = True Then myDataEntry.Visible = False
                ' False tells FinishDataEntry to discard instead of store; the ByRef flag it sets
                ' is not read afterwards.
                FinishDataEntry(False, bShowMenu)


            Case "DataEntryLocateNow"
                myMapView.SetNextGPSFunction(21) 'Set this up to happen on the next GPS event.

            Case "DataEntryCameraNow"
                myDataEntry.JumpToCameraNow()

            Case "DataEntryReturnToMain"
                myDataEntry.ReturnToMainView()

            Case "FillEmptyDataEntry"
                myDataEntry.CompleteSubSection()

            Case "Sync"
                GPSStopPPdata()
                SendNextQueuedMessage()
                StartFinishWatch()
                StartNewApp(getAppPath() & "\pelritoSync.exe", "", True, False, False)
                myMenu.Visible = False
                GoHome()

            Case "DigitiseCancel", "Cancel capture"
                _bMapIsDigitising = False
                ' Function 0 stops any pending next-GPS action before leaving the map.
                myMapView.SetNextGPSFunction(0) 'Set this up to happen on the next GPS event.
                ReturnToDataEntryView()

            Case "DigitiseGPS"
                ' Two thresholds: above the absolute limit the command silently does nothing, and
                ' between target and absolute it asks first, e.g. target 0.5, absolute 2.0,
                ' accuracy 1.2 gives a warning while 2.5 does nothing.
                If _dGPSacc > _dAbsoluteAccuracy Then Exit Sub

                If _dGPSacc > _dTargetAccuracy Then
                    Dim Ans As Integer = myPopup.askQuestion("Warning - Capture tolerance exceeded", "Continue,Cancel")
                    If Ans = 2 Then Exit Sub
                End If

                myMapView.SetNextGPSFunction(11) 'Set this up to happen on the next GPS event.
                SetSupplementryAttributes()

            Case "DigitiseGPSAsBuilt"
                ' Answer 4 ("Cancel") matches no branch, so nothing is armed.
                Dim Ans As Integer = myPopup.askQuestion("Select Digitisation Method", "GPS,Laser Offset,Laser Extend,Cancel")
                If Ans = 1 Then
                    myMapView.SetNextGPSFunction(11) 'Set this up to force the next GPS event to do this.
                ElseIf Ans = 2 Then
                    myMapView.SetClickMode(50) 'Force the laser offset
                ElseIf Ans = 3 Then
                    myMapView.SetClickMode(51) 'Force the laser extend
                End If


            Case "DigitiseAccept"
                ' Without an active digitising session there is no geometry to hand over, so the
                ' command is ignored.
                If Not _bMapIsDigitising Then Exit Sub
                myMapView.SetNextGPSFunction(0) 'Set this back to ignore
                'Try and move the data from the map into the data entry object. Get it from myMapview digitised object
                myDataEntry.SetNewGeom(myMapView.GetDigitisedGeom(), myMapView.GetDigitisedGeomAttribute(), myMapView.GetGeomQA())
                ReturnToDataEntryView()
                'Force upstream connection selection
                If myDataEntry.UpdatePipeConnectivity() Then
                    myMenu.mButton2.ManualConfigure(99, 2, "Dual", "DualView")
                End If

                ' The digitising flag is cleared last, after the geometry has been transferred.
                _bMapIsDigitising = False

            Case "DualView"
                Dim sPath = getAppPath() & "\pelritoDualPhoto.exe"
                StartNewApp(sPath, "", True, False, False)

            Case "LinearCaptureToolbox"
                If Not myPopup.Visible Then
                    ' These popup items return to this handler as commands, e.g. "Undo Node"
                    ' shares the DigitiseUndo case and "Cancel capture" shares DigitiseCancel.
                    myPopup.popupMenu("Undo Node,Discard All,Suspend feature,Segmentate,Join Segments,Offset move,Switch feature,Duplicate Node,Cancel capture", myMenu.GetLastRowPos - 2)
                Else
                    myPopup.Visible = False
                End If

            Case "PointCaptureToolbox"
                If Not myPopup.Visible Then
                    myPopup.popupMenu("Repeat Location", myMenu.GetLastRowPos - 2)
                Else
                    myPopup.Visible = False
                End If

            Case "Offset move"
                myMapView.SetClickMode(140)

            Case "Repeat Location"
                ' The cached LastXY.TXT text is passed as-is as the preview geometry, re-using the
                ' last stored coordinates.
                Dim sExtendLineXY As String = ReadCompleteFile(GetMyDaldarixFolder() & "\Cache\LastXY.TXT")
                myMapView.SetPreviewGeom(sExtendLineXY)

            Case "Suspend feature"
                SuspendFeature()

            Case "Segmentate"
                SegmentateFeature()

            Case "Switch feature"
                SwitchFeatures()

            Case "Join Segments"
                JoinSegments()

            Case "Duplicate Node"
                InsertFeatureWihDuplicateCoord()

            Case "DigitiseUndo", "Undo Node"
                ' SetPreviewGeom also takes command words: "UNDO" here, and "CLEAR" and
                ' "CLEARCONSTRUCTION" in Discard All.
                myMapView.SetPreviewGeom("UNDO")

            Case "DigitiseAddNode"
                PlaySoundFile("Save.WAV")
                myMapView.SetNextGPSFunction(12) 'Set this up to happen on the next GPS event.


            Case "DigitiseAddNodeAsBuilt"
                Dim Ans As Integer = myPopup.askQuestion("Select Node Digitisation Method", "GPS,Laser Offset,Laser Extend,Cancel")
                If Ans = 1 Then
                    myMapView.SetNextGPSFunction(12) 'Set this up to happen on the next GPS event.
                ElseIf Ans = 2 Then
                    myMapView.SetClickMode(60) 'Force the laser offset
                ElseIf Ans = 3 Then
                    myMapView.SetClickMode(61) 'Force the laser extend
                End If

            Case "Discard All"
                ' Both clears are sent so that the preview and the construction geometry are
                ' emptied.
                myMapView.SetPreviewGeom("CLEAR")
                myMapView.SetPreviewGeom("CLEARCONSTRUCTION")

            Case "Auto record"
                myMenu.LoadMenu("AutoRecord")
                'Go to auto record menu

            Case "AutoRecStart"
                ' Start and suspend call the same routine, and the flag picks which one.
                StartAutoRecord(True)


            Case "AutoRecSuspend"
                StartAutoRecord(False)

            Case "OpenJob"
                ' The job name is read from the job manager; if opening fails the Job Manager menu
                ' is reloaded instead of going home.
                If Not ProcessOpenJob(myJobManager.GetJobNameToOpen(True)) Then
                    myMenu.LoadMenu("Job Manager")
                Else
                    ShowHome()
                    GoHome()
                End If

            Case "NewJob"
                ShowNewJobDataEntry()

            Case "AbortNewJob"
                ShowJobManager()

            Case "MakeNewJob"
                ' On failure the handler exits without touching the menu, so the user can correct
                ' the new-job form.
                If CreateNewJob() Then
                    ShowHome()
                    GoHome()
                Else
                    Exit Sub 'orginal menu will still be showing
                End If


            Case "QuickNextJob"
                CreateNextJob()
                ShowHome()
                GoHome()


            Case "FinishJob"
                Dim ans As Integer = 0
                ' For BRIRERA only two buttons are shown, and 1 is added so the numbers match the
                ' three-button case. "Finish && Queue" becomes 2 and "Cancel" becomes 3.
                If GetConfigSetting("COMPANY").ToUpper.StartsWith("BRIRERA") Then
                    ans = myPopup.askQuestion("Finish '" & myJobManager.GetJobNameToOpen(False) & "' Job", "Finish && Queue,Cancel")
                    ans += 1
                Else
                    ans = myPopup.askQuestion("Finish '" & myJobManager.GetJobNameToOpen(False) & "' Job", "Finish,Finish && Queue,Cancel")
                End If

                ' Answers 1 and 2 both finish the job, and only 2 passes True for the sync check;
                ' Cancel skips it, but the job manager is reloaded in every case.
                If ans = 1 Or ans = 2 Then
                    Dim bCheckForSync As Boolean = False
                    If ans = 2 Then bCheckForSync = True
                    myJobManager.FinishJob(myJobManager.GetJobNameToOpen(False), bCheckForSync)
                End If
                ShowJobManager()

            Case "Delete Job"
                ' Only answer 1 deletes, and the job manager view is reloaded only after a
                ' deletion.
                Dim ans As Integer = myPopup.askQuestion("Warning! '" & myJobManager.GetJobNameToOpen(False) & "' will be permanently deleted", "Delete,Cancel")
                If ans = 1 Then
                    myJobManager.DeleteJob(myJobManager.GetJobNameToOpen(False))
                    ShowJobManager() 'reload (same code as existing job
                End If

            Case "Duplicate Job"
                ' The source is the CURRENTJOB setting, and its file name without extension is
                ' shown in the prompt, e.g. "Survey1.job" appears as "Survey1"; an empty name
                ' cancels.
                Dim sSourceJob = GetConfigSetting("CURRENTJOB")
                Dim sJobName = QuickSIP("New JobName (Duplicate " & IO.Path.GetFileNameWithoutExtension(sSourceJob) & ")", "", "")
                If sJobName = "" Then Exit Sub
                myJobManager.DuplicateCurrentJob(sSourceJob, sJobName)

            Case "Delete All Finished"
                Dim ans As Integer = myPopup.askQuestion("Warning! All finished jobs will be permanently deleted", "Delete,Cancel")
                If ans = 1 Then
                    myJobManager.DeleteAllFinishedJobs()
                    ShowJobManager() 'reload (same code as existing job
                End If

            Case "FSPostMortem"
                StartNewApp("\My Documents\Reports\PostMortem.html", "", False, False, False)
                GoHome()

            Case "LoadMenu"
                ' The menu name comes from the parameter split off earlier, e.g. "LoadMenu,Data
                ' View" loads "Data View".
                ShowHome()
                myMenu.LoadMenu(optList)

            Case "ABabandon"
                ' Leaving as-built mode returns to the map with a background-selection click mode
                ' while keeping map recording on.
                _bAsBuiltMode = False
                _bRecordFromMap = True
                ShowMapView(True)
                myMapView.SetClickMode(40) 'Select from background


            Case "ABDR4" 'A set an item from the data view

                _bAsBuiltMode = False
                ShowMapView(True)

            Case "ABnewPipes" 'Create a new shape via the map
                ' As-built recording is flagged before feature selection opens, so the later
                ' capture runs in as-built mode.
                _bAsBuiltMode = True
                _bRecordFromMap = True

                ShowFeatureSelection("DoRecord")

                'Orginal devise to get a grid from the feature catalogue
            Case "FSFindRecord"
                ' The parameter split off earlier is passed straight to EditOrRecord.
                EditOrRecord(optList)

            Case Else
                'If nothing else then return to home
                ShowHome()
                GoHome()
        End Select

    End Sub


    Private Sub myMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myMenu.Click

    End Sub
    Private Sub List_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub List_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    End Sub

    Private Sub List_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub myPopup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myPopup.Click

    End Sub
#End Region

#Region "Map Events"


    Private Sub myMapView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myMapView.Click

    End Sub

#End Region

    ''' <summary>
    ''' Seconds since _dtLastTrackTime; CInt rounds TotalSeconds to the nearest whole number, e.g.
    ''' 90.6 seconds gives 91.
    ''' </summary>
    Private Function TimeSinceLastTrackingMessage() As Integer
        Dim cTimeSpan As TimeSpan = Date.Now.Subtract(_dtLastTrackTime)
        Return CInt(cTimeSpan.TotalSeconds)
    End Function

    ''' <summary>
    ''' Returns the full path of the next message file to send, or an empty string when none is
    ''' waiting or a pause.txt file is present in the cache folder.
    ''' </summary>
    Private Function FindOldestMSGfile() As String
        If IO.File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Cache\pause.txt") Then Return ""

        Dim sFiles() As String = IO.Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder() & "\Cache", "P*.msg") 'returns an array of all file paths in that directory matching the spec
        ' Sorting by creation time in ascending order puts the oldest file at index 0; the
        ' comparer reads file times for each comparison.
        Array.Sort(sFiles, Function(a As String, b As String) IO.File.GetCreationTime(a).CompareTo(IO.File.GetCreationTime(b)))
        'Give the P files preference ...
        If sFiles.Length > 0 Then
            Return sFiles(0) 'Oldest is first..
        End If

        ' The second search only runs when no P-prefixed file exists, and "*.msg" then matches any
        ' remaining message file.
        Dim sFilesB() As String = IO.Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder() & "\Cache", "*.msg") 'returns an array of all file paths in that directory matching the spec
        Array.Sort(sFilesB, Function(a As String, b As String) IO.File.GetCreationTime(a).CompareTo(IO.File.GetCreationTime(b)))
        If sFilesB.Length > 0 Then
            Return sFilesB(0) 'Oldest is first..
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Stores the latest GPS fixes in config so later screens and sessions can reuse them; a value
    ''' is rewritten only when its request succeeds, otherwise the previous one stays.
    ''' </summary>
    Private Sub SaveLatestLocations()
        Dim dHeight As Double, dEasting As Double, dNorthing As Double
        Dim dLat As Double, dLon As Double, dLev As Double

        If GPSkmtRequestLastENZ(dEasting, dNorthing, dHeight) Then
            ' The invariant culture keeps "." as the decimal mark so the comma joining the pair
            ' stays unambiguous, e.g. 512345.678 and 6789012.34 become "512345.7,6789012.3".
            SetConfigSetting("LASTEN", dEasting.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & "," & dNorthing.ToString("0.0", Globalization.CultureInfo.InvariantCulture))
        End If

        If GPSkmtRequestLastLatLng(dLat, dLon, dLev) Then
            ' Latitude and longitude use six decimals and the same invariant format, so the level
            ' value returned with them is not stored.
            SetConfigSetting("LASTLATLNG", dLat.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) & "," & dLon.ToString("0.000000", Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub


End Class
