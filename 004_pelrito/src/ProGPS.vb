Imports System.IO
Imports System.IO.Ports

''' <summary>
''' The TSIP receiver control that frmMain creates on a device (GPSDRIVER TSIP): DLE-framed binary
''' packets on GPSPORT (9600 8O1) instead of NMEA; requests, events, track log, grid and lasers are
''' NmeaGPS's. A post-processing session logs every fix to the job's .SSF until STOPSESSION.
''' </summary>
Public Class ProGPS
    Inherits NmeaGPS

    Public Event ePPupdate(ByVal iTimeRemain As Integer)

    Private Const PP_EPOCHS As Integer = 10
    Private _pkt As New List(Of Byte)
    Private _bInPkt, _bDLE, _bDiff As Boolean
    Private _iDim, _iSats As Integer
    Private _dHDOP As Double
    Private _sSSF As String = ""
    Private _iPPRemain As Integer

    Public Sub New()
        SetDriver("TSIP")
    End Sub

    Public Sub pelritoLoadGPS()
        pelritoLoadConfig()
    End Sub

    Protected Overrides ReadOnly Property GPSParity() As Parity
        Get
            Return Parity.Odd
        End Get
    End Property

    ''' <summary>DLE id data DLE ETX, a DLE inside the data doubled.</summary>
    Protected Overrides Sub TakeBytes(ByVal buf() As Byte, ByVal n As Integer, ByVal sb As System.Text.StringBuilder, ByVal bLaser As Boolean)
        If bLaser Then
            MyBase.TakeBytes(buf, n, sb, bLaser)
            Exit Sub
        End If
        For i As Integer = 0 To n - 1
            Dim b As Byte = buf(i)
            If _bDLE Then
                _bDLE = False
                If b = 3 Then
                    If _bInPkt Then TakePacket(_pkt.ToArray())
                    _bInPkt = False
                ElseIf b = &H10 And _bInPkt Then
                    _pkt.Add(b)
                Else
                    _pkt.Clear()
                    _pkt.Add(b)
                    _bInPkt = True
                End If
            ElseIf b = &H10 Then
                _bDLE = True
            ElseIf _bInPkt Then
                _pkt.Add(b)
            End If
        Next
    End Sub

    ''' <summary>0x84/0x4A position (radians), 0x56 velocity (east, north m/s), 0x6D fix
    ''' dimension, satellites and HDOP, 0x82 differential mode.</summary>
    Private Sub TakePacket(ByVal p() As Byte)
        Select Case p(0)
            Case &H84
                If p.Length >= 25 Then Position(BEd(p, 1), BEd(p, 9), BEd(p, 17))
            Case &H4A
                If p.Length >= 13 Then Position(BEs(p, 1), BEs(p, 5), BEs(p, 9))
            Case &H56
                If p.Length >= 9 Then
                    Dim ve As Double = BEs(p, 1), vn As Double = BEs(p, 5)
                    Dim dBrg As Double = Math.Atan2(ve, vn)
                    If dBrg < 0 Then dBrg += 2 * Math.PI
                    SetCourse(Math.Sqrt(ve * ve + vn * vn), dBrg)
                End If
            Case &H6D
                If p.Length >= 18 Then
                    _iDim = p(1) And 7
                    _iSats = p(1) >> 4
                    _dHDOP = BEs(p, 6)
                End If
            Case &H82
                If p.Length >= 2 Then _bDiff = (p(1) And 1) = 1
        End Select
    End Sub

    Private Sub Position(ByVal dLat As Double, ByVal dLng As Double, ByVal dAlt As Double)
        Dim iFix As Integer = 0
        If _iDim >= 3 Then iFix = If(_bDiff, 2, 1)
        dLat = dLat * 180 / Math.PI
        dLng = dLng * 180 / Math.PI
        SetFix(dLat, dLng, dAlt, iFix, _iSats, _dHDOP)
        Dim sSSF As String = _sSSF
        If sSSF = "" Then Exit Sub
        File.AppendAllText(sSSF, DateTime.UtcNow.ToString("HHmmss.00") & "|" & dLat.ToString("0.000000000") & "|" & _
            dLng.ToString("0.000000000") & "|" & dAlt.ToString("0.000") & "|" & iFix & "|" & _iSats & "|" & _dHDOP.ToString("0.0") & vbCrLf)
        If _iPPRemain > 0 Then
            _iPPRemain -= 1
            Dim iRemain As Integer = _iPPRemain
            OnUI(Sub() RaiseEvent ePPupdate(iRemain))
        End If
    End Sub

    Private Shared Function BEd(ByVal p() As Byte, ByVal i As Integer) As Double
        Dim b(7) As Byte
        Array.Copy(p, i, b, 0, 8)
        Array.Reverse(b)
        Return BitConverter.ToDouble(b, 0)
    End Function

    Private Shared Function BEs(ByVal p() As Byte, ByVal i As Integer) As Double
        Dim b(3) As Byte
        Array.Copy(p, i, b, 0, 4)
        Array.Reverse(b)
        Return BitConverter.ToSingle(b, 0)
    End Function

    ''' <summary>
    ''' "X|Y|Z|AH|user|" marks a point in the job's .SSF and counts PP_EPOCHS fixes down through
    ''' ePPupdate; "STOPSESSION" ends the session, "VRSRECONNECT" reopens the receiver's port.
    ''' </summary>
    Public Function StartAutoRecordSSFPoint(ByVal sSSF As String) As Boolean
        If sSSF = "STOPSESSION" Then
            _sSSF = ""
            _iPPRemain = 0
            RaiseEvent ePPupdate(0)
            Return True
        End If
        If sSSF = "VRSRECONNECT" Then
            kdsStopTracking()
            Return pelritoStartTracking()
        End If
        Dim dLat, dLng, dAlt As Double
        If Not pelritoRequestLastLatLng(dLat, dLng, dAlt) Then Return False
        If _sSSF = "" Then _sSSF = Path.ChangeExtension(pelritoDataEngine.GetCurrentJob(), ".SSF")
        File.AppendAllText(_sSSF, "POINT|" & sSSF & vbCrLf)
        _iPPRemain = PP_EPOCHS
        RaiseEvent ePPupdate(_iPPRemain)
        Return True
    End Function

End Class
