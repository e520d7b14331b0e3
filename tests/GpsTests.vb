Imports System.IO
Imports System.Threading
Imports System.Linq

Public Class GpsTests

    Private _lFix As New List(Of Double())
    Private _lLaser As New List(Of Double())
    Private _lNMEA As New List(Of String)

    Private Function NewGPS() As NmeaGPS
        Dim g As New NmeaGPS
        AddHandler g.eNewPosition, Sub(f, s, a) _lFix.Add(New Double() {f, s, a})
        AddHandler g.eNewLaser, Sub(h, v, d) _lLaser.Add(New Double() {h, v, d})
        AddHandler g.eNMEAonLaser, Sub(s) _lNMEA.Add(s)
        Return g
    End Function

    ' J18: a GGA makes the fix; a wrong checksum drops a sentence; empty fields are no fix;
    ' GST gives the accuracy, else 5 m x HDOP; RMC gives speed (m/s) and course (radians).
    <Fact>
    Public Sub SentenceParsing()
        Dim g As NmeaGPS = NewGPS()
        Dim dLat, dLng, dAlt, dBrg, dSpd, dHDOP As Double
        Dim iSats As Integer
        Assert.False(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))

        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E" & vbCr, False)
        Assert.True(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))
        Assert.Equal(53.5, dLat, 9)
        Assert.Equal(-8.0, dLng, 9)
        Assert.Equal(100.0, dAlt, 3)
        Assert.True(g.pelritoRequestSupplementraryAccuracy(iSats, dHDOP))
        Assert.Equal(12, iSats)
        Assert.Equal(0.9, dHDOP, 6)
        Assert.Equal(New Double() {4, 12, 4.5}, _lFix.Last)

        g.ProcessSentence("$GPGGA,120000.00,5230.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        Assert.Equal(1, _lFix.Count)

        g.ProcessSentence("$GPGGA,120001.00,,,,,0,00,,,M,,M,,*4A", False)
        Assert.Equal(New Double() {0, 0, 999}, _lFix.Last)
        Assert.False(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))
        Assert.False(g.pelritoRequestBrgSpeed(dBrg, dSpd))

        g.ProcessSentence("$GPGST,120002.00,0.03,0.03,0.03,0.0,0.03,0.04,0.06*54", False)
        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        Assert.Equal(0.05, _lFix.Last()(2), 6)

        g.ProcessSentence("$GPRMC,120000.00,A,5330.000000,N,00800.000000,W,10.00,90.0,151226,,,A*79", False)
        Assert.True(g.pelritoRequestBrgSpeed(dBrg, dSpd))
        Assert.Equal(5.1444, dSpd, 4)
        Assert.Equal(Math.PI / 2, dBrg, 6)
        g.ProcessSentence("$GPRMC,120003.00,V,,,,,,,151226,,,N*7E", False)
        Assert.False(g.pelritoRequestBrgSpeed(dBrg, dSpd))
    End Sub

    ' J18: E/N/Z through UKCoordSys (GRID), the inverse, and the track log its readers parse.
    <Fact>
    Public Sub GridAndTrackLog()
        Dim g As NmeaGPS = NewGPS()
        Dim dE, dN, dZ, dLat, dLng, dAlt, e2, n2, z2 As Double
        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        Assert.False(g.pelritoRequestLastENZ(dE, dN, dZ))

        pelritoUtils.SetConfigSetting("GRID", "3")
        Assert.True(g.pelritoLoadCoordTransformer())
        Assert.True(g.pelritoRequestLastENZ(dE, dN, dZ))
        Assert.Equal(600000.0, dE, 3)
        Assert.Equal(750000.0, dN, 3)
        Assert.True(g.ENToLatLng(612345.678, 765432.1, dZ, dLat, dLng, dAlt))
        Assert.True(g.LatLngToEN2(dLat, dLng, dAlt, e2, n2, z2))
        Assert.Equal(612345.678, e2, 3)
        Assert.Equal(765432.1, n2, 3)

        Dim sLog As String = Path.GetTempFileName()
        g.pelritoStartTracklog(sLog)
        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        g.pelritoStartTracklog("")
        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", False)
        Dim sLines() As String = File.ReadAllLines(sLog)
        Assert.Single(sLines)
        Assert.Equal(600000.0, pelritoUtils.getCSVFieldN(15, sLines(0), ","), 3)
        Assert.Equal("LINESTRING(600000.000 750000.000)", pelritoDataEngine.LoadLogAsGeom(sLog))
        File.Delete(sLog)
        pelritoUtils.SetConfigSetting("GRID", "")
    End Sub

    ' J19: $PLTIT,HV gives bearing, zenith angle and slope distance in metres; any other sentence
    ' on the laser port goes on whole; a wrong checksum is dropped.
    <Fact>
    Public Sub LaserSentences()
        Dim g As NmeaGPS = NewGPS()
        g.ProcessSentence("$PLTIT,HV,12.31,M,45.0,D,10.0,D,12.50,M*60", True)
        Assert.Equal(New Double() {45, 80, 12.5}, _lLaser.Last)
        g.ProcessSentence("$PLTIT,HV,41.0,F,45.0,D,0.0,D,41.0,F*56", True)
        Assert.Equal(12.4968, _lLaser.Last()(2), 4)
        g.ProcessSentence("$PLTIT,HV,12.31,M,45.0,D,10.0,D,12.50,M*61", True)
        g.ProcessSentence("$RD8K,1,2,3", True)
        g.ProcessSentence("$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E", True)
        Assert.Equal(2, _lLaser.Count)
        Assert.Equal(New String() {"$RD8K,1,2,3", "$GPGGA,120000.00,5330.000000,N,00800.000000,W,4,12,0.9,100.000,M,0.0,M,,*4E"}, _lNMEA.ToArray)
        Assert.Empty(_lFix)
    End Sub

    ' J18 with the stand-in: GpsSim writes to one end of a socat pty pair, GPSPORT names the other.
    <Fact>
    Public Sub ReadsStandInThroughPty()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "gpspty" & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(sDir)
        Dim socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & sDir & "/a pty,raw,echo=0,link=" & sDir & "/b")
        Dim sim As Process = Nothing
        Dim g As NmeaGPS = NewGPS()
        Try
            For i As Integer = 1 To 50
                If File.Exists(sDir & "/a") And File.Exists(sDir & "/b") Then Exit For
                Thread.Sleep(100)
            Next
            pelritoUtils.SetConfigSetting("GPSPORT", sDir & "/b")
            g.pelritoLoadConfig()
            Assert.True(g.pelritoStartTracking())
            sim = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GpsSim.exe") & " " & sDir & "/a 54.6,-5.9,20 --interval 200")
            Dim t As DateTime = DateTime.Now
            Do While _lFix.Count = 0 And (DateTime.Now - t).TotalSeconds < 15
                Application.DoEvents()
                Thread.Sleep(20)
            Loop
            Dim dLat, dLng, dAlt As Double
            Assert.NotEmpty(_lFix)
            Assert.Equal(1.0, _lFix(0)(0))
            Assert.True(g.pelritoRequestLastLatLng(dLat, dLng, dAlt))
            Assert.Equal(54.6, dLat, 6)
            Assert.Equal(-5.9, dLng, 6)
        Finally
            g.pelritoRelease()
            If sim IsNot Nothing Then sim.Kill()
            socat.Kill()
            socat.WaitForExit(2000)
            Directory.Delete(sDir, True)
            pelritoUtils.SetConfigSetting("GPSPORT", "")
        End Try
    End Sub

End Class
