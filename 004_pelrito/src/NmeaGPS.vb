Imports System.IO
Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' The NMEA GPS receiver and laser control on frmMain. GPSPORT names the receiver's serial port,
''' LASERPORT and MISCPORT the laser ports, BTPORT the port that GGA goes out on; GRID (1, 2 or 3)
''' and GRIDFILE (the shift file of grid 1) choose the UKCoordSys grid.
''' </summary>
Public Class NmeaGPS
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Each of these events reaches handlers on the UI thread through OnUI when it comes from a
    ''' reader thread; the one exception is the "$ERR,OPENING" report, which is raised directly on
    ''' the thread that called OpenPort.
    ''' </summary>
    Public Event eNewPosition(ByVal iFixType As Integer, ByVal iSats As Integer, ByVal dAcc As Double)
    Public Event eNewLaser(ByVal dHa As Double, ByVal dVA As Double, ByVal dSD As Double)
    Public Event eNMEAonLaser(ByVal sNMEA As String)

    Private _sGPSPort As String = ""
    Private _sLaserPort As String = ""
    Private _sMiscPort As String = ""
    Private _sBTPort As String = ""
    Private _sDriver As String = "NMEA"
    Private _GPSPort As Stream
    Private _BTPort As Stream
    Private _LaserPorts As New List(Of Stream)
    Private _Coord As pelrito.UKCoordSys
    Private _sTrackLog As String = ""

    ' Last fix; the reader threads write it under _oLock.
    Private _oLock As New Object
    Private _dLat, _dLng, _dAlt, _dHDOP As Double
    Private _iFix, _iSats As Integer
    ''' <summary>
    ''' 999 m accuracy stands for no fix; -1 in the GST, speed and course fields means nothing has
    ''' been received yet.
    ''' </summary>
    Private _dAcc As Double = 999
    Private _dGSTacc As Double = -1
    Private _dSpeed As Double = -1
    Private _dBrg As Double = -1

    Public Sub New()
        ResizeRedraw = True
        BackColor = Color.White : ForeColor = Color.Black
    End Sub

    Public Sub SetDriver(ByVal sDriver As String)
        _sDriver = sDriver
        Invalidate()
    End Sub

    Public Sub pelritoLoadConfig()
        _sGPSPort = GetConfigSetting("GPSPORT")
        _sLaserPort = GetConfigSetting("LASERPORT")
        _sMiscPort = GetConfigSetting("MISCPORT")
        _sBTPort = GetConfigSetting("BTPORT")
    End Sub

    Public Function pelritoLoadCoordTransformer() As Boolean
        _Coord = New pelrito.UKCoordSys
        ' _Coord is replaced even when SetCoordSystem returns False, and later grid conversions go
        ' through it either way; the caller only gets the result.
        Return _Coord.SetCoordSystem(ToInt(GetConfigSetting("GRID")), GetConfigSetting("GRIDFILE"))
    End Function

