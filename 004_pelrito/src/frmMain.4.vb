' Handles the main form's startup checks, screen switching, keyboard shortcuts, tracker replies
' and the merging of shared live files into the current job. frmMain_Load checks the demo file and
' the storage location, creates folders, sets up the tracker and the GPS control, and then starts
' Timer1. Each Show method places its panel at the menu's width and down to just above the menu's
' last row, brings it to the front, loads a named menu and, in split view, puts the map beside it.
' The data view and map view call IntegrateLiveSync, which runs MergeJobs on each .live file and
' then archives that file. Shared fields such as _bFirstTimeMapView, _bUseNMEAgps and _bSendNext
' carry state between these calls.
Imports System.IO
Imports pelritoTracker

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles the tracker's QueueChanged event. Only a plain ACK moves the send queue forward:
    ''' "+++" replies, rejected ids and LIVEUPDATE messages do not call SendNextQueuedMessage.
    ''' </summary>
    Private Sub TrackerResponce(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Holds the raw status so the error box can show it; it stays empty if the cast fails
        ' first.
        Dim s As String = ""
        Try
            ' Implicit conversion: if e is not a QueueChangedEventArgs it throws, and the Catch
            ' below reports it.
            Dim myEventArgs As QueueChangedEventArgs = e
            s = myEventArgs.sStatus

            ' The length test needs at least seven characters after "ACK:", e.g. "ACK:1234567" (11
            ' characters) passes and gives sResp "1234567".
            If myEventArgs.sStatus.StartsWith("ACK:") AndAlso myEventArgs.sStatus.Length > 10 Then

                Dim sResp As String = myEventArgs.sStatus.Substring(4)

                ' The remainder after "+++" goes to ProcessIncomingMessages, and no cache files
                ' are deleted.
                If sResp.StartsWith("+++") Then 'CellID Response
                    ProcessIncomingMessages(sResp.Substring(3))
                    Return
                End If

                ' The id is used as a file name, so any reply holding "\", "/" or ":", or whose
                ' file name part differs from the whole, is dropped. For example "..\x" returns
                ' here before any delete.
                If sResp.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0 OrElse Path.GetFileName(sResp) <> sResp Then
                    Return
                End If

                ' The id names the cached message, e.g. id 1234567 gives Cache\1234567.msg.
                Dim sFILE As String = GetMyDaldarixFolder() & "\Cache\" & sResp & ".msg"
                DeleteFile(sFILE)

                'TICKET#70 LIVEFEED THING
                sFILE = GetMyDaldarixFolder() & "\Cache\LF" & sResp & ".msg"
                ' In test mode the live-feed copy is kept as a .bak file before it is deleted.
                If isMETesting() Then
                    CopyFile(sFILE, IO.Path.ChangeExtension(sFILE, ".bak"))
                End If

                DeleteFile(sFILE)
                ' Both cache files for this id are gone before the next queued message is sent.
                SendNextQueuedMessage()

            ElseIf myEventArgs.sStatus.StartsWith("LIVEUPDATE:") AndAlso myEventArgs.sStatus.Length > 12 Then
                ' "LIVEUPDATE:" is 11 characters, so Substring(12) also skips the character after
                ' the colon. The length test makes sure at least one character is left.
                StoreLiveSyncUpdate(myEventArgs.sStatus.Substring(12))


            End If
        Catch ex As Exception
            ' Any failure above is shown together with the raw status that caused it.
            MessageBox.Show("Responce Err:" & ex.Message & "," & s)
        End Try
    End Sub


    ''' <summary>
    ''' CreateDirectory makes missing parents and does nothing for folders that already exist, so
    ''' this runs on every start without harm.
    ''' </summary>
    Private Sub mkFolders()

        Directory.CreateDirectory(GetMyDaldarixFolder())
        Directory.CreateDirectory(GetMyDaldarixFolder() & "\Forms")
        Directory.CreateDirectory(GetMyDaldarixFolder() & "\Forms\Symbols")
        Directory.CreateDirectory(GetMyDaldarixFolder() & "\Cache")
        Directory.CreateDirectory(GetMyDaldarixFolder() & "\Outbox")
        Directory.CreateDirectory(GetMyDaldarixFolder() & "\Inbox")
        Directory.CreateDirectory(GetMyJobDataFolder())
    End Sub

    ''' <summary>
    ''' A Tracker is always created. The server and the reply handler are set only when
    ''' TRACKERSERVER is set and TRACKINT is not "Off"; otherwise no replies reach TrackerResponce.
    ''' </summary>
    Private Sub initTracking()
        _myTracker = New Tracker

        Dim sName As String = GetConfigSetting("TRACKERSERVER")
        Dim sInterval As String = GetConfigSetting("TRACKINT")
        ' An empty interval counts as tracking switched off.
        If sInterval = "" Then
            sInterval = "Off"
        End If
        If sName <> "" And sInterval <> "Off" Then

            ' The interval is kept in seconds: "5mins" gives 5 * 60 = 300.
            _iTrackingInterval = ToInt(sInterval.Replace("mins", "")) * 60
            _myTracker.SetServer(sName)
            AddHandler _myTracker.QueueChanged, AddressOf TrackerResponce
        End If

        ' Set whether or not tracking is on.
        _bSendNext = True ' start things off with 1st in queue
    End Sub


    ''' <summary>
    ''' Countdown from the ProGPS control. It shows the remaining value each update and hides the
    ''' panel once the value reaches zero or less.
    ''' </summary>
    Private Sub GPS_ePPUpdate(ByVal iTimeRemain As Integer)
        Me.PanelPPcapture.BringToFront()
        Me.lblPPTimeRemain.Text = iTimeRemain.ToString
        Me.lblPPTimeRemain.Refresh()
        If iTimeRemain <= 0 Then
            Me.PanelPPcapture.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The control is added hidden. GetGPSControl returns it only while _bUseNMEAgps is false.
    ''' </summary>
    Private Sub CreateTSIPGPS()

        GPStsip = New ProGPS
        AddHandler GPStsip.eNewPosition, AddressOf GPS_eNewPosition

        AddHandler GPStsip.ePPupdate, AddressOf GPS_ePPUpdate

        GPStsip.Visible = False
        Me.Controls.Add(Me.GPStsip)
    End Sub


    ''' <summary>
    ''' The whole handler, F3 included, works only in the Plotbox workflow. Enter acts on the first
    ''' visible panel, checked in order: data view, data entry, job manager, popup.
    ''' </summary>
    Private Sub frmMain_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If GetConfigSetting("WORKFLOW") <> "Plotbox" Then Exit Sub

        If e.KeyCode = Keys.Enter Then
            If Me.myDataView.Visible = True Then
                ' From the data view, Enter opens the selected row for editing and then starts
                ' locating at once.
                myMenu_eMenuSelect("DataViewEdit")
                myMenu_eMenuSelect("DataEntryLocateNow")

            ElseIf Me.myDataEntry.Visible = True Then
                ' A new entry is saved; an existing one is located again.
                If Me.myDataEntry.IsNew Then
                    myMenu_eMenuSelect("DataEntrySave")
                Else
                    myMenu_eMenuSelect("DataEntryLocateNow")
                End If
            ElseIf myJobManager.Visible = True Then
            ElseIf myPopup.Visible = True Then
            Else
                ' With no panel showing, Enter records a plot.
                myMenu_eMenuSelect("DoRecord Plot")
            End If
        End If
        If e.KeyCode = Keys.F3 Then
            ShowPrecisionApp()
        End If
    End Sub

    ''' <summary>
    ''' Up and Down move the data view row in any workflow.
    ''' </summary>
    Private Sub frmMain_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        If Me.myDataView.Visible = True Then

            If e.KeyCode = Keys.Up Then
                myDataView.RowMove(-1)

            ElseIf e.KeyCode = Keys.Down Then
                myDataView.RowMove(1)

            End If

        End If


    End Sub


    ''' <summary>
    ''' "Internal" or an empty STORAGE setting needs no check. An external path must exist, and a
    ''' sibling folder with "2" appended must not: "E:\Data" fails if "E:\Data2" exists.
    ''' </summary>
    Private Function EnsureSDcardInPlace() As Boolean
        Dim sLoc As String = GetConfigSetting("STORAGE")
        If sLoc = "Internal" Or sLoc = "" Then Return True

        If Not Directory.Exists(sLoc) Then
            MessageBox.Show("The Storage Location '" & sLoc & "' is not available - please check that external storage card is correctly inserted", "Critical Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If
        If Directory.Exists(sLoc & "2") Then
            MessageBox.Show("The Storage Location '" & sLoc & "' has been duplicated - please fix before retrying", "Critical Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads K-Config.pov. A missing file means not expired. "RESET" starts a 30-day period. Text
    ''' longer than 10 characters is read as DateTime ticks. Any other content, including the "###"
    ''' written on expiry, counts as expired.
    ''' </summary>
    Private Function DemoExpired() As Boolean
        Dim sFile As String = GetMyDaldarixFolder() & "\K-Config.pov"
        Dim sTimeString As String
        If Not File.Exists(sFile) Then Return False
        sTimeString = ReadCompleteFile(sFile)
        If sTimeString = "RESET" Then
            ' Stores the ticks for 30 days from now, so later runs take the ticks branch.
            Dim dt1 As DateTime = DateTime.Now.AddDays(30) 'need to allow for weirdness
            sTimeString = dt1.Ticks.ToString()
            WriteCompleteFile(sFile, sTimeString)
            Return False ' not expired but now set for normal run
        ElseIf sTimeString.Length > 10 Then
            Dim dt2 As New DateTime(ToLong(sTimeString))
            Dim dt3 As TimeSpan
            ' dt2 minus now: a stored time two days ahead gives TotalDays of about 2 (not
            ' expired), and one an hour past gives a negative value.
            dt3 = dt2.Subtract(DateTime.Now)
            Dim xDiff As Double = dt3.TotalDays

            If xDiff < 0 Then
                ' "###" is only three characters, so every later run falls through to the final
                ' Return True.
                WriteCompleteFile(sFile, "###")
                Return True
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Startup order matters: the demo and storage checks close the form before any folder is made.
    ''' initTracking and the GPS setup finish before Timer1 starts.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        If isMETesting() Then
            MessageBox.Show("Release Test1")
        End If

        Me.BackColor = System.Drawing.Color.Black
        myMenu.Dock = DockStyle.Fill
        myMenu.Visible = False

        Dim sPath As String = pelrito.GetMyMobileResourcesFile("\MsgAlert.png")
        If File.Exists(sPath) Then
            ' The resource path is passed with its backslashes turned into forward slashes.
            Me.picAlert.Image = New Bitmap(sPath.Replace("\", "/"))
        End If

        Me.panelLogin.Dock = DockStyle.Fill

        ' Midnight of today.
        _dtLastTrackTime = DateTime.Today

        If DemoExpired() Then
            MessageBox.Show("Demo Expired")
            Me.Close()
            Exit Sub
        End If


        If Not EnsureSDcardInPlace() Then
            Me.Close()
            Exit Sub
        End If

        mkFolders() '- ensure there are some folders always 
        ResetAppHeader()

        EnsurePostInstallationFilesInPlace()
        initTracking()
        DeleteFile(GetTempFolder() & "\SyncProcess.txt")

        ' TSIP is used only on a device that is not a PC. "PRECISION" also sets the NMEA driver,
        ' and any other value falls back to NMEA with its default driver.
        If GetConfigSetting("GPSDRIVER") = "TSIP" And Not isPC() Then
            CreateTSIPGPS()
        ElseIf GetConfigSetting("GPSDRIVER") = "PRECISION" Then
            _bUseNMEAgps = True
            NMEA.SetDriver("PRECISION")
        Else
            _bUseNMEAgps = True
        End If

        ' Timer1 ticks each second, starting with timer function 1.
        _iTimerFunction = 1
        Timer1.Interval = 1000

        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Only on forms wider than 600. The map fills the width to the right of the menu. The width
    ''' change is checked before Left moves, so a full redraw happens only when the map width really
    ''' changes.
    ''' </summary>
    Private Sub ShowSideMap()
        Dim bResize As Boolean = False

        If Me.Width <= 600 Then Exit Sub
        If myMapView.Width <> (Me.Width - myMapView.Left) Then
            bResize = True
        End If

        myMenu.Left = 3

        myMapView.Top = 0
        myMapView.Left = myMenu.Width + 4
        myMapView.Width = Me.Width - myMapView.Left
        myMapView.Height = GetAppArea(True)
        ' The map is activated only the first time it is shown; ShowMapView shares this flag.
        If _bFirstTimeMapView Then
            _bFirstTimeMapView = False
            myMapView.Activate()
        End If
        myMapView.Visible = True
        If bResize Then
            myMapView.FullMapRedraw(False)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing in portrait. On the side, the menu takes the right-hand 116 pixels, which
    ''' matches the map width Me.Width - 116 in ShowMapView.
    ''' </summary>
    Private Sub MoveMenuLocation(ByVal bMoveToSide As Boolean)
        If Not isLandscape() Then Exit Sub
        If bMoveToSide Then
            myMenu.Left = Me.Width - 116
        Else
            myMenu.Left = 3
        End If
    End Sub


    ''' <summary>
    ''' Needs an app area of at least 700 and the backdrop file. The picture runs the full form
    ''' height and is sized from the menu's Left and Right.
    ''' </summary>
    Private Sub ShowLogos()
        If GetAppArea(True) < 700 Then Return

        Dim sPath As String = pelrito.GetMyMobileResourcesFile("\BackdropTop.png")
        If Not File.Exists(sPath) Then Return
        Me.pictureBackground.Top = 0
        Me.pictureBackground.Height = Me.Height
        Me.pictureBackground.Left = Me.myMenu.Left
        Me.pictureBackground.Width = Me.myMenu.Right
        Me.pictureBackground.Image = New Bitmap(sPath.Replace("\", "/"))
        Me.pictureBackground.Visible = True
    End Sub


    ''' <summary>
    ''' Hides every panel that is showing and puts the menu back on the left. The side map appears
    ''' again only in split view.
    ''' </summary>
    Private Sub ShowHome()

        MoveMenuLocation(False)
        If Me.myMapView.Visible = True Then
            Me.myMapView.Visible = False
        End If
        If Me.myDataView.Visible = True Then
            Me.myDataView.Visible = False
        End If
        If Me.myDataEntry.Visible = True Then
            Me.myDataEntry.Visible = False
        End If
        If Me.myJobManager.Visible = True Then
            Me.myJobManager.Visible = False
        End If
        If Me.myPopup.Visible = True Then
            Me.myPopup.Visible = False
        End If
        If isSplitView() Then
            ShowSideMap()
        End If

        ' Lines up the wait label's bottom with the bottom of the menu.
        lblWait.Top = myMenu.Top + myMenu.Height - lblWait.Height
        ShowLogos()

    End Sub

    ''' <summary>
    ''' Depends on _bUseNMEAgps from frmMain_Load. GPStsip is only created on the TSIP path, which
    ''' leaves that flag false.
    ''' </summary>
    Private Function GetGPSControl() As Control
        If _bUseNMEAgps Then
            Return NMEA
        Else
            Return GPStsip
        End If
    End Function

    Private Sub ShowJobManager()
        GetGPSControl().Visible = False
        Me.myJobManager.Top = 0
        Me.myJobManager.Left = 0
        Me.myJobManager.Width = myMenu.Width
        Me.myJobManager.Height = myMenu.GetLastRowPos() - 2
        Me.myJobManager.BringToFront()
        Me.myJobManager.Visible = True
        ' The grid is filled from the current job before the Job Manager menu loads.
        myJobManager.LoadJobGrid(pelritoDataEngine.GetCurrentJob)
        myMenu.LoadMenu("Job Manager")

        If isSplitView() Then
            ShowSideMap()
        End If


    End Sub

    Private Sub ShowDataView()
        GetGPSControl().Visible = False
        Me.myDataView.Top = 0
        Me.myDataView.Left = 0
        Me.myDataView.Width = myMenu.Width
        Me.myDataView.Height = myMenu.GetLastRowPos() - 2
        Me.myDataView.BringToFront()
        Me.myDataView.Visible = True

        Dim X, Y, Z As Double
        ' The current position is passed only when the last-position request succeeds.
        If GPSkmtRequestLastENZ(X, Y, Z) Then
            Me.myDataView.SetCurrentLocation(X, Y)
        End If
        ' Live files are merged before the grid loads, so the grid shows merged features.
        IntegrateLiveSync()  'TICKET#70
        myDataView.LoadDataGrid()
        myMenu.LoadMenu("Data View")
        If isSplitView() Then
            ShowSideMap()
        End If

    End Sub

    ''' <summary>
    ''' True when the child list has exactly one entry (not empty, no comma) and the workflow
    ''' contains "Inspection"; for new entries also when it is "forcechild" in any case. "Valve"
    ''' passes, but "Valve,Pipe" fails.
    ''' </summary>
    Private Function CheckIfSaveNeedsRenaming(ByVal bNew As Boolean) As Boolean
        Dim sChildren As String = myDataEntry.GetChildList
        If bNew = False Then 'obsolete  but - if not new then only for inspection 
            If GetConfigSetting("WORKFLOW").Contains("Inspection") = False Then Return False
            If sChildren = "" Then Return False
            If sChildren.Contains(",") Then Return False
            Return True

        Else
            If sChildren.ToLower = "forcechild" Then Return True
            If sChildren <> "" And Not sChildren.Contains(",") And GetConfigSetting("WORKFLOW").Contains("Inspection") Then Return True
            Return False


        End If
    End Function

    ''' <summary>
    ''' Edits with an all-zero point, or in the Relocation or Plotbox workflows, get a Locate button
    ''' (type 1). New entries in Plotbox get a Camera button (type 2). A geometry of "ASAP" is
    ''' cleared and recorded once the screen is fully set up.
    ''' </summary>
    Private Sub ShowDataEntry(ByVal bNew As Boolean, ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sJSON As String)
        Dim iType As Integer = 0
        Dim bRecordNow As Boolean = False
        Dim sWorkflow As String

        sWorkflow = GetConfigSetting("WORKFLOW")

        Me.myDataEntry.Top = 0

        Me.myDataEntry.Left = 0
        Me.myDataEntry.Width = myMenu.Width
        Me.myDataEntry.Height = myMenu.GetLastRowPos() - 2
        Me.myDataEntry.BringToFront()
        Me.Button1.BringToFront()
        ' The bottom edge of the menu is passed as the height limit.
        Me.myDataEntry.SetSIPHeight(myMenu.Top + myMenu.Height)

        Me.myDataEntry.Visible = True

        _bInRecordingProcess = True 'ticket#136

        If bNew = False Then


            ' An all-zero point counts as no geometry, so the entry starts empty and offers
            ' Locate.
            If sGEOM = "POINT(0.000 0.000 0.000)" Then
                sGEOM = ""
                iType = 1
            End If
            If sWorkflow = "Relocation" Or sWorkflow = "Plotbox" Then
                iType = 1
            End If
        Else
            If sWorkflow = "Plotbox" Then
                iType = 2
            End If
        End If

        If sGEOM = "ASAP" Then
            sGEOM = ""
            bRecordNow = True
        End If

        _bGeomChange = False 'tempotary
        If bNew Then
            _sOriginalGEOMBeforeMove = ""
        Else
            ' Edits keep their starting geometry so a later move can be compared with it; new
            ' entries keep none.
            _sOriginalGEOMBeforeMove = sGEOM
        End If
        myDataEntry.LoadDataEntryGrid(bNew, sClass, sFOID, sGEOM, sJSON)

        myMenu.LoadMenu("Data Entry")

        If iType = 1 Then
            myMenu.mButton2.ConfigureButton(99, 3, 1, 1, "Purple", "Locate", False, "DataEntryLocateNow")
        End If
        If iType = 2 Then
            myMenu.mButton2.ConfigureButton(99, 3, 1, 1, "Purple", "Camera", False, "DataEntryCameraNow")
        End If
        ' Overwrites the fourth button's caption after LoadMenu has set it.
        If CheckIfSaveNeedsRenaming(bNew) Then
            myMenu.mButton4.lblCaption.Text = "Next"
        End If

        If isSplitView() Then
            ShowSideMap()
        End If

        ' Runs last so recording starts on a fully set-up screen.
        If bRecordNow = True Then
            myDataEntry.RecordGeometryNow()
        End If
    End Sub

    Private Sub ShowNewJobDataEntry()
        Me.myDataEntry.Top = 0

        Me.myDataEntry.Left = 0
        Me.myDataEntry.Width = myMenu.Width
        Me.myDataEntry.Height = myMenu.GetLastRowPos() - 2

        Me.myDataEntry.BringToFront()
        Me.myDataEntry.Visible = True

        Dim sCID As String
        Dim sCLASS As String
        ' Seeds the form with a JSON fragment such as Name:"<generated name>", built from
        ' mkAJobName.
        sCID = "Name:" & Chr(34) & mkAJobName() & Chr(34) & ","
        sCLASS = "JobCard"
        ' A form named after the workflow takes the place of the default, e.g. workflow
        ' "Inspection" uses "Inspection JobCard" if its form file exists.
        Dim sAlternativeClass As String = GetConfigSetting("WORKFLOW") & " JobCard"
        If File.Exists(GetFormFilePath(sAlternativeClass)) Then sCLASS = sAlternativeClass
        myDataEntry.LoadDataEntryGrid(True, sCLASS, "", "", sCID)
        myMenu.LoadMenu("New Job")
    End Sub


    Private Sub ShowSettingsDataEntry(ByVal bAllowCancel As Boolean)
        Me.myDataEntry.Top = 0

        Me.myDataEntry.Left = 0
        Me.myDataEntry.Width = myMenu.Width
        Me.myDataEntry.Height = myMenu.GetLastRowPos() - 2
        Me.myDataEntry.BringToFront()
        Me.myDataEntry.Visible = True
        Dim sCID As String
        ' The K-Config.txt text is the settings form's source data.
        sCID = ReadCompleteFile(GetMyDaldarixFolder() & "\K-Config.txt")
        myDataEntry.LoadDataEntryGrid(True, "Settings", "", "", sCID)

        ' The first-time menu is loaded when cancel is not allowed.
        If bAllowCancel Then
            myMenu.LoadMenu("EditSettings")
        Else
            myMenu.LoadMenu("FirstTimeSettings")
        End If


    End Sub


    ''' <summary>
    ''' The data view is hidden first, so each early exit must pick the next screen. A failed
    ''' shift-start check records a StartofShift point instead of opening the editor.
    ''' </summary>
    Private Sub ShowDataEdit(ByVal f As pelritoDataEngine.pelritoFeature)

        Me.myDataView.Visible = False
        If f Is Nothing Then
            MessageBox.Show("Nothing Selected")
            Me.PostDataEntryReturnToAppropiateScreen(False)

            Exit Sub
        End If

        If Not DateTimeOK() Then
            PostDataEntryReturnToAppropiateScreen(False)
            Exit Sub
        End If
        If Not CheckShiftStartTimeOK() Then
            SimpleGPSRecord("StartofShift", "")

            Exit Sub
        End If

        ShowDataEntry(False, f.sCLASS, f.sFOID, f.GetWKT, f.GetFullSourceData)

    End Sub

    Private Sub ZoomOver(ByVal f As pelritoDataEngine.pelritoFeature)
        If f Is Nothing Then
            MessageBox.Show("Nothing Selected")
            ShowDataView()
            Exit Sub
        End If

        Me.myDataView.Visible = False


        ShowMapView(True)
        myMapView.SetSelectedFeature(f)
        ' Zooms to the feature's first node.
        myMapView.ZoomToPoint(f.NodeList(0), True, True)

    End Sub

    ''' <summary>
    ''' Moves the file into an Archive folder beside it; MkUnique supplies the new name in that
    ''' folder, so C:\Jobs\a.jfl goes to C:\Jobs\Archive with a unique name.
    ''' </summary>
    Private Sub ArchiveFile(ByVal sFile As String)

        Dim sDIR As String = Path.GetDirectoryName(sFile)
        sDIR += "\Archive"
        Directory.CreateDirectory(sDIR)
        Dim sNewFile As String = MkUnique(sDIR & "\" & Path.GetFileName(sFile))
        RenameFile(sFile, sNewFile)

    End Sub

    'TICKET#70 LiveFeed
    Private Sub IntegrateLiveSync()
        ' Merges each .live file in the current job's folder, reloads the job after each merge and
        ' archives the file. MergeJobs returns True whenever the file exists, so every listed file
        ' is archived and not merged again.
        Dim sJFL As String = pelritoDataEngine.GetCurrentJob
        Dim sDIR As String = Path.GetDirectoryName(sJFL)
        Dim sUser As String = GetConfigSetting("USERNAME")
        If GetFileCount(sDIR, "*.live") < 1 Then Return
        Dim sLiveFiles() As String = Directory.GetFiles(sDIR, "*.live")
        If sLiveFiles.Length < 1 Then Return
        For Each sFile As String In sLiveFiles
            Dim bMerged As Boolean = MergeJobs(sJFL, sFile, sUser)
            If bMerged Then
                _myDataEngine.LoadCurrentJob()
                ArchiveFile(sFile)
            End If
        Next
    End Sub

    Private Sub WriteAllLines(ByVal sJFL As String, ByVal sCurrentLines As List(Of String))
        ' An empty list leaves the job file as it is; otherwise the file is deleted and written
        ' again line by line.
        If sCurrentLines.Count < 1 Then Exit Sub
        DeleteFile(sJFL)
        Dim sw As New StreamWriter(sJFL)
        For Each sT As String In sCurrentLines
            sw.WriteLine(sT)

        Next
        sw.Close()
    End Sub


    ''' <summary>
    ''' A vertex whose X is between -360 and 360 is taken as lat/lng and converted, e.g. POINT(-1.5
    ''' 52.1) is converted and POINT(450000 250000) is kept. Other shapes are converted one vertex
    ''' at a time and rebuilt as a polygon only when the text starts with POLYGON.
    ''' </summary>
    Private Function CoordinateLatLngGeom(sGEOM As String) As String
        'in every case it is assume no z-level
        Dim sNEWGEOM As String = ""
        If sGEOM.StartsWith("POINT") Then
            Dim vPT As New dPT3d(sGEOM)
            If Math.Abs(vPT.X) < 360 Then 'latlng
                vPT = QuickLatlngToENZ(vPT)
                sNEWGEOM = vPT.asWKT
            Else
                sNEWGEOM = sGEOM
            End If

        Else

            Dim vPTLL As New List(Of dPT3d)
            Dim vPTNE As New List(Of dPT3d)
            Dim bPoly As Boolean = False
            WKTtoPTS(sGEOM, vPTLL)
            For Each vPoint As dPT3d In vPTLL
                If Math.Abs(vPoint.X) < 360 Then
                    vPoint = QuickLatlngToENZ(vPoint)

                End If
                vPTNE.Add(vPoint)
            Next

            'all converted if nessecary
            bPoly = False
            If sGEOM.StartsWith("POLYGON") Then bPoly = True
            sNEWGEOM = PolyLinetoWKT(vPTNE, bPoly)
        End If
        Return sNEWGEOM


    End Function

    ''' <summary>
    ''' Each live line is tab-separated: field 1 is the FOID, 2 the class, 3 the geometry, 4 the
    ''' last user, 5 the row JSON and 13 the timestamp. Lines from sUser are skipped. An accepted
    ''' line replaces every current line with the same _FOID. Returns True whenever the live file
    ''' exists, even with no changes.
    ''' </summary>
    Private Function MergeJobs(ByVal sJFL As String, ByVal sLiveJFL As String, ByVal sUser As String) As Boolean
        If Not File.Exists(sLiveJFL) Then Return False

        Dim sCurrentLines As List(Of String)
        Dim bChanges As Boolean
        Dim sLastKey As String
        Dim sLiveLines As List(Of String) = ReadAllLines(sLiveJFL)

        sCurrentLines = ReadAllLines(sJFL)
        'ticket#216
        'sPTCD instead of PTCD
        'iREL instead of LineLink

        ' DISC+ tab+ DESC+ tab+ PTCD+ tab+ PTLNK+ tab+ iREL+ tab+LINES+ tab+CSV_R+ tab+TSTAMP+ tab+CSV_D+ tab+ POINTS+  tab+ USER + tab + LKLOC + tab + XALT

        bChanges = False
        sLastKey = ""


        Dim iNewPT As Integer
        Dim sRowdata As String
        Dim sTab2 As String
        sTab2 = Convert.ToChar(9)
        For Each si As String In sLiveLines

            Dim bEdited As Boolean = True
            Dim sFOID As String
            Dim sCLASS As String
            Dim sGEOM As String

            Dim sLASTUSER As String = getCSVField(4, si, sTab2)
            If sLASTUSER = sUser Then Continue For

            sFOID = getCSVField(1, si, sTab2)
            sCLASS = getCSVField(2, si, sTab2)
            sGEOM = getCSVField(3, si, sTab2)
            sRowdata = getCSVField(5, si, sTab2)


            Dim sFullStamp As String = getCSVField(13, si, sTab2)
            ' Only stamps with exactly two colons are applied, e.g. "12:30:45"; other lines are
            ' ignored.
            If getCharCount(sFullStamp, ":") = 2 Then
                'delete current records

                iNewPT = 0
                Do While iNewPT < sCurrentLines.Count
                    Dim sBody As String = sCurrentLines(iNewPT)
                    Dim sThisFOID As String
                    sThisFOID = ExtractJSONfield("_FOID", sBody)
                    If sFOID = sThisFOID Then
                        sCurrentLines.RemoveAt(iNewPT)
                        ' Steps back so the increment below stays on the line that moved into this
                        ' slot.
                        iNewPT = iNewPT - 1
                    End If
                    iNewPT = iNewPT + 1
                Loop




                If bEdited Then
                    Dim sNEW2Line As String
                    sNEW2Line = "{" & mkJSONpair("_CLASS", sCLASS) & ","
                    sNEW2Line += mkJSONpair("_FOID", sFOID) & ","
                    sNEW2Line += mkJSONpair("_GEOM", sGEOM) & ","
                    ' Removes the outer braces so the row's pairs follow _GEOM: {"a":"1"} becomes
                    ' "a":"1", closed again with "},".
                    sNEW2Line += sRowdata.Trim("{".ToCharArray).Trim("}".ToCharArray) & "},"
                    sCurrentLines.Add(sNEW2Line)
                    ' Ends up holding the stamp of the last line applied, in file order.
                    sLastKey = sFullStamp
                    bChanges = True

                End If
            End If
        Next

        If bChanges Then
            ' The previous job file is archived before it is written again.
            ArchiveFile(sJFL)
        End If
        WriteAllLines(sJFL, sCurrentLines) 'saves even without changes - well maybe not

        If sLastKey <> "" Then
            ' Stores the last applied stamp in a .syncprogress file beside the job.
            WriteCompleteFile(Path.ChangeExtension(sJFL, ".syncprogress"), sLastKey)

        End If

        Return True

    End Function

    ''' <summary>
    ''' In landscape the map is always placed to fill the height and the width less 116, and it is
    ''' redrawn. In portrait it is placed only the first time. The live merge runs after the menu
    ''' loads.
    ''' </summary>
    Private Sub ShowMapView(Optional ByVal bUseStandardMenu As Boolean = True)
        Dim bRedraw As Boolean = False

        GetGPSControl().Visible = False

        If isLandscape() Then
            myMapView.Top = 0
            myMapView.Left = 0
            myMapView.Width = Me.Width - 116
            myMapView.Height = Me.Height
            myMapView.BringToFront()
            MoveMenuLocation(True)
            bRedraw = True

        ElseIf _bFirstTimeMapView Then
            myMapView.Top = 0
            myMapView.Left = 0
            myMapView.Width = myMenu.Width
            myMapView.Height = myMenu.GetLastRowPos() - 2
            myMapView.BringToFront()

        End If
        ' Activation must come before the flag is cleared below.
        If _bFirstTimeMapView Then
            myMapView.Activate()
        End If
        myMapView.Visible = True
        _bRecordFromMap = True

        If bUseStandardMenu Then
            myMenu.LoadMenu("Map View")
        End If
        _bFirstTimeMapView = False
        IntegrateLiveSync() 'TICKET#70

        If bRedraw Then
            myMapView.FullMapRedraw(False)
        End If
        ' Rapid recording puts the map into click mode 0.
        If _bRapidRecordFromMap Then
            myMapView.SetClickMode(0)
        End If
    End Sub


    Private Sub ExitApp()

        ' A final tracking message is sent only when the metrics report "True", with a pause
        ' before cleanup.
        If UpdateMetrics("", "EXIST") = "True" Then
            GenerateNewTrackingMessage()
            pauseForSecs(1) 'delay as otherwise can't delete
        End If
        ' Removes cached map images and vector files from the temp folder.
        DeleteFiles(GetTempFolder() & "\k-maps", "*.jpg")
        DeleteFiles(GetTempFolder() & "\vector", "*.pmm")

        If NMEA.bLaserON Then
            NMEA.StopLaser()
            pauseForSecs(1) 'delay as otherwise can't delete
        End If
        GPSkdsStopTracking()
        GPSkmtRelease()
        ' GPStsip exists only on the TSIP path, so the handler is removed only when it does.
        If GPStsip IsNot Nothing Then
            RemoveHandler GPStsip.eNewPosition, AddressOf GPS_eNewPosition
        End If

        Me.Close()

    End Sub


End Class
