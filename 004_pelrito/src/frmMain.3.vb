Imports pelrito.util
Imports pelritoTracker.TrackerSender
Imports System.Threading
Imports System.IO
Imports Resco.Data.SmartClient
Imports Resco.SmartGrid
Imports System.Drawing
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports pelritoTracker


Partial Public Class frmMain

    Inherits System.Windows.Forms.Form

#Region "Housekeeping"
    Private Sub FSABatchTransfer(sOldJobName As String, sNewJobName As String)
        Dim sr As StreamReader = New StreamReader(pelritoUtils.GetJobPath(sOldJobName))
        ' The new job file is opened for append, so features it already holds are kept.
        Dim sw As StreamWriter = New StreamWriter(pelritoUtils.GetJobPath(sNewJobName), True)
        While True
            Dim sFeat As String = sr.ReadLine()
            If sFeat Is Nothing Then Exit While
            ' Only lines whose PositiveRelease field is present but empty are carried over to the
            ' new job.
            If sFeat.Contains("PositiveRelease") And pelritoUtils.ExtractJSONfield("PositiveRelease", sFeat) = "" Then
                sw.WriteLine(sFeat)
            End If
        End While
        sr.Close()
        sw.Close()
    End Sub
#End Region
#Region "Auto Week Job"
    Private Sub AutoDecideCurrentJob()
        Dim bAutoWeekJob As Boolean = False
        Dim bAutoDayJob As Boolean = False
        If pelritoUtils.GetConfigSetting("COMPANY").StartsWith("SSE") Then bAutoWeekJob = True
        Dim sJobCTRL As String = pelritoUtils.GetConfigSetting("JOBCONTROL")
        If sJobCTRL = "New Week/New Job" Then bAutoWeekJob = True
        If sJobCTRL = "New Day/New Job" Then bAutoDayJob = True
        If Not bAutoWeekJob And Not bAutoDayJob Then Exit Sub

        Dim sJob As String = pelritoDataEngine.GetCurrentJob()
        Dim sOldJobName As String = System.IO.Path.GetFileNameWithoutExtension(sJob)
        Dim sNewjobName As String = sOldJobName
        Dim sRoot As String = ""
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper().StartsWith("SSE") Then sRoot = pelritoUtils.GetConfigSetting("SCHEMATEAM") & "-"

        If bAutoWeekJob Then
            Dim dDay As Date = Date.Now
            Dim dd As Date = dDay.AddDays(-(dDay.DayOfWeek - 1))
            ' The name is a two-digit day, the culture's abbreviated month and a four-digit year,
            ' so it changes only when the week or day changes. The optional team prefix is added
            ' in front.
            sNewjobName = sRoot & dd.ToString("ddMMMyyyy")
        End If
        ' This runs after the week check, so when both flags are set the day job name wins.
        If bAutoDayJob Then
            Dim dDay As Date = Date.Now
            sNewjobName = sRoot & dDay.ToString("ddMMMyyyy")
        End If
        ' The job is only switched when the current job's file name differs from the computed
        ' name. Restarting within the same week or day leaves the job alone.
        If sOldJobName <> sNewjobName Then
            MessageBox.Show("Finishing " & sOldJobName)
            myJobManager.FinishJob(sOldJobName, True)
            pelritoDataEngine.SelectJob(sNewjobName, "")
            If pelritoUtils.GetConfigSetting("COMPANY").StartsWith("FSA") Then
                If MessageBox.Show("Do you want to transfer any unprocessed batches from " & sOldJobName, "Follow on", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                    ' This runs after the new job is selected and copies lines from the old job
                    ' file into the new one.
                    FSABatchTransfer(sOldJobName, sNewjobName)
                End If
            End If
        End If
    End Sub
#End Region
#Region "Rota"
    Private Sub CreateNextJob()
        Dim sOldJob As String = pelritoDataEngine.GetCurrentJob()
        Dim sNewJob As String = pelritoUtils.MkUnique(sOldJob)
        Dim sOldJobName As String = System.IO.Path.GetFileNameWithoutExtension(sOldJob)

        Dim idx As Integer = myPopup.askQuestion("Start Next Segment of " & sOldJobName, "Yes,No")
        ' Index 1 is the first option, "Yes". Any other answer leaves the current job running.
        If idx <> 1 Then Exit Sub

        ' The header is read while the old job is still current, so the next segment starts with
        ' the same header.
        Dim sJobHeader As String = pelritoDataEngine.GetJobHeader()
        myJobManager.FinishJob(sOldJobName, True)
        pelritoDataEngine.SelectJob(System.IO.Path.GetFileNameWithoutExtension(sNewJob), sJobHeader)
        _myDataEngine.LoadCurrentJob() : myDataView.SetOutOfDateFlag()
        GPSkmtStartLogging(pelritoDataEngine.LoggingRequired())
    End Sub
#End Region
    Private Sub ShowPopUpInfo(ByVal sMsg As String)
        ' Turning the timer off and on again restarts its countdown, so each new message gets the
        ' full display time.
        TimerRemovePopup.Enabled = False
        lblPopUp.Text = sMsg
        lblPopUp.Left = 0
        lblPopUp.Width = Me.Width
        lblPopUp.Top = Me.Height - lblPopUp.Height
        lblPopUp.Visible = True
        lblPopUp.BringToFront()
        ' The label is repainted at once because callers such as ArchiveFolderNow keep working in
        ' a loop without returning to the message loop.
        lblPopUp.Refresh()
        TimerRemovePopup.Enabled = True
    End Sub

    Private Sub BatteryEvent(ByVal sComment As String)
        Dim i As Integer = pelritoUtils.GetBatteryStrength
        ' A reading of 0 adds no job comment and shows no popup.
        If i = 0 Then Exit Sub
        If sComment <> "" Then myJobManager.AddJobComment(pelritoDataEngine.GetCurrentJob(), sComment, pelritoUtils.StandardDate(Date.Now, True) & " " & i.ToString & "% battery v" & pelritoUtils.GetAppVer & " Ah " & _dAH.ToString("0.000"))
        ' The popup is shown when a comment was logged or the battery is below 50%.
        If sComment <> "" Or i < 50 Then Me.ShowPopUpInfo("battery:" & i.ToString & "%")
    End Sub

    Private Function CalcCurrentShiftStart(ByVal sStartTimes As String) As DateTime
        Dim al As List(Of String) = sStartTimes.Split(","c).ToList
        For i As Integer = 0 To al.Count - 1
            Dim iHour As Integer
            If Integer.TryParse(al(i).Trim(), iHour) Then al(i) = iHour.ToString
        Next
        Dim dd As DateTime = Date.Now
        Dim ds As New DateTime(dd.Year, dd.Month, dd.Day, dd.Hour, 0, 0)
        ' Hours are trimmed and read as numbers before they are matched against Hour.ToString, and
        ' when no hour matches, the earliest date is returned. With "6,18", a call at 14:25 steps
        ' back from 14:00 to 06:00 the same day, and a call at 03:10 steps back across midnight to
        ' 18:00 the day before.
        Dim iSteps As Integer = 0
        While Not al.Contains(ds.Hour.ToString)
            ds = ds.AddHours(-1)
            iSteps += 1
            If iSteps > 24 Then Return Date.MinValue
        End While
        Return ds
    End Function

    Private Function CheckShiftStartTimeOK() As Boolean
        Dim sStartTimes As String = pelritoUtils.GetConfigSetting("SHFFTSTARTTIMES")
        If sStartTimes = "" Then Return True
        Dim _sLastTime As String = pelritoUtils.GetConfigSetting("LASTSHIFTLOGINTIME")
        ' When no login has been recorded, this fixed early date makes any computed shift start
        ' count as newer.
        Dim dLogin As Date = New DateTime(2018, 1, 1)
        If _sLastTime <> "" Then dLogin = pelritoUtils.ToDate(_sLastTime)
        Dim dShiftStart As DateTime = CalcCurrentShiftStart(sStartTimes)
        ' This returns False only when a shift has started since the last login and the
        ' StartofShift form file exists.
        If dShiftStart > dLogin Then
            Dim sFile As String = pelritoUtils.GetFormFilePath("StartofShift")
            If System.IO.File.Exists(sFile) = False Then Return True
            Return False
        End If
        Return True
    End Function

#Region "Housekeeping to reclaim space on device"
    Private Sub DetectFastMapDeviceID()
        Dim sfMyDocs As String = pelritoUtils.GetMyDocsFolder
        Dim sa As String() = Directory.GetFiles(sfMyDocs, "*.ADT")
        For Each s As String In sa
            If pelritoUtils.GetFileLength(s) > 80 Then
                Dim sr As StreamReader = New StreamReader(s)
                Dim slfeat As String = sr.ReadLine()
                sr.Close()
                Dim sAccuracy As String = pelritoUtils.getCSVField(3, slfeat, ",")
                If sAccuracy.Contains("x") Then
                    Dim sDevice As String = pelritoUtils.getCSVField(0, sAccuracy, "x")
                    If sDevice <> "" Then
                        ' The first character is dropped and the value is wrapped as "KM...x", so
                        ' "A123" becomes "KM123x". The same value is written to both DEVICE and
                        ' USERNAME.
                        sDevice = "KM" & sDevice.Substring(1) & "x"
                        pelritoUtils.SetConfigSetting("DEVICE", sDevice)
                        pelritoUtils.SetConfigSetting("USERNAME", sDevice)
                        ' Scanning stops at the first file that yields a device ID.
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub
    Private Sub ArchiveFolderNow(ByVal sFolder As String, ByVal sWild As String, ByVal iMax As Integer)
        Dim sa As String() = Directory.GetFiles(sFolder, sWild)
        Dim iC As Integer = 0
        Dim MyZip As New C1.C1Zip.C1ZipFile
        ' MkUnique keeps an existing archive from being overwritten. The .ZIP name does not match
        ' the *.JPG wildcard, so the archive is not picked up as input.
        Dim sZip As String = pelritoUtils.MkUnique(sFolder & "\PhotoArchive.ZIP")
        MyZip.Create(sZip)
        For Each s As String In sa
            MyZip.Entries.Add(s)
            ' Each photo is deleted straight after it is added, so the folder shrinks as the loop
            ' runs.
            pelritoUtils.DeleteFile(s)
            iC += 1
            ShowPopUpInfo("Archiving " & iC.ToString)
            If iC >= iMax Then Exit For
        Next
        MyZip.Close()
        MyZip = Nothing
    End Sub

    Private Sub CheckFolderSizes()
        'See about reducing excessive photo content
        Dim iCOU As Integer = pelritoUtils.GetFileCount(pelritoUtils.GetMyDaldarixFolder & "\Outbox", "*.*")
        ' The outbox is only warned about here and is never archived.
        If iCOU > 750 Then
            myPopup.askQuestion("Warning - Outbox exceeds maximum suggested size. Please sync as soon as possible", "OK")
        End If
        Dim sJobFolder As String = System.IO.Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob())
        Dim iC As Integer = pelritoUtils.GetFileCount(sJobFolder, "*.*")
        If iC > 750 Then
            Dim i As Integer = myPopup.askQuestion("Warning - Job folder requires archiving", "Archive now,Ignore")
            If i = 1 Then
                ' A single run moves at most 250 photos. A folder holding 1000 files still exceeds
                ' 750 afterwards and will prompt again next time.
                ArchiveFolderNow(sJobFolder, "*.JPG", 250)
            End If
        End If
    End Sub

    Private Sub ClearOldFilesFromSingleFolder(ByVal sFolder As String)
        Dim sa As String() = Directory.GetFiles(sFolder)
        For Each s As String In sa
            Dim fileDate As Date = System.IO.File.GetLastWriteTime(s)
            ' Age is measured from the last write time, not the creation time.
            If Date.Now.Subtract(fileDate).TotalDays > 90 Then pelritoUtils.DeleteFile(s)
        Next
        If pelritoUtils.GetFileCount(sFolder, "*.*") = 0 Then
            MessageBox.Show("Delete Folder:" & sFolder)
            ' A failure to delete the folder is ignored, and the folder is simply left in place.
            Try
                Directory.Delete(sFolder)
            Catch

            End Try
        End If
    End Sub

    Private Sub ClearOldBackedupFiles()
        ' On a PC, a path without a drive letter is rooted on c:. The field itself is changed, so
        ' the prefix is added once.
        If pelritoUtils.isPC And Not _sBackupCard.Contains(":") And Path.VolumeSeparatorChar = ":"c Then _sBackupCard = "c:" & _sBackupCard
        Dim sBackupFolder As String = _sBackupCard & "\Backup"
        If Directory.Exists(sBackupFolder) = False Then Return
        ShowPopUpInfo("Clearing Backup Folder")
        Dim sa As String() = Directory.GetDirectories(sBackupFolder)
        ' Backups with fewer than 100 subfolders are left untouched.
        If sa.Count < 100 Then Exit Sub ' limit archive scope to v large archives
        For Each s As String In sa
            ClearOldFilesFromSingleFolder(s)
        Next
    End Sub

    Private Sub DeleteWholeJob(ByVal sFolder As String)
        pelritoUtils.DeleteFiles(sFolder, "*.*")
        Try
            Directory.Delete(sFolder)
        Catch
        End Try
    End Sub

    Private Sub DeleteJobIfOldAndFinished(ByVal sFolder As String, ByVal iMaxAge As Integer)
        Dim sBase As String = System.IO.Path.GetFileName(sFolder)
        ' A job only counts as finished when its folder holds <folder name>.FIN. Its age is taken
        ' from the matching .JFL, and a job without a .JFL is never deleted.
        Dim sExpectedFinFile As String = sFolder & "\" & sBase & ".FIN"
        If System.IO.File.Exists(sExpectedFinFile) Then
            Dim sJFL As String = System.IO.Path.ChangeExtension(sExpectedFinFile, ".JFL")
            If System.IO.File.Exists(sJFL) Then
                Dim dt As Date = System.IO.File.GetLastWriteTime(sJFL)
                Dim iAge As Double = Date.Now.Subtract(dt).TotalDays
                If iAge > iMaxAge Then
                    DeleteWholeJob(sFolder)
                End If
            End If
        End If
    End Sub

    Private Sub AutoHouseKeep(ByVal sMaxAge As String)
        ' The setting takes a form such as "30days", which gives a maximum age of 30. Without
        ' "days" nothing is cleaned.
        If Not sMaxAge.Contains("days") Then Exit Sub
        Dim sJobFoldersPath As String = pelritoUtils.GetMyDaldarixFolder & "\MobileData"
        sMaxAge = sMaxAge.Replace("days", "")
        Dim iMaxAge As Integer = pelritoUtils.ToInt(sMaxAge)

        ShowPopUpInfo("Auto House Keeping:" & iMaxAge.ToString)
        ' The popup is shown before this check, so a value of zero still displays it.
        If iMaxAge <= 0 Then Exit Sub
        If System.IO.Directory.Exists(sJobFoldersPath) = False Then Exit Sub
        Dim allJobFolders() As String
        allJobFolders = System.IO.Directory.GetDirectories(sJobFoldersPath)
        For Each sFolder As String In allJobFolders
            DeleteJobIfOldAndFinished(sFolder, iMaxAge)
        Next
    End Sub