#Region " Ports "

    Public Function pelritoStartTracking() As Boolean
        ' A second call while the port is open opens nothing new and still returns True, so one
        ' reader thread serves the receiver.
        If _GPSPort Is Nothing Then _GPSPort = OpenPort(_sGPSPort, False)
        Invalidate()
        Return _GPSPort IsNot Nothing
    End Function

    Public Sub kdsStopTracking()
        ClosePort(_GPSPort)
        _GPSPort = Nothing
        Invalidate()
    End Sub

    Public ReadOnly Property bLaserON() As Boolean
        Get
            ' True as soon as either the laser port or the misc port opened.
            Return _LaserPorts.Count > 0
        End Get
    End Property

    Public Sub StartLaser()
        ' Both ports are read the same way (no parity, one line per sentence), and each one that
        ' opens gets its own reader thread.
        For Each sPort As String In New String() {_sLaserPort, _sMiscPort}
            Dim p As Stream = OpenPort(sPort, True)
            If p IsNot Nothing Then _LaserPorts.Add(p)
        Next
    End Sub

    Public Sub StopLaser()
        For Each p As Stream In _LaserPorts
            ClosePort(p)
        Next
        ' Closing each stream makes its blocked Read fail, and that ends the reader thread.
        _LaserPorts.Clear()
    End Sub

    Public Sub pelritoRelease()
        kdsStopTracking()
        StopLaser()
        ClosePort(_BTPort)
        _BTPort = Nothing
        _sTrackLog = ""
    End Sub

    ''' <summary>Parity of the receiver's port: NMEA is 8N1, TSIP 8O1.</summary>
    Protected Overridable ReadOnly Property GPSParity() As Parity
        Get
            ' NMEA receivers run without parity; ProGPS overrides this to Odd for TSIP.
            Return Parity.None
        End Get
    End Property

    ''' <summary>Opens a named port (not "" or "Off") and reads it on a background thread; a
    ''' port that cannot be opened is reported as "$ERR,OPENING".</summary>
    Private Function OpenPort(ByVal sPort As String, ByVal bLaser As Boolean) As Stream
        If sPort = "" Or sPort = "Off" Then Return Nothing
        Dim p As Stream
        Try
            ' Laser ports always use no parity, whatever the receiver's parity is.
            p = OpenStream(sPort, If(bLaser, Parity.None, GPSParity))
        Catch
            RaiseEvent eNMEAonLaser("$ERR,OPENING")
            Return Nothing
        End Try
        ' OnUI needs a handle for InvokeRequired and BeginInvoke to marshal to the thread that
        ' opens the port; without one, InvokeRequired reports False and events would run on the
        ' reader thread.
        If Not IsHandleCreated Then CreateHandle()
        Dim t As New Thread(Sub() ReadPort(p, bLaser))
        t.IsBackground = True
        t.Start()
        Return p
    End Function

    Private Shared Function OpenStream(ByVal sPort As String, ByVal par As Parity) As Stream
        Try
            Dim sp As New SerialPort(sPort, 9600, par, 8, StopBits.One)
            ' A read with no data throws TimeoutException after 500 ms, and ReadPort retries it.
            sp.ReadTimeout = 500
            sp.Open()
            Return sp.BaseStream
        Catch ex As IOException When File.Exists(sPort)
            ' Mono sets DTR with an ioctl that a pseudo-terminal refuses: read the device itself,
            ' unbuffered, so a read still waiting when the port is closed keeps what it gets.
            Return New FileStream(sPort, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        End Try
    End Function

    Private Sub ClosePort(ByVal p As Stream)
        If p IsNot Nothing Then p.Close()
    End Sub

    Private Sub ReadPort(ByVal p As Stream, ByVal bLaser As Boolean)
        ' The StringBuilder lives across reads, so a sentence split between two reads is joined
        ' before it is processed.
        Dim buf(511) As Byte
        Dim sb As New System.Text.StringBuilder
        Dim n As Integer
        Do
            Try
                n = p.Read(buf, 0, buf.Length)
            Catch ex As TimeoutException
                Continue Do
            Catch
                Exit Do
            End Try
            ' A port closed to be reopened (StopLaser then StartLaser) still hands on what it read.
            If n = 0 OrElse IsDisposed Then Exit Do
            TakeBytes(buf, n, sb, bLaser)
            If Not p.CanRead Then Exit Do
        Loop
    End Sub

    ''' <summary>NMEA: one sentence a line.</summary>
    Protected Overridable Sub TakeBytes(ByVal buf() As Byte, ByVal n As Integer, ByVal sb As System.Text.StringBuilder, ByVal bLaser As Boolean)
        For i As Integer = 0 To n - 1
            ' LF (10) ends a sentence; a CR before it stays in the text until Trim in
            ' ProcessSentence removes it.
            If buf(i) = 10 Then
                ProcessSentence(sb.ToString, bLaser)
                sb.Length = 0
            Else
                ' ChrW maps each byte to the character with the same code, so every byte stays a
                ' single character.
                sb.Append(ChrW(buf(i)))
            End If
        Next
    End Sub

    ''' <summary>Runs on the UI thread (events, painting) when called from a reader thread.</summary>
    Protected Sub OnUI(ByVal d As Action)
        ' BeginInvoke queues the delegate and returns, so the reader never waits on the UI thread.
        If InvokeRequired Then BeginInvoke(d) Else d()
    End Sub

#End Region

#Region " Sentences "

    Private Shared Function NMEAChecksum(ByVal sBody As String) As String
        Dim cs As Integer = 0
        For Each c As Char In sBody
            ' The XOR covers every character between "$" and "*".
            cs = cs Xor AscW(c)
        Next
        Return cs.ToString("X2")
    End Function

    ''' <summary>
    ''' One sentence from a port. Laser ports: $PLTIT,HV raises eNewLaser (bearing, zenith angle,
    ''' slope distance in metres), any other sentence eNMEAonLaser. Receiver: GGA makes the fix,
    ''' RMC gives speed and course, GST the accuracy. A wrong checksum drops the sentence.
    ''' </summary>
    Public Sub ProcessSentence(ByVal sLine As String, ByVal bLaser As Boolean)
        sLine = sLine.Trim()
        If Not sLine.StartsWith("$") Then Exit Sub
        Dim sBody As String = sLine.Substring(1)
        ' A sentence with no "*" is accepted without a check.
        Dim iStar As Integer = sBody.LastIndexOf("*")
        If iStar >= 0 Then
            ' The comparison ignores case, so "*4a" matches the computed "4A".
            If String.Compare(sBody.Substring(iStar + 1), NMEAChecksum(sBody.Substring(0, iStar)), True) <> 0 Then Exit Sub
            sBody = sBody.Substring(0, iStar)
        End If
        ' f(0) is the address field, e.g. "GPGGA" or "PLTIT"; later fields keep their positions
        ' even when empty.
        Dim f() As String = sBody.Split(","c)

        If bLaser Then
            If f(0) = "PLTIT" And f.Length >= 10 AndAlso f(1) = "HV" Then
                Dim dSD As Double = Val(f(8))
                ' Feet become metres: 100 with unit "F" gives 30.48 m.
                If f(9) = "F" Then dSD = dSD * 0.3048
                ' The vertical angle becomes a zenith angle (5 gives 85); field 4 passes through
                ' unchanged.
                OnUI(Sub() RaiseEvent eNewLaser(Val(f(4)), 90 - Val(f(6)), dSD))
            Else
                ' Any other laser text goes out trimmed, with its "$" and checksum still on it.
                OnUI(Sub() RaiseEvent eNMEAonLaser(sLine))
            End If
            Exit Sub
        End If

        ' A five-character address is a two-letter talker plus a three-letter type, so "GPGGA" and
        ' "GNGGA" both reach the GGA case.
        If f(0).Length <> 5 Then Exit Sub
        Select Case f(0).Substring(2)
            Case "GGA"
                If f.Length < 10 Then Exit Sub
                ' Field 6 is the fix quality; an empty latitude or longitude forces it to 0, so
                ' the request methods treat the sentence as no fix.
                Dim iFix As Integer = CInt(Val(f(6)))
                If f(2) = "" Or f(4) = "" Then iFix = 0
                ' Fields 2 to 5 are latitude and longitude with their hemispheres, 7 is
                ' satellites, 8 is HDOP and 9 is altitude.
                SetFix(NMEAToDeg(f(2), f(3)), NMEAToDeg(f(4), f(5)), Val(f(9)), iFix, CInt(Val(f(7))), Val(f(8)))
            Case "RMC"
                If f.Length < 9 Then Exit Sub
                If f(2) = "A" Then
                    ' Knots become m/s and degrees become radians: 10 knots gives 10 × 1852 / 3600
                    ' ≈ 5.144 m/s, and a course of 90 gives π/2.
                    SetCourse(Val(f(7)) * 1852 / 3600, Val(f(8)) * Math.PI / 180)
                Else
                    ' Any status other than "A" puts both values back to unknown.
                    SetCourse(-1, -1)
                End If
            Case "GST"
                If f.Length < 8 OrElse f(6) = "" Or f(7) = "" Then Exit Sub
                SyncLock _oLock
                    ' The latitude and longitude error sigmas combine: 0.3 and 0.4 give 0.5 m. The
                    ' value is never reset, so every later fix uses the last GST received.
                    _dGSTacc = Math.Sqrt(Val(f(6)) ^ 2 + Val(f(7)) ^ 2)
                End SyncLock
        End Select
    End Sub

    Private Shared Function NMEAToDeg(ByVal sVal As String, ByVal sHemi As String) As Double
        Dim v As Double = Val(sVal)
        ' ddmm.mmmm: "5130.5000" gives 51 + 30.5/60 = 51.508333, and "00012.3000" with "W" gives
        ' -0.205.
        Dim d As Double = Math.Floor(v / 100)
        d = d + (v - d * 100) / 60
        If sHemi = "S" Or sHemi = "W" Then d = -d
        Return d
    End Function

    Private Shared Function DegToNMEA(ByVal d As Double, ByVal sPos As String, ByVal sNeg As String, ByVal sDegFmt As String) As String
        Dim a As Double = Math.Abs(d)
        Dim iDeg As Integer = CInt(Math.Floor(a))
        ' Whole degrees padded by sDegFmt, then decimal minutes: -0.205 with "000" gives
        ' "00012.300000,W".
        Return iDeg.ToString(sDegFmt) & ((a - iDeg) * 60).ToString("00.000000") & "," & If(d < 0, sNeg, sPos)
    End Function

    Private Shared Function BuildGGA(ByVal sPos As String, ByVal dAlt As Double, ByVal iFix As Integer, ByVal iSats As Integer, ByVal dHDOP As Double) As String
        ' The time stamp is the UTC time of sending, not the receiver's time; geoid separation is
        ' written as 0.0 and the differential fields are left empty.
        Dim sBody As String = "GPGGA," & DateTime.UtcNow.ToString("HHmmss.00") & "," & sPos & "," & iFix & "," & _
            iSats.ToString("00") & "," & dHDOP.ToString("0.0") & "," & dAlt.ToString("0.000") & ",M,0.0,M,,"
        Return "$" & sBody & "*" & NMEAChecksum(sBody)
    End Function

    ''' <summary>Stores a fix, appends it to the track log and raises eNewPosition; no fix has
    ''' accuracy 999, otherwise GST's when the receiver sends it, else 5 m times HDOP.</summary>
    Protected Sub SetFix(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double, ByVal iFix As Integer, ByVal iSats As Integer, ByVal dHDOP As Double)
        Dim dAcc As Double = 999
        SyncLock _oLock
            ' With no GST seen, HDOP 1.2 gives 6 m; once a GST value arrives, it takes over.
            If iFix > 0 Then dAcc = If(_dGSTacc >= 0, _dGSTacc, dHDOP * 5)
            _dLat = dLat : _dLng = dLng : _dAlt = dAlt
            _iFix = iFix : _iSats = iSats : _dHDOP = dHDOP : _dAcc = dAcc
        End SyncLock
        Dim dE, dN, dZ As Double
        ' The path is read once, so the test and the write use the same path even if another
        ' thread changes the field.
        Dim sLog As String = _sTrackLog
        ' Only fixes that convert to grid are logged; each line is the GGA followed by ",E,N,Z" to
        ' three decimals.
        If iFix > 0 And sLog <> "" AndAlso LatLngToEN2(dLat, dLng, dAlt, dE, dN, dZ) Then
            File.AppendAllText(sLog, BuildGGA(DegToNMEA(dLat, "N", "S", "00") & "," & DegToNMEA(dLng, "E", "W", "000"), dAlt, iFix, iSats, dHDOP) & _
                "," & dE.ToString("0.000") & "," & dN.ToString("0.000") & "," & dZ.ToString("0.000") & vbCrLf)
        End If
        ' The captured locals carry this fix to the UI thread, so a newer fix arriving meanwhile
        ' does not change what the event reports.
        OnUI(Sub()
                 Invalidate()
                 RaiseEvent eNewPosition(iFix, iSats, dAcc)
             End Sub)
    End Sub

    ''' <summary>Speed in m/s and course in radians; -1 when unknown.</summary>
    Protected Sub SetCourse(ByVal dSpeed As Double, ByVal dBrg As Double)
        SyncLock _oLock
            _dSpeed = dSpeed : _dBrg = dBrg
        End SyncLock
    End Sub

#End Region

#Region " Requests "

    Public Function pelritoRequestLastLatLng(ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        SyncLock _oLock
            ' Leaving the SyncLock by Return still releases the lock.
            If _iFix <= 0 Then Return False
            dLat = _dLat : dLng = _dLng : dAlt = _dAlt
        End SyncLock
        Return True
    End Function

    Public Function pelritoRequestLastENZ(ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean
        Dim dLat, dLng, dAlt As Double
        If Not pelritoRequestLastLatLng(dLat, dLng, dAlt) Then Return False
        Return LatLngToEN2(dLat, dLng, dAlt, dE, dN, dZ)
    End Function

    Public Function pelritoRequestBrgSpeed(ByRef dBrg As Double, ByRef dSpeed As Double) As Boolean
        SyncLock _oLock
            ' Speed and course come back only with a fix and after an active RMC or a velocity
            ' packet from ProGPS.
            If _iFix <= 0 Or _dSpeed < 0 Then Return False
            dBrg = _dBrg : dSpeed = _dSpeed
        End SyncLock
        Return True
    End Function

    Public Function pelritoRequestSupplementraryAccuracy(ByRef iSats As Integer, ByRef dHDOP As Double) As Boolean
        SyncLock _oLock
            If _iFix <= 0 Then Return False
            iSats = _iSats : dHDOP = _dHDOP
        End SyncLock
        Return True
    End Function

    Public Function LatLngToEN2(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double, ByRef dE As Double, ByRef dN As Double, ByRef dZ As Double) As Boolean
        ' pelritoLoadCoordTransformer must have run first; until it does, every grid conversion
        ' returns False.
        If _Coord Is Nothing Then Return False
        Return _Coord.LatLngAltToENZ(dLat, dLng, dAlt, dE, dN, dZ)
    End Function

    ''' <summary>Inverts LatLngAltToENZ by Newton steps from the last fix (or 54N 4W); the grid
    ''' height is taken as the altitude.</summary>
    Public Function ENToLatLng(ByVal dE As Double, ByVal dN As Double, ByVal dZ As Double, ByRef dLat As Double, ByRef dLng As Double, ByRef dAlt As Double) As Boolean
        Dim e0, n0, e1, n1, e2, n2, z As Double
        Dim la As Double = 54, lo As Double = -4, a As Double
        ' The result is ignored: on False the ByRef arguments are left untouched, so the search
        ' starts from 54, -4.
        pelritoRequestLastLatLng(la, lo, a)
        ' The step is in degrees, so the forward-difference partial derivatives are in metres per
        ' degree.
        Const d As Double = 0.00001
        For i As Integer = 1 To 30
            ' All three conversions run on each pass because And does not short-circuit, and any
            ' one that fails ends the search.
            If Not (LatLngToEN2(la, lo, dZ, e0, n0, z) And LatLngToEN2(la + d, lo, dZ, e1, n1, z) And LatLngToEN2(la, lo + d, dZ, e2, n2, z)) Then Return False
            Dim ea As Double = (e1 - e0) / d, eo As Double = (e2 - e0) / d
            Dim na As Double = (n1 - n0) / d, no As Double = (n2 - n0) / d
            Dim det As Double = ea * no - eo * na
            ' Cramer's rule on the 2×2 Jacobian gives the latitude and longitude step that would
            ' cancel the remaining E and N error.
            la = la + ((dE - e0) * no - eo * (dN - n0)) / det
            lo = lo + (ea * (dN - n0) - na * (dE - e0)) / det
            ' The test uses the residual from before this pass's step, so the returned point
            ' carries one further correction; the tolerance is 0.1 mm on both axes, with at most
            ' 30 passes.
            If Math.Abs(dE - e0) < 0.0001 And Math.Abs(dN - n0) < 0.0001 Then
                dLat = la : dLng = lo : dAlt = dZ
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region " Output "

    Public Sub pelritoStartTracklog(ByVal sLOG As String)
        ' "" stops logging; SetFix reads this path on every fix.
        _sTrackLog = sLOG
    End Sub

    ''' <summary>Writes a GGA to BTPORT; iSats of 100 and over means dLat/dLng hold E and N.</summary>
    Public Sub SendGGAToBluetooth(ByVal dLat As Double, ByVal dLng As Double, ByVal dZ As Double, ByVal iFixType As Integer, ByVal iSats As Integer)
        If _sBTPort = "" Or _sBTPort = "Off" Then Exit Sub
        Dim sPos As String
        If iSats >= 100 Then
            ' For example, 107 writes 7 satellites and gives the position as plain easting and
            ' northing with fixed N and E letters.
            iSats -= 100
            sPos = dLat.ToString("0.000") & ",N," & dLng.ToString("0.000") & ",E"
        Else
            sPos = DegToNMEA(dLat, "N", "S", "00") & "," & DegToNMEA(dLng, "E", "W", "000")
        End If
        Try
            ' The port opens on first use and is kept for later sends.
            If _BTPort Is Nothing Then _BTPort = OpenStream(_sBTPort, Parity.None)
            ' HDOP comes from the last receiver fix, not from the caller.
            Dim b() As Byte = System.Text.Encoding.ASCII.GetBytes(BuildGGA(sPos, dZ, iFixType, iSats, _dHDOP) & vbCrLf)
            _BTPort.Write(b, 0, b.Length)
            _BTPort.Flush()
        Catch
            ' On any failure the port is dropped, so the next call tries to open it again.
            ClosePort(_BTPort)
            _BTPort = Nothing
        End Try
    End Sub

    ''' <summary>The GPS panel: port and state, fix, position and grid position.</summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim dLat, dLng, dAlt, dE, dN, dZ As Double
        ' The first line shows the driver, the port name, whether the receiver is open and whether
        ' a track log is set.
        Dim s As String = _sDriver & " " & _sGPSPort & If(_GPSPort IsNot Nothing, " tracking", " stopped") & If(_sTrackLog <> "", " logging", "")
        SyncLock _oLock
            s &= vbCrLf & FixTypeDesc(_iFix) & "  " & _iSats & " sats  HDOP " & _dHDOP.ToString("0.0")
            If _iFix > 0 Then s &= "  " & _dAcc.ToString("0.000") & "m"
        End SyncLock
        ' This read happens after the lock is released, so a fix arriving in between can make
        ' these lines newer than the fix line above.
        If pelritoRequestLastLatLng(dLat, dLng, dAlt) Then
            s &= vbCrLf & dLat.ToString("0.000000") & "  " & dLng.ToString("0.000000") & "  " & dAlt.ToString("0.0")
            If pelritoRequestLastENZ(dE, dN, dZ) Then s &= vbCrLf & "E " & dE.ToString("0.000") & "  N " & dN.ToString("0.000") & "  Z " & dZ.ToString("0.000")
        End If
        Using b As New SolidBrush(ForeColor)
            e.Graphics.DrawString(s, Font, b, 2, 2)
        End Using
    End Sub

#End Region

End Class
