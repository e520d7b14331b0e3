' Stands in for the GPS receiver and the laser rangefinder on their serial ports: writes the NMEA
' sentences (checksums included) that it computes from the positions and laser shots it is given to
' one end of a pseudo-terminal pair (socat); GPSPORT / LASERPORT name the other end.
'   GpsSim <device> [lat,lng,alt;lat,lng,alt;...] [--laser ha,va,sd;...] [--nmea BODY;BODY...]
'          [--interval ms] [--quality q] [--hdop h] [--sigma m]
' One epoch per interval: GGA and RMC (and GST with --sigma) for the next position, then the next
' laser shot ($PLTIT,HV) and the next --nmea sentence. After the route the last position repeats
' until stopped; with no positions it stops after the shots.
Imports System.IO
Imports System.Threading

Module GpsSim

    Function Main(ByVal args() As String) As Integer
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        If args.Length < 1 Then
            Console.Error.WriteLine("GpsSim <device> [lat,lng,alt;...] [--laser ha,va,sd;...] [--nmea BODY;...] [--interval ms] [--quality q] [--hdop h] [--sigma m]")
            Return 2
        End If
        Dim pos As New List(Of Double()), shots As New List(Of Double()), sentences As New List(Of String)
        Dim iInterval As Integer = 1000, iQuality As Integer = 1, dHDOP As Double = 0.9, dSigma As Double = -1
        Dim i As Integer = 1
        Do While i < args.Length
            Select Case args(i)
                Case "--laser" : i += 1 : shots = Numbers(args(i))
                Case "--nmea" : i += 1 : sentences.AddRange(args(i).Split(";"c))
                Case "--interval" : i += 1 : iInterval = CInt(Val(args(i)))
                Case "--quality" : i += 1 : iQuality = CInt(Val(args(i)))
                Case "--hdop" : i += 1 : dHDOP = Val(args(i))
                Case "--sigma" : i += 1 : dSigma = Val(args(i))
                Case Else : pos = Numbers(args(i))
            End Select
            i += 1
        Loop

        Using w As New StreamWriter(New FileStream(args(0), FileMode.Open, FileAccess.Write))
            Dim iEpoch As Integer = 0
            Do
                If pos.Count > 0 Then
                    Dim p() As Double = pos(Math.Min(iEpoch, pos.Count - 1))
                    Dim q() As Double = pos(Math.Max(Math.Min(iEpoch, pos.Count - 1) - 1, 0))
                    Dim dN As Double = (p(0) - q(0)) * 111320, dE As Double = (p(1) - q(1)) * 111320 * Math.Cos(p(0) * Math.PI / 180)
                    Dim dSpeed As Double = Math.Sqrt(dE * dE + dN * dN) / (iInterval / 1000.0)
                    Dim dCourse As Double = (Math.Atan2(dE, dN) * 180 / Math.PI + 360) Mod 360
                    Dim sTime As String = DateTime.UtcNow.ToString("HHmmss.00")
                    Dim sPos As String = ",,,"
                    If iQuality > 0 Then sPos = NMEAPos(p(0), "N", "S", "00") & "," & NMEAPos(p(1), "E", "W", "000")
                    w.Write(Sentence("GPGGA," & sTime & "," & sPos & "," & iQuality & "," & If(iQuality > 0, "12", "00") & "," & _
                        dHDOP.ToString("0.0") & "," & p(2).ToString("0.000") & ",M,0.0,M,,"))
                    w.Write(Sentence("GPRMC," & sTime & "," & If(iQuality > 0, "A", "V") & "," & sPos & "," & (dSpeed * 3600 / 1852).ToString("0.00") & _
                        "," & dCourse.ToString("0.0") & "," & DateTime.UtcNow.ToString("ddMMyy") & ",,,A"))
                    If dSigma >= 0 Then w.Write(Sentence("GPGST," & sTime & "," & String.Join(",", dSigma, dSigma, dSigma, "0.0", dSigma, dSigma, dSigma * 2)))
                End If
                If iEpoch < shots.Count Then
                    Dim s() As Double = shots(iEpoch)
                    w.Write(Sentence("PLTIT,HV," & (s(2) * Math.Sin(s(1) * Math.PI / 180)).ToString("0.00") & ",M," & s(0).ToString("0.0") & ",D," & _
                        (90 - s(1)).ToString("0.0") & ",D," & s(2).ToString("0.00") & ",M"))
                End If
                If iEpoch < sentences.Count Then w.Write(Sentence(sentences(iEpoch)))
                w.Flush()
                iEpoch += 1
                If pos.Count = 0 And iEpoch >= Math.Max(shots.Count, sentences.Count) Then Exit Do
                Thread.Sleep(iInterval)
            Loop
        End Using
        Return 0
    End Function

    Function Numbers(ByVal s As String) As List(Of Double())
        Dim l As New List(Of Double())
        For Each sItem As String In s.Split(";"c)
            If sItem.Trim() = "" Then Continue For
            Dim a() As String = sItem.Split(","c)
            Dim d(2) As Double
            For j As Integer = 0 To Math.Min(2, a.Length - 1)
                d(j) = Val(a(j))
            Next
            l.Add(d)
        Next
        Return l
    End Function

    Function NMEAPos(ByVal d As Double, ByVal sPos As String, ByVal sNeg As String, ByVal sFmt As String) As String
        Dim a As Double = Math.Abs(d), iDeg As Integer = CInt(Math.Floor(a))
        Return iDeg.ToString(sFmt) & ((a - iDeg) * 60).ToString("00.000000") & "," & If(d < 0, sNeg, sPos)
    End Function

    Function Sentence(ByVal sBody As String) As String
        Dim cs As Integer = 0
        For Each c As Char In sBody
            cs = cs Xor AscW(c)
        Next
        Return "$" & sBody & "*" & cs.ToString("X2") & vbCrLf
    End Function

End Module