#End Region

#Region "Post login"

    Private Sub RunPostLogin()
        pelritoUtils.pauseForSecs(0.1)
        If pelritoUtils.isMETesting() Then MessageBox.Show("Release Test2")
        If pelritoUtils.GetConfigSetting("AUTOSTARTGPS") <> "No" Then
            ShowGPS()
            GetGPSControl.Visible = False 'user will start it
        End If
        If pelritoUtils.GetConfigSetting("MANAGEDGPRS") = "True" Then
            _bManagedGPRS = True
        End If
        If pelritoUtils.GetConfigSetting("IGNOREINITIALGEOM") = "True" Then
            _bNoInitialGeom = True
        End If
        If pelritoUtils.GetConfigSetting("BIGXYZ") = "True" Then
            _bDisplayBIG = True
        End If
        _iAveragingCnt = pelritoUtils.ToInt(pelritoUtils.GetConfigSetting("AVERAGINGCNT"))

        If pelritoUtils.GetConfigSetting("LIVEDATAFEED") = "True" Then
            _bLiveFeed = True
        End If

        ' The job is switched before decryption and LoadCurrentJob, so the job that gets decrypted
        ' and loaded is the new week or day job.
        AutoDecideCurrentJob()

        ShowHome()
        Me.lblWait.Visible = True
        pelritoUtils.pauseForSecs(0.1)
        If pelritoUtils.GetConfigSetting("Encryption") = "True" Then
            If pelritoUtils.DecryptJFL(pelritoDataEngine.GetCurrentJob()) = False Then
                MessageBox.Show("Failed DE 1")
            Else
                MessageBox.Show("Decryted")
            End If
        End If
        _myDataEngine.LoadCurrentJob()
        CheckFolderSizes()

        Me.lblWait.Visible = False
        ' Each customer default only fills a blank setting, so any value the user has already set
        ' is kept.
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY").ToUpper()
        If sCompany.StartsWith("ELTENO") Then
            If pelritoUtils.GetConfigSetting("FIXEDORIENTNAV") = "" Then
                pelritoUtils.SetConfigSetting("FIXEDORIENTNAV", "True")
            End If
        ElseIf sCompany.StartsWith("MELRAREN") Then
            If pelritoUtils.GetConfigSetting("DISABLEDBLCLICK") = "" Then
                pelritoUtils.SetConfigSetting("DISABLEDBLCLICK", "True")
            End If
            If pelritoUtils.GetConfigSetting("SPEEDSENSITIVE") = "" Then
                pelritoUtils.SetConfigSetting("SPEEDSENSITIVE", "False") ' moving means moving not stopped for locate 3rd-pty ecnoder
            End If
        ElseIf sCompany.StartsWith("LSTC") Then
            If pelritoUtils.GetConfigSetting("MAINTAINJOBANNO") = "" Then
                pelritoUtils.SetConfigSetting("MAINTAINJOBANNO", "True")
            End If
            If pelritoUtils.GetConfigSetting("ALLOWINSPECTIONCANCEL") = "" Then
                pelritoUtils.SetConfigSetting("ALLOWINSPECTIONCANCEL", "True")
            End If
        ElseIf sCompany.StartsWith("NORBENIX") Then
            If pelritoUtils.GetConfigSetting("SKIPFILLEDLASERFIELDS") = "" Then
                pelritoUtils.SetConfigSetting("SKIPFILLEDLASERFIELDS", "True")
            End If
        ElseIf sCompany.StartsWith("VALREBEX") Then
            If pelritoUtils.GetConfigSetting("MANAGEDWIPE") = "" Then
                pelritoUtils.SetConfigSetting("MANAGEDWIPE", "True")
            End If
        ElseIf sCompany.StartsWith("SOLRERIA") Then
            If pelritoUtils.GetConfigSetting("BIGXYZ") = "" Then
                pelritoUtils.SetConfigSetting("BIGXYZ", "True")
                ' The flag is set here as well because BIGXYZ was already read before these
                ' defaults were applied.
                _bDisplayBIG = True
            End If
        ElseIf sCompany.StartsWith("CALMENIX") Then
            If pelritoUtils.GetConfigSetting("AIRCAM") = "" Then
                pelritoUtils.SetConfigSetting("AIRCAM", "Active")
            End If
        ElseIf sCompany.StartsWith("DDC") Then
            If pelritoUtils.GetConfigSetting("LIVEJOBSYNC") = "" Then
                pelritoUtils.SetConfigSetting("LIVEJOBSYNC", "True")
            End If
            If pelritoUtils.GetConfigSetting("LIVEDATAFEED") = "" Then
                pelritoUtils.SetConfigSetting("LIVEDATAFEED", "True")
                _bLiveFeed = True
            End If
            If pelritoUtils.GetConfigSetting("RESTYLEONEDIT") = "" Then
                pelritoUtils.SetConfigSetting("RESTYLEONEDIT", "1")
            End If
            If pelritoUtils.GetConfigSetting("TRACKERSERVER").Contains("8") Then
                pelritoUtils.SetConfigSetting("TRACKERSERVER", "https://portal.tracker.example")
            End If
        ElseIf sCompany.StartsWith("SRM") Then
            If pelritoUtils.GetConfigSetting("ALLOWAUTOSELECTIONOFSINGLECHILD") = "" Then
                pelritoUtils.SetConfigSetting("ALLOWAUTOSELECTIONOFSINGLECHILD", "0")
            End If
        End If

        ' This is read after the customer defaults above, so a newly filled LIVEJOBSYNC takes
        ' effect on this start.
        If pelritoUtils.GetConfigSetting("LIVEJOBSYNC") = "True" Then _bLiveSync = True


        Me.myMapView.SetJobFeatureList(_myDataEngine.pelritoFeatureList)
        Me.myDataView.SetJobFeatureList(_myDataEngine.pelritoFeatureList)

        Dim sDevice As String = pelritoUtils.GetConfigSetting("COMPANY")
        ' With no company set, the method tries to recover the device ID and config, opens
        ' settings and returns. Housekeeping, the alert icon and the timer are then skipped on
        ' this start.
        If sDevice = "" Then 'company missing
            DetectFastMapDeviceID() 'in case the config has been reset to defaults
            RestoreLostConfig()
            ShowSettingsDataEntry(False)
            Exit Sub
        Else
            GoHome()
        End If
        If pelritoUtils.GetConfigSetting("ANIMATION") = "Off" Then
            myMenu.bAnimated = False
        End If
        _sBackupCard = pelritoUtils.GetConfigSetting("SDBACKUP")
        If _sBackupCard = "Off" Then _sBackupCard = ""
        If _sBackupCard <> "" Then ClearOldBackedupFiles()

        AutoHouseKeep(pelritoUtils.GetConfigSetting("AUTOHOUSEKEEP"))

        If pelritoUtils.isSplitView Then Me.myMapView.FullMapRedraw(True)

        ShowAlertIcon()
        If _bDisplayBIG Then
            ShowBigPanel()
        End If
        If pelritoUtilsMobile.isDDCversion() Then
            If pelritoUtilsMobile.isDDCLicensedVersion() Then
            Else
                ' An unlicensed build is covered by a disabled lock panel and returns before the
                ' timer is started.
                panelLock.Dock = DockStyle.Fill
                panelLock.Visible = True
                Label5.Text = "Unlicensed"
                panelLock.Enabled = False
                Exit Sub
            End If
        End If

        If pelritoUtils.isMETesting() Then MessageBox.Show("Release Test6")
        ' This selects timer mode 2 with a 5-second tick, and it is only reached after every check
        ' above has passed.
        _iTimerFunction = 2
        Timer1.Interval = 5000
        Timer1.Enabled = True
    End Sub

    Public Shared Sub RestoreLostConfig()
        Dim sTestFile As String = pelritoUtils.GetMyDaldarixFolder & "\K-Config.txt"
        Dim sBackupFile As String = pelritoUtils.GetTempFolder & "\K-ConfigBackup.txt"
        If pelritoUtils.GetFileLength(sBackupFile) > 370 Then
            ' The user must confirm before the live config is overwritten by the backup.
            If MessageBox.Show("Restoring Config", pelritoUtils.GetAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                pelritoUtils.CopyFile(sBackupFile, sTestFile)
            End If
        End If
    End Sub

    Private Sub RestartSplashApp()
        Dim sSplashApp As String = pelritoUtils.getAppPath() & "\pelritoDeviceSplash.exe"
        If System.IO.File.Exists(sSplashApp) Then
            pelritoUtils.StartNewApp(sSplashApp, "", True, False, False)
        End If
    End Sub
    Private Sub ConfigureForXYZView()
        If pelritoUtils.isPC Then
            Me.Width = 240
            Me.Height = 240
        End If
        Me.PanelXYZ.Dock = DockStyle.Fill
        Me.PanelXYZ.Visible = True
    End Sub
    Private Sub Startup()
        ' This guard makes the layout and login sequence run only once.
        If _bFirstTime Then
            Me.myMenu.Visible = True
            _bFirstTime = False
            If pelritoUtils.isPC() Then
                If pelritoUtils.isSplitView Then
                    Dim s As String = pelritoUtils.GetConfigSetting("SCREENSIZE")
                    If s = "" Or s.StartsWith("Full") Then
                        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                        Me.Bounds = Screen.PrimaryScreen.WorkingArea
                        Me.WindowState = FormWindowState.Maximized
                        Me.myMenu.Height = Me.Height - 20
                    ElseIf s.StartsWith("Fill") Then
                        Me.Bounds = Screen.PrimaryScreen.WorkingArea
                        Me.WindowState = FormWindowState.Maximized
                        Me.myMenu.Height = Me.Height - 40
                    Else
                        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                        Me.Width = pelritoUtils.getCSVFieldI(0, s, ",")
                        Me.Height = pelritoUtils.getCSVFieldI(1, s, ",")
                        Me.myMenu.Height = Me.Height - 20
                    End If
                    If pelritoUtils.GetConfigSetting("WORKFLOW") = "XYZ" Then ConfigureForXYZView()
                    Me.myMenu.Dock = DockStyle.None
                    Me.myMenu.Width = 480
                    If Me.Height > 800 Then
                        Me.myMenu.Top = Me.myMenu.Top + 80
                        Me.myMenu.Height = Me.myMenu.Height - 80
                    End If
                Else
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    If System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width < 1900 Then
                        Me.WindowState = FormWindowState.Maximized

                    Else
                        Me.Top = 10
                        Me.Width = 600
                        Me.Height = 1024
                        Me.Width = 640
                        Me.Height = 480
                    End If
                    If pelritoUtils.isMETesting() Then
                        Me.Width = 480
                        Me.Height = 800
                        Me.myMenu.Top = Me.myMenu.Top + 80
                    End If
                    Me.myMenu.Dock = DockStyle.None
                    Me.myMenu.Width = Me.Width
                    Me.myMenu.Height = Me.Height - Me.myMenu.Top
                End If
            Else
                If pelritoUtils.isLandscape Then
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    If pelritoUtils.isPC() Then
                        Me.Width = 640
                        Me.Height = 480
                    Else
                        Me.WindowState = FormWindowState.Maximized
                    End If
                    Me.myMenu.Dock = DockStyle.None
                    Me.myMenu.Top = pelritoUtils.pixels(16)
                    Me.myMenu.Width = Me.Width
                    Me.myMenu.Height = Me.Height - Me.myMenu.Top
                Else
                    ' Screens taller than 320 pixels use a pixel factor of 2, which feeds the
                    ' later pelritoUtils.pixels sizes.
                    If Me.Height > 320 Then pelritoUtils.PixFactor(2)
                    If Me.Height > 640 Then
                        Me.myMenu.Dock = DockStyle.None
                        Me.myMenu.Top = Me.myMenu.Top + 80
                        Me.myMenu.Height = Me.myMenu.Height - 80
                    End If
                End If
            End If

            Me.picAlert.Visible = False
            Me.picAlert.Width = pelritoUtils.pixels(64)
            Me.picAlert.Height = Me.picAlert.Width
            Me.picAlert.Top = 0
            Me.picAlert.Left = Me.myMenu.Width - pelritoUtils.pixels(68)

            Dim sfImg As String = pelritoUtils.GetMyMobileResourcesFile("\MsgAlert.png")
            If System.IO.File.Exists(sfImg) Then
                Me.picAlert.Image = New Bitmap(sfImg.Replace("\", "/"))
            End If

            ' When an update is being handled, login and post-login steps are skipped.
            If CheckForUpdates() Then Exit Sub

            Dim sLogin As String = pelritoUtils.GetConfigSetting("LOGIN")
            If sLogin.Contains("Required") Then
                ' A login is only accepted when the splash app has left this file. Otherwise the
                ' splash app is relaunched and this app exits.
                If System.IO.File.Exists("\Temp\Validated.txt") = False Then
                    RestartSplashApp()
                    ExitApp()
                    Exit Sub
                End If
            End If

            panelLogin.Visible = False
            Me.RunPostLogin()

        End If
    End Sub
#End Region

#Region "Alerts"
    Private Function GetMessagesFileName() As String
        Return pelritoUtils.GetTempFolder & "\NewMessages.txt"
    End Function
    Private Sub ShowAlertIcon()
        Dim sFile As String = GetMessagesFileName()
        If System.IO.File.Exists(sFile) Then
            Me.picAlert.Visible = True
        Else
            Me.picAlert.Visible = False
        End If
    End Sub
    Private Sub picAlert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picAlert.Click
        ' Stored messages use "|" as a separator, and it is shown as a line break.
        Dim sMessage As String = pelritoUtils.ReadCompleteFile(GetMessagesFileName).Replace("|", Environment.NewLine)
        Dim idx As Integer = myPopup.askQuestion(sMessage, "Acknowledge,Cancel")
        ' The messages file is deleted only on Acknowledge. Cancel keeps the messages and the
        ' icon.
        If idx = 1 Then
            pelritoUtils.DeleteFile(GetMessagesFileName)
            ShowAlertIcon()
        End If
    End Sub

    Private Sub ProcessIncomingMessages(ByVal sMSG As String)
        Dim sMessagesFile As String = GetMessagesFileName()
        ' "No Msgs" means nothing arrived. Real messages are appended and the icon waits for the
        ' next GPS update.
        If sMSG <> "No Msgs" Then
            pelritoUtils.AppendToFile(sMessagesFile, sMSG)
            _bShowMessagesIconOnNextGPS = True
        End If
    End Sub

    'MESSAGE sent by tracker to device
    Private Sub StoreLiveSyncUpdate(ByVal sMessage As String)
        ' Tick counts give each update its own file name in the current job's folder.
        Dim sDeviceID As String = DateTime.Now.Ticks.ToString
        Dim sCurrJob As String = pelritoDataEngine.GetCurrentJob
        Dim sDfJ As String = System.IO.Path.GetDirectoryName(sCurrJob)
        Dim sPath As String = sDfJ & "\" & sDeviceID & ".live"
        Dim csvTAB As String = Convert.ToChar(9)
        ' Tab, quote and line-break entities are turned back into their characters before the file
        ' is written.
        sMessage = sMessage.Replace("&#9;", csvTAB)
        sMessage = sMessage.Replace("&quot;", """")
        sMessage = sMessage.Replace("<br/>", Environment.NewLine)
        pelritoUtils.WriteCompleteFile(sPath, sMessage)
    End Sub
#End Region

End Class
