Imports System.IO
Imports System.Linq
Imports System.Net

Public Class ShellTests
    Implements IDisposable

    ''' <summary>
    ''' Per NMEA, 5330.000000 N is 53° 30' (53.5) and 00800.000000 W is -8.0, which is why the
    ''' tracking request must carry Lat=53.500000&amp;Lng=-8.000000.
    ''' </summary>
    Private Const GGA As String = "$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E"
    Private _server As Process
    Private _sLog As String = Path.GetTempFileName()
    Private _sURL As String
    Private ReadOnly _asked As New List(Of String)
    Private ReadOnly _watch As New Timer With {.Interval = 20}

    ' Keeps every question the popup of an open frmMain shows, in order.
    Public Sub New()
        AddHandler _watch.Tick, Sub()
                                    For Each m As frmMain In Application.OpenForms.OfType(Of frmMain)()
                                        Dim s As String = m.myPopup.lblQuestion.Text
                                        ' A question is added only when its text differs from the
                                        ' last one kept, so a popup seen on many ticks is recorded
                                        ' once; two identical questions in a row also collapse
                                        ' into one entry.
                                        If m.myPopup.Visible AndAlso m.myPopup.lblQuestion.Visible AndAlso (_asked.Count = 0 OrElse _asked.Last <> s) Then _asked.Add(s)
                                    Next
                                End Sub
        _watch.Start()
    End Sub

    ' The tracker stand-in; its requests and answers go to _sLog.
    Private Function StartServer() As String
        ' StartTrackerServer fills _sURL through its ByRef parameter, picking a free loopback
        ' port.
        _server = StartTrackerServer(_sLog, _sURL)
        ' Returned as a KEY=value pair so it can be passed straight into FreshConfig.
        Return "TRACKERSERVER=" & _sURL
    End Function

    Private Function Served() As String
        Return File.ReadAllText(_sLog)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _watch.Dispose()
        If _server IsNot Nothing Then _server.Kill()
    End Sub

    ' Closing ends the program, its timer included.
    Private Shared Sub Close(ByVal f As frmMain)
        ' Timer1 is stopped even when the form is already disposed, since an exit test may have
        ' closed it before this call.
        f.Timer1.Stop()
        If Not f.IsDisposed Then f.Close()
    End Sub

    Private Shared Function CacheMessages() As String()
        ' Each *.msg file is a queued message still awaiting its ACK; counting them shows whether
        ' the server answered.
        Return Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder() & "\Cache", "*.msg")
    End Function

    ' A fix queues a tracking message in Cache that its ACK removes; live job sync merges a
    ' colleague's row into the job; a record sends its live feed and its e-mail; a server message
    ' shows the alert icon until it is acknowledged. The company's name holds an "&".
    <Fact>
    Public Sub TrackingLiveSyncFeedEmailAndAlerts()
        ' The "&" in the company name must reach every URL escaped as %26, as the asserts on the
        ' tracking message and the queued server message show.
        FreshConfig("COMPANY=ACME & Sons", "DEVICE=KM7x", "USERNAME=ann", StartServer(), "TRACKINT=1mins", "LIVEDATAFEED=True",
                    "LIVEJOBSYNC=True", "AUTOSTARTGPS=Yes", "TARGETACC=10", "ABSTARGETACC=10", "SCHEMA=Hazard")
        File.WriteAllLines(pelritoUtils.GetFormFilePath("Hazard"), {"{FeatureType:""Point""}", "{FieldName:""Kind"",Default:""Wasp nest""}",
                           "{FieldName:""emailto"",FieldDesc:""-Email"",Default:""office@acme.example""}"})
        Dim sJFL As String = pelritoDataEngine.GetCurrentJob()
        Dim wc As New WebClient
        wc.DownloadString(_sURL & "/Tracker/AddAssetMobile?&msgId=7&company=ACME%20%26%20Sons&formname=Tree&FieldUser=bob&Foid=BOB-1&JobName=My%20First%20Job" &
                          "&digitiserJson=" & Uri.EscapeDataString("[{points:[{""eastNorth"":{""x"":""10"",""y"":""20""},""alt"":""0""}],""type"":""Point"",""data"":{Species:""Oak""}}]"))
        Dim f As frmMain = StartMain()

        f.NMEA.ProcessSentence(GGA, False)
        ' Single() requires exactly one queued message, so the fix must not queue more than one.
        Assert.Contains("&Company=ACME%20%26%20Sons&Device=KM7x&User=ann&GPSDateTime=", File.ReadAllText(CacheMessages().Single()))
        Assert.True(WaitFor(Function() CacheMessages().Length = 0, 10))
        Assert.Contains("&Lat=53.500000&Lng=-8.000000", Served())
        ' A lone *.live file appearing next to the job file is the sign that live job sync
        ' received bob's row.
        Assert.True(WaitFor(Function() Directory.GetFiles(Path.GetDirectoryName(sJFL), "*.live").Length = 1, 10))
        Menu(f, "DataView")
        ' The merged row's _GEOM comes from eastNorth x=10, y=20 and alt 0, giving POINT(10 20 0).
        Assert.Contains("{_CLASS:""Tree"",_FOID:""BOB-1"",_GEOM:""POINT(10 20 0)"",Species:""Oak""},", File.ReadAllText(sJFL))

        wc.DownloadString(_sURL & "/Tracker/QueueMessage?sCompany=ACME%20%26%20Sons&sUser=ann&sMsg=Call%20the%20office")
        Menu(f, "DoRecord Hazard")
        Menu(f, "DataEntrySave")
        Assert.True(WaitFor(Function() File.Exists("\Temp\NewMessages.txt") And CacheMessages().Length = 0, 10))
        Assert.Contains("/Tracker/AddAssetMobile?&msgId=", Served())
        ' Foid KM7x-1 pairs DEVICE=KM7x with 1, as this is the first record made on this device.
        Assert.Contains("&formname=Hazard&FieldUser=ann&Foid=KM7x-1&", Served())
        Assert.Contains("/Tracker/kmobileEmail?&msgId=P", Served())
        ' The recipient is the Default of the form's emailto field.
        Assert.Contains("&sRecipient=office@acme.example&sTitle=k-mobile Priority Message&sBody=k-mobile user ann has recorded a priority Hazard", Served())

        Menu(f, "Home")
        Assert.True(f.picAlert.Visible)
        ' The answer is queued before the click, so the alert popup gets option 1 as soon as it
        ' asks.
        Answer(1)
        Invoke(f, "picAlert_Click", f.picAlert, EventArgs.Empty)
        Assert.Equal("Call the office", _asked.Last.Trim())
        Assert.False(File.Exists("\Temp\NewMessages.txt"))
        Assert.False(f.picAlert.Visible)
        Close(f)
    End Sub

    ' About; the update check (VERSIONREQUIRED); the backlog warning whose Sync Now runs the
    ' sync program and waits for its marker; the lone-worker toggle; exit; power down.
    <Fact>
    Public Sub AboutUpdatesSyncBacklogAndExits()
        FreshConfig("COMPANY=ACME", "DEVICE=KM7x", "USERNAME=ann", StartServer(), "LONEWORKER=Active", "VERSIONREQUIRED=1.9")
        Answer()
        Dim f As frmMain = StartMain()
        ' The text is matched exactly as the program words it, spelling included.
        Assert.Contains(Messages, Function(s) s.Contains("approved but not yet downloaed (v1.9)"))

        Answer(1)
        Menu(f, "About")
        Assert.Equal("k-mobile v1.0.0.0" & Environment.NewLine & "Registered to ACME" & Environment.NewLine & "Queued Messages:0", _asked.Last)

        ' After the login's own backlog check (5 s) a queued job of 25 forms is warned about at
        ' Windows; Sync Now sends it whole and marks it .syncd. With the stand-in stopped its Outbox
        ' entry stays.
        Assert.True(WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 10))
        Dim sJFL As String = pelritoDataEngine.GetCurrentJob()
        Dim sLnk As String = pelritoUtils.GetMyDaldarixFolder() & "\Outbox\job.lnk"
        ' The .unsyncd file holds the form count (25) that the warning reports.
        pelritoUtils.WriteCompleteFile(Path.ChangeExtension(sJFL, ".unsyncd"), "25")
        ' The Outbox link holds the job's path; a successful sync deletes it, and a failed one
        ' leaves it.
        pelritoUtils.WriteCompleteFile(sLnk, sJFL)
        Answer(1)
        Menu(f, "Windows")
        Assert.Equal("Warning: 25 forms that have not been synced", _asked.Last)
        ' Answering the warning sets _iTimerFunction to 9, which runs the sync; -1 is the idle
        ' value the waits look for.
        Assert.Equal(9, GetField(f, "_iTimerFunction"))
        Assert.True(WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 20))
        Assert.False(File.Exists(sLnk))
        ' Equal contents under <log>.sync/ACME/ann/ show that the job file was sent whole.
        Assert.Equal(File.ReadAllText(sJFL), File.ReadAllText(Path.ChangeExtension(_sLog, "sync") & "/ACME/ann/" & Path.GetFileName(sJFL)))
        Assert.True(File.Exists(Path.ChangeExtension(sJFL, ".syncd")))
        _server.Kill()
        _server.WaitForExit()
        ' Cleared so that Dispose does not act on a process that has already exited.
        _server = Nothing
        pelritoUtils.WriteCompleteFile(sLnk, sJFL)
        Menu(f, "Sync")
        Assert.True(WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 20))
        Assert.True(File.Exists(sLnk))

        ' Option 2 of the Windows popup toggles the lone worker, which writes Disable to its
        ' marker; option 1 below exits.
        Answer(2)
        Menu(f, "Windows")
        Assert.Equal("Disable", File.ReadAllText("\Temp\LoneWorker.txt"))
        File.Delete("\Temp\LoneWorker.txt")
        Assert.False(f.IsDisposed)
        Answer(1)
        Menu(f, "Windows")
        Assert.True(f.IsDisposed)

        ' Power down is offered on a device only (pelritoPower.exe, not a PC); its answer runs this.
        f = StartMain()
        ' Called directly because the power-down option is only offered on a device.
        Invoke(f, "ExitToFrontScreen", True, False)
        Assert.Equal("powerdown", File.ReadAllText("\Temp\PowerDown.mrk"))
        Assert.True(f.IsDisposed)
        ' The form is already disposed here, so Close only stops Timer1.
        Close(f)
        File.Delete("\Temp\PowerDown.mrk")
    End Sub

    ' At login a full Outbox is warned about, a full job folder archives 250 photos into a ZIP,
    ' old backups are cleared and finished jobs past AUTOHOUSEKEEP are deleted.
    <Fact>
    Public Sub FolderSizesPhotoArchiveBackupsAndHousekeeping()
        ' A random temp folder stands in for the SD card that SDBACKUP points at.
        Dim sCard As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FreshConfig("COMPANY=ACME", "DEVICE=KM7x", "USERNAME=ann", "SDBACKUP=" & sCard, "AUTOHOUSEKEEP=30days")
        Dim sJob As String = Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob())
        Directory.CreateDirectory(pelritoUtils.GetMyDaldarixFolder() & "\Outbox")
        ' 760 photos in the job folder; archiving 250 of them leaves 510, and the 760 Outbox files
        ' trigger the Outbox warning.
        For i As Integer = 1 To 760
            File.WriteAllText(sJob & "\P" & i & ".JPG", "jpg")
            File.WriteAllText(pelritoUtils.GetMyDaldarixFolder() & "\Outbox\" & i & ".unsyncd", "0")
        Next
        ' Folder 0 holds only a 91-day-old file and is removed entirely; folders 1 to 99 also hold
        ' a fresh new.txt, so only old.txt goes.
        For i As Integer = 0 To 99
            Directory.CreateDirectory(sCard & "\Backup\" & i)
            File.WriteAllText(sCard & "\Backup\" & i & "\old.txt", "")
            File.SetLastWriteTime(sCard & "\Backup\" & i & "\old.txt", Now.AddDays(-91))
            If i > 0 Then File.WriteAllText(sCard & "\Backup\" & i & "\new.txt", "")
        Next
        ' OldFin is finished and 31 days old, past AUTOHOUSEKEEP=30days, so it is deleted; NewFin
        ' is finished but new, and OldOpen is old but has no .FIN, so both stay.
        For Each s As String In {"OldFin", "NewFin", "OldOpen"}
            Dim sJFL As String = pelritoUtils.GetJobPath(s)
            pelritoUtils.WriteCompleteFile(sJFL, "{},")
            If s <> "OldOpen" Then pelritoUtils.WriteCompleteFile(Path.ChangeExtension(sJFL, ".FIN"), "")
            If s <> "NewFin" Then File.SetLastWriteTime(sJFL, Now.AddDays(-31))
        Next

        Answer(1, 1)
        Dim f As frmMain = StartMain()
        ' Comparing the array with the list checks both the order and the count of the questions.
        Assert.Equal({"Warning - Outbox exceeds maximum suggested size. Please sync as soon as possible", "Warning - Job folder requires archiving"}, _asked)
        Assert.Equal(510, Directory.GetFiles(sJob, "*.JPG").Length)
        ' ZipArchive is loaded by reflection and used late-bound through Object, so Entries and
        ' FullName are resolved at run time.
        Dim zip As Type = Reflection.Assembly.Load("System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089").GetType("System.IO.Compression.ZipArchive")
        Using fs As FileStream = File.OpenRead(sJob & "\PhotoArchive.ZIP")
            Dim entries As IEnumerable(Of Object) = CType(Activator.CreateInstance(zip, fs), Object).Entries
            Assert.Equal(250, entries.Count)
            ' Every entry must be a .JPG that no longer exists in the job folder, so archived
            ' photos are moved rather than copied.
            Assert.Empty(entries.Where(Function(e) File.Exists(sJob & "\" & CStr(e.FullName)) Or Not CStr(e.FullName).EndsWith(".JPG")))
        End Using

        Assert.False(Directory.Exists(sCard & "\Backup\0"))
        Assert.Equal({"new.txt"}, Directory.GetFiles(sCard & "\Backup\1").Select(AddressOf Path.GetFileName))
        Assert.False(Directory.Exists(Path.GetDirectoryName(pelritoUtils.GetJobPath("OldFin"))))
        Assert.True(File.Exists(pelritoUtils.GetJobPath("NewFin")) And File.Exists(pelritoUtils.GetJobPath("OldOpen")))
        Close(f)
        Directory.Delete(sCard, True)
    End Sub

    ' On a PC of a VALTAVIA company the map toolbox lists the drive lines; selecting one shows
    ' only it, centred; Done stamps its CapDate and moves on; DriveLines again closes the list.
    <Fact>
    Public Sub DriveLinesListShowAndDone()
        FreshConfig("COMPANY=VALTAVIA Roads", "DEVICE=KM7x", "USERNAME=ann")
        Dim sJFL As String = pelritoDataEngine.GetCurrentJob()
        ' DL-1 is written after DL-2 yet is listed first, and DL-3 (Instruction Skip, empty
        ' CapMode) must not appear in the list at all.
        File.AppendAllLines(sJFL, {"{_CLASS:""DriveLine"",_FOID:""DL-2"",_GEOM:""LINESTRING(300 400 0,500 600 0)"",Area:""North"",Instruction:""East"",CapMode:""GPS"",CapDate:""""},",
                                   "{_CLASS:""DriveLine"",_FOID:""DL-1"",_GEOM:""LINESTRING(100 200 0,150 250 0)"",Area:""East"",Instruction:""North"",CapMode:""GPS"",CapDate:""""},",
                                   "{_CLASS:""DriveLine"",_FOID:""DL-3"",_GEOM:""LINESTRING(0 0 0,1 1 0)"",Area:""West"",Instruction:""Skip"",CapMode:"""",CapDate:""""},"})
        Dim f As frmMain = StartMain()
        Menu(f, "MapView")
        Menu(f, "MapToolbox")
        Assert.Contains("DriveLines", f.myPopup.Controls.OfType(Of mButton)().Where(Function(b) b.Visible).Select(Function(b) CStr(GetField(b, "_sCmd"))))
        Menu(f, "DriveLines")
        Dim lst As ListBox = f.mDriveLines.lstInstructions
        Assert.True(f.mDriveLines.Visible)
        ' Each item is Area,Instruction CapMode, then a space for CapDate, then |FOID; with an
        ' empty CapDate this gives "East,North GPS  |DL-1".
        Assert.Equal({"East,North GPS  |DL-1", "North,East GPS  |DL-2"}, lst.Items.Cast(Of String)())

        lst.SelectedIndex = 0
        Dim engine As Object = GetField(f.myMapView, "mEngine")
        Assert.Equal("DL-1", GetField(engine, "_sSingleDrawableFOID"))
        ' The map centre's X equals 100, the X of DL-1's first vertex (100 200), not its midpoint
        ' 125.
        Assert.Equal(100.0, CDbl(GetField(engine, "_dCen").X))
        Invoke(f.mDriveLines, "btnDone_Click", Nothing, EventArgs.Empty)
        Dim sDone As String = File.ReadAllLines(sJFL).Single(Function(s) s.Contains("DL-1"))
        ' Saving Done rewrites the geometry with three decimals, and the row keeps its place and
        ' fields.
        Assert.StartsWith("{_CLASS:""DriveLine"",_FOID:""DL-1"",_GEOM:""LINESTRING(100.000 200.000 0.000,150.000 250.000 0.000)"",Area:""East""", sDone)
        Assert.Contains(",CapDate:""" & pelritoUtils.StandardDate(Now, True).Substring(0, 10), sDone)
        ' After Done the selection moves on to the next item.
        Assert.Equal(1, lst.SelectedIndex)
        ' The empty CapDate slot between CapMode and |FOID now holds today's date.
        Assert.StartsWith("East,North GPS " & pelritoUtils.StandardDate(Now, True).Substring(0, 10), CStr(lst.Items(0)))

        Menu(f, "DriveLines")
        Assert.False(f.mDriveLines.Visible)
        ' Closing the list clears the single-line filter, so every feature is drawn again.
        Assert.Equal("", GetField(engine, "_sSingleDrawableFOID"))
        Close(f)
    End Sub

End Class
