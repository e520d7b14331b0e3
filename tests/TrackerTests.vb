Imports System.IO
Imports System.Threading

Public Class TrackerTests

    ' Starts the tracker stand-in on a free port and points TRACKERSERVER at it.
    Private Shared Function StartStandIn(ByVal sLog As String) As Process
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TrackerServer.exe") & """ " & iPort & " """ & sLog & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(psi)
        Assert.Contains("listening", p.StandardOutput.ReadLine())
        pelritoUtils.SetConfigSetting("TRACKERSERVER", "http://127.0.0.1:" & iPort)
        Return p
    End Function

    ' One start of torreNia.exe: its own modMain.main on a fresh thread, as the program's own
    ' first thread; an alert that is never acknowledged fails the test instead of hanging it.
    Private Shared Sub StartTorreNia()
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    torreNia.modMain.main()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        t.IsBackground = True
        t.Start()
        Assert.True(t.Join(60000), "torreNia did not end")
        If err IsNot Nothing Then Throw err
    End Sub

    ' J2: a stale count is dropped, the third start within 60 s sends the alert with the stored
    ' identity and last position until ACK:999, and a pending alert.act is resent as stored.
    <Fact>
    Public Sub ThirdStartSendsAlertUntilAcknowledged()
        FreshConfig("COMPANY=Acme", "DEVICE=KM7x", "USERNAME=bob", "LASTLATLNG=51.5,-0.25")
        Dim sLog As String = Path.GetTempFileName()
        Dim p As Process = StartStandIn(sLog)
        Try
            Dim sAct As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act"
            Dim sCnt As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.cnt"
            pelritoUtils.WriteCompleteFile(sCnt, Now.AddMinutes(-5).ToString & Environment.NewLine)

            StartTorreNia()
            Assert.Equal(1, pelritoUtils.ReadAllLines(sCnt).Count)
            StartTorreNia()
            Assert.Equal(2, pelritoUtils.ReadAllLines(sCnt).Count)
            Assert.False(File.Exists(sAct))
            StartTorreNia()
            Assert.False(File.Exists(sAct))
            Assert.False(File.Exists(sCnt))
            Dim sSent As String = File.ReadAllText(sLog)
            Assert.Contains("/Tracker/kmobileAlert?&msgId=999&Company=Acme&Device=KM7x&User=bob&GPSDateTime=", sSent)
            Assert.Contains("&Lat=51.500000&Lng=-0.250000 -> ACK:999", sSent)

            pelritoUtils.WriteCompleteFile(sAct, "&msgId=999&Company=Acme&Device=KM7x&User=bob&GPSDateTime=stored&Lat=1.000000&Lng=2.000000")
            StartTorreNia()
            Assert.Contains("kmobileAlert?&msgId=999&Company=Acme&Device=KM7x&User=bob&GPSDateTime=stored&Lat=1.000000&Lng=2.000000 -> ACK:999", File.ReadAllText(sLog))
            Assert.False(File.Exists(sAct))
        Finally
            p.Kill()
        End Try
    End Sub

    ' Only "ACK:999" ends the alert; shorter, longer or other answers leave it and its files.
    <Fact>
    Public Sub OnlyAck999EndsTheAlert()
        Dim sAct As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act"
        pelritoUtils.WriteCompleteFile(sAct, "&msgId=999")
        Dim f As New torreNia.frmSendAlert
        For Each s As String In {"ACK:9", "ACK:99", "ACK:9990", "NAK:999", "ACK:999"}
            Dim e As New pelritoTracker.QueueChangedEventArgs
            e.sStatus = s
            Invoke(f, "TrackerResponce", Nothing, e)
            Assert.Equal(s = "ACK:999", f.bAcked)
            Assert.Equal(s <> "ACK:999", File.Exists(sAct))
        Next
        f.Dispose()
    End Sub

End Class
