Imports System.IO
Imports System.Threading

Public Class TrackerTests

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

    ' A stale count is dropped, the third start within 60 s sends the alert with the stored
    ' identity and last position until ACK:999, and a pending alert.act is resent as stored.
    <Fact>
    Public Sub ThirdStartSendsAlertUntilAcknowledged()
        FreshConfig("COMPANY=Acme", "DEVICE=KM7x", "USERNAME=bob", "LASTLATLNG=51.5,-0.25")
        Dim sLog As String = Path.GetTempFileName()
        Dim sURL As String = ""
        Dim p As Process = StartTrackerServer(sLog, sURL)
        pelritoUtils.SetConfigSetting("TRACKERSERVER", sURL)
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

End Class
