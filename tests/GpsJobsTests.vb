Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Resco.Controls.SmartGrid

' GPS and laser jobs from k-mobile's start, with the stand-in GpsSim writing to one end
' of socat pseudo-terminal pairs and the configuration naming the other end.
Public Class GpsJobsTests

    ''' <summary>
    ''' Holds the pseudo-terminal pairs; the process id keeps runs in separate folders, and Finish
    ''' deletes the folder with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "gpsjobs" & Process.GetCurrentProcess().Id)
    Private ReadOnly _sims As New List(Of Process)

    Private Function Sim(sArgs As String) As Process
        Dim p As Process = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GpsSim.exe") & " " & sArgs)
        _sims.Add(p)
        Return p
    End Function

    Private Sub StopSims()
        For Each p As Process In _sims
            ' The --laser and --nmea runs end by themselves (the tests wait for their exit), so
            ' only those still running are killed.
            If Not p.HasExited Then p.Kill()
        Next
        _sims.Clear()
    End Sub

    ' Stops the stand-ins, lets the last sentences in, releases the ports and closes k-mobile.
    Private Sub CloseMain(f As frmMain)
        StopSims()
        Pump(0.3)
        ' The guard lets Finish run when StartMain never returned a form or a mid-test CloseMain
        ' already closed it.
        If f IsNot Nothing AndAlso Not f.IsDisposed Then
            f.NMEA.pelritoRelease()
            f.Close()
        End If
    End Sub

    Private Sub Finish(f As frmMain)
        CloseMain(f)
        StopPtys()
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ' What the program writes to the other end of a pair, read as it comes.
    Private Shared Function Listen(sPath As String) As System.Text.StringBuilder
        Dim sb As New System.Text.StringBuilder
        Dim fs As New FileStream(sPath, FileMode.Open, FileAccess.Read)
        ' A background thread blocks on Read without keeping the process alive; a Read of 0 bytes
        ' ends the loop, and any exception ends it silently.
        Dim t As New Thread(Sub()
                                Dim buf(511) As Byte, k As Integer
                                Try
                                    Do
                                        k = fs.Read(buf, 0, buf.Length)
                                        SyncLock sb
                                            sb.Append(System.Text.Encoding.ASCII.GetString(buf, 0, k))
                                        End SyncLock
                                    Loop While k > 0
                                Catch
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return sb
    End Function

    Private Shared Function LastGeom() As pelritoMaths.dPT3d
        Dim pts As New List(Of pelritoMaths.dPT3d)
        ' Reads the last line of the current job file, takes its _GEOM and returns the first
        ' point, that is the point of the record saved last.
        pelritoMaths.WKTtoPTS(pelritoUtils.ExtractJSONfield("_GEOM", File.ReadAllLines(pelritoUtils.GetConfigSetting("CURRENTJOB")).Last), pts)
        Return pts(0)
    End Function

    Private Shared Function Grid3(dLat As Double, dLng As Double) As Double()
        Dim e, n, z As Double
        Dim c As New UKCoordSys()
        c.SetCoordSystem(3, "")
        c.LatLngAltToENZ(dLat, dLng, 20, e, n, z)
        Return {e, n}
    End Function

    ' The GPS tile and panel show fix, satellites and accuracy; the big XYZ panel shows the
    ' grid E/N (GRID 3); GGA goes out on BTPORT; a job with VideoSurvey logs the fixes into its
    ' .LOG; averaging gives the record its point and its Cancel leaves the point to be taken;
    ' out of tolerance the record asks, and Cancel records nothing.
    <Fact>
    Public Sub GpsReceiverJob()
        Dim f As frmMain = Nothing
        Try
            Dim sGps As String = Pty(_dir, "gps"), sBt As String = Pty(_dir, "bt")
            Dim sbOut As System.Text.StringBuilder = Listen(sBt & "A")
            ' Two positions at 500 ms intervals; the expected grid values below use the second
            ' one.
            Sim(sGps & "A 54.6,-5.9,20;54.6001,-5.9001,20 --interval 500 --sigma 0.02")
            FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "AUTOSTARTGPS=Yes", "GPSPORT=" & sGps & "B", "BTPORT=" & sBt & "B",
                        "SENDNMEA=True", "GRID=3", "TARGETACC=0.05", "AVERAGINGCNT=3", "BIGXYZ=True")
            f = StartMain()
            WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 10)     ' the start's 5 s checks
            Dim en() As Double = Grid3(54.6001, -5.9001)
            Assert.True(WaitFor(Function() f.lblBigE.Text = en(0).ToString("0.000"), 10))
            Assert.True(f.panelBigXYZ.Visible)
            Assert.Equal({en(1).ToString("0.000"), "150.000", "GPS", "3cm"}, {f.lblBigN.Text, f.lblBigZ.Text, f.lblBigFix.Text, f.lblBigAcc.Text})
            Dim tile As mButton = f.myMenu.Controls.OfType(Of mButton)().Single(Function(b) CStr(GetField(b, "_sCmd")) = "GPS")
            Assert.Equal({"12sats", "GPS 3cm"}, {tile.lblExtraText.Text, tile.lblCaption.Text})
            ' Expected set here with TARGETACC=0.05 and 3cm shown; the second run below, with
            ' sigma 0.1, expects it clear.
            Assert.True(CBool(GetField(f, "_bCurrentlyinTol")))
            Assert.False(f.NMEA.Visible)
            Menu(f, "GPS")
            Assert.True(f.NMEA.Visible)
            SyncLock sbOut
                Assert.Contains("$GPGGA,", sbOut.ToString)
                ' The GGA position is in degrees and decimal minutes: 54.6001° is 54° and 0.6001 ×
                ' 60 = 36.006', giving 5436.006000,N; 5.9001° W gives 00554.006000,W.
                Assert.Contains(",5436.006000,N,00554.006000,W,1,12,0.9,20.000,M,", sbOut.ToString)
            End SyncLock

            Menu(f, "JobManager")
            Menu(f, "NewJob")
            f.myDataEntry.SetNewFieldValue("Name", "Walk")
            f.myDataEntry.SetNewFieldValue("VideoSurvey", "Yes")
            Menu(f, "MakeNewJob")
            ' VideoSurvey=Yes makes the new job log positions into a .LOG beside the job file; the
            ' wait needs at least two lines.
            Dim sLog As String = Path.ChangeExtension(pelritoUtils.GetJobPath("Walk"), ".LOG")
            Assert.True(WaitFor(Function() File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length >= 2, 5))
            Assert.Equal(en(0), pelritoUtils.getCSVFieldN(15, File.ReadAllLines(sLog)(0), ","), 3)
            Assert.StartsWith("LINESTRING(" & en(0).ToString("0.000") & " ", pelritoDataEngine.LoadLogAsGeom(sLog))    ' the job's track, read back

            Menu(f, "MapRecord")
            Menu(f, "DoRecord Tree")
            ' With AVERAGINGCNT=3 the count reads "3/3" once Menu returns, so the averaging ran to
            ' the end inside the DoRecord command.
            Assert.Equal("3/3", f.lblAvCount.Text)
            Assert.Equal("Point Stored", FieldValue(f, "GEOM"))
            f.myDataEntry.SetNewFieldValue("Species", "Oak")
            Menu(f, "DataEntrySave")
            Dim pt As pelritoMaths.dPT3d = LastGeom()
            Assert.Equal(en(0), pt.X, 3)
            Assert.Equal(en(1), pt.Y, 3)

            ' The DoRecord command below does not return while averaging runs, so a UI timer
            ' cancels it from inside once the count shows "1/3"; stopping the timer first makes
            ' the cancel happen once.
            Dim t As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   If f.panelAveraging.Visible AndAlso f.lblAvCount.Text = "1/3" Then t.Stop() : f.btnAveragingCancel.PerformClick()
                               End Sub
            t.Start()
            Menu(f, "MapRecord")
            Menu(f, "DoRecord Tree")
            t.Dispose()
            Assert.False(f.panelAveraging.Visible)
            Assert.Equal("New Tree", f.Text)
            Assert.Equal("Point Required", FieldValue(f, "GEOM"))
            CloseMain(f)

            Dim sGps2 As String = Pty(_dir, "gps2")
            Sim(sGps2 & "A 54.6,-5.9,20 --interval 500 --sigma 0.1")
            FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "AUTOSTARTGPS=Yes", "GPSPORT=" & sGps2 & "B", "TARGETACC=0.05", "TOLWARNING=True")
            f = StartMain()
            Assert.True(WaitFor(Function() CInt(GetField(f, "_iFixType")) > 0, 10))
            Assert.False(CBool(GetField(f, "_bCurrentlyinTol")))
            ' Answers are set before the command that asks: choice 2 leaves the data entry closed
            ' with the tolerance question shown, choice 1 opens the record with the point stored.
            Answer(2)
            Menu(f, "DoRecord Tree")
            Assert.False(f.myDataEntry.Visible)
            Assert.Equal("Warning - Capture tolerance exceeded", f.myPopup.lblQuestion.Text)
            Answer(1)
            Menu(f, "DoRecord Tree")
            Assert.Equal("Point Stored", FieldValue(f, "GEOM"))
        Finally
            Finish(f)
        End Try
    End Sub

    ' A laser shot outside a record offers the features and offsets the next fix by its
    ' bearing and horizontal distance; a shot into a form with !LASER fields fills them; a
    ' sentence whose class has a form records that class with its !NMEA fields; the $ERR
    ' sentence offers the reset.
    <Fact>
    Public Sub LaserJob()
        Dim f As frmMain = Nothing
        Try
            Dim sGps As String = Pty(_dir, "gps"), sLaser As String = Pty(_dir, "laser")
            Sim(sGps & "A 54.6,-5.9,20 --interval 500 --sigma 0.02")
            FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "AUTOSTARTGPS=Yes", "GPSPORT=" & sGps & "B", "LASERPORT=" & sLaser & "B",
                        "GRID=3", "TARGETACC=0.05", "SCHEMA=Tree+Shot", "SKIPFILLEDLASERFIELDS=True")
            ' Shot takes horizontal angle, vertical angle and slope distance from a shot; RD8K
            ' takes fields 1 and 2 of a sentence; both of Pit's fields take !NMEA-NEXT field 1.
            WriteForm("Shot", "{FeatureType:""Point"",FeatureStyling:""Red,1""},", "{FieldName:""Bearing"",FieldDesc:""Bearing"",Default:""!LASER HA""},",
                      "{FieldName:""Vertical"",FieldDesc:""Vertical"",Default:""!LASER VA""},", "{FieldName:""Slope"",FieldDesc:""Slope"",Default:""!LASER SD""},")
            WriteForm("RD8K", "{FeatureType:""Point"",FeatureStyling:""Blue,1""},", "{FieldName:""Freq"",FieldDesc:""Freq"",Default:""!NMEA,1""},",
                      "{FieldName:""Depth"",FieldDesc:""Depth"",Default:""!NMEA,2""},")
            WriteForm("Pit", "{FeatureType:""Point"",FeatureStyling:""Blue,1""},", "{FieldName:""Top"",FieldDesc:""Top"",Default:""!NMEA-NEXT,1""},",
                      "{FieldName:""Base"",FieldDesc:""Base"",Default:""!NMEA-NEXT,1""},")
            f = StartMain()
            Assert.True(f.NMEA.bLaserON)
            Assert.True(WaitFor(Function() CInt(GetField(f, "_iFixType")) > 0, 10))
            Dim en() As Double = Grid3(54.6, -5.9)

            Sim(sLaser & "A --laser 45,80,12.5").WaitForExit(10000)
            Assert.True(WaitFor(Function() Tiles(f).Contains("DoRecord Shot"), 5))
            Menu(f, "DoRecord Tree")
            f.myDataEntry.SetNewFieldValue("Species", "Oak")
            Menu(f, "DataEntrySave")
            ' The vertical angle counts from the zenith, so the horizontal distance is 12.5 × sin
            ' 80° ≈ 12.310 m; at bearing 45° its east and north parts are each 12.310 × 0.70711 ≈
            ' 8.705 m, added to the position.
            Dim d As Double = 12.5 * Math.Sin(80 * Math.PI / 180) * Math.Sin(Math.PI / 4)
            Dim pt As pelritoMaths.dPT3d = LastGeom()
            Assert.Equal(en(0) + d, pt.X, 2)
            Assert.Equal(en(1) + d, pt.Y, 2)
            Assert.Contains("{_CLASS:""Laser"",", File.ReadAllText(pelritoUtils.GetConfigSetting("CURRENTJOB")))

            Menu(f, "MenuRecord")
            Menu(f, "DoRecord Shot")
            ' With a Shot record open, the shot fills its !LASER fields as text and leaves the
            ' record's point unshifted, as the X check after the save shows.
            Sim(sLaser & "A --laser 90,85,25").WaitForExit(10000)
            Assert.True(WaitFor(Function() FieldValue(f, "Slope") = "25", 5))
            Assert.Equal({"90", "85"}, {FieldValue(f, "Bearing"), FieldValue(f, "Vertical")})
            Menu(f, "DataEntrySave")
            Assert.Equal(en(0), LastGeom().X, 2)

            ' A sentence naming RD8K, a class with a form, opens a new RD8K record and fills
            ' fields 1 and 2 with "7" and "0.8".
            Sim(sLaser & "A --nmea RD8K,7,0.8,x").WaitForExit(10000)
            Assert.True(WaitFor(Function() f.Text = "New RD8K", 5))
            Assert.Equal({"7", "0.8"}, {FieldValue(f, "Freq"), FieldValue(f, "Depth")})
            Menu(f, "DataEntrySave")
            Assert.Contains("{_CLASS:""RD8K"",", File.ReadAllLines(pelritoUtils.GetConfigSetting("CURRENTJOB")).Last)

            ' Each sentence fills the next blank !NMEA-NEXT field; the class's other counter
            ' advances once, when the record is saved.
            Dim sRun As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\Pit-AUTOINCRUN.txt"
            pelritoUtils.WriteCompleteFile(sRun, "R1")
            ' The first Pit sentence only opens the record; the next two, 500 ms apart, fill Top
            ' and then Base in that order.
            Sim(sLaser & "A --nmea Pit,0,x").WaitForExit(10000)
            Assert.True(WaitFor(Function() f.Text = "New Pit", 5))
            Sim(sLaser & "A --nmea Pit,1.5,x;Pit,2.5,x --interval 500").WaitForExit(10000)
            Assert.True(WaitFor(Function() FieldValue(f, "Base") = "2.5", 5))
            Assert.Equal("1.5", FieldValue(f, "Top"))
            Menu(f, "DataEntrySave")
            Assert.Equal("R2", pelritoUtils.ReadCompleteFile(sRun))

            ' With SKIPFILLEDLASERFIELDS a sentence into an open record fills each blank field.
            Sim(sLaser & "A --nmea RD8K,,,x").WaitForExit(10000)
            ' The first RD8K sentence has empty fields, so the record opens blank and the second
            ' sentence fills Freq and Depth.
            Assert.True(WaitFor(Function() f.Text = "New RD8K", 5))
            Sim(sLaser & "A --nmea RD8K,8,0.9,x").WaitForExit(10000)
            Assert.True(WaitFor(Function() FieldValue(f, "Freq") = "8", 5))
            Assert.Equal("0.9", FieldValue(f, "Depth"))
            Menu(f, "DataEntrySave")

            ' Choice 2 is queued before the $ERR sentence; the pause gives the popup time before
            ' its buttons are read.
            Answer(2)
            Sim(sLaser & "A --nmea ERR,OPENING").WaitForExit(10000)
            Assert.True(WaitFor(Function() f.myPopup.lblQuestion.Text.Contains("unable to open"), 5))
            Pump(0.5)
            ' Buttons are told apart by their _sCmd through reflection, ordered by it, and read
            ' through lblExtraText.
            Assert.Equal({"Reset now", "Ignore"}, f.myPopup.Controls.OfType(Of mButton)().Where(Function(b) {"1", "2"}.Contains(CStr(GetField(b, "_sCmd")))).OrderBy(Function(b) CStr(GetField(b, "_sCmd"))).Select(Function(b) b.lblExtraText.Text).ToArray())
            Assert.False(f.IsDisposed)
        Finally
            Finish(f)
        End Try
    End Sub

End Class
