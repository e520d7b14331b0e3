Namespace pelritoRender

  ''' <summary>
  ''' A world point in metres.
  ''' </summary>
  Public Class dPoint
    Public dX As Double
    Public dY As Double
    Public Sub New(ByVal x As Double, ByVal y As Double)
      dX = x : dY = y
    End Sub
  End Class

  ''' <summary>
  ''' Draws and snaps .GRP vector overlays: text, one feature per line, line N being .LAY row N.
  ''' A line is KIND|Colour|x y,x y,...|Label with KIND POINT, LINE, AREA or ROAD (an area that stays
  ''' filled in the RoadSide style), a colour name, coordinates in metres and an optional label.
  ''' Other lines are no feature but still take their row.
  ''' </summary>
  Public Class clsVectorRender

    Private Class GrpFeature
      Public sKind As String
      Public c As Color
      Public sLabel As String
      Public pts As New List(Of dPoint)
      Public dMinX As Double = Double.MaxValue, dMinY As Double = Double.MaxValue
      Public dMaxX As Double = Double.MinValue, dMaxY As Double = Double.MinValue
    End Class

    Private _bRoadFillOnly As Boolean = False
    Private _bAnno As Boolean = True
    Private _sExplode As String = ""
    ' Metres per pixel of the last draw, so the snap reach (25 px) follows the map scale.
    Private _dScale As Double = 1
    Private _snapped As List(Of dPoint) = Nothing
    Private _iSnappedRow As Integer = -1

    Private Shared Function ReadOverlay(ByVal sPath As String) As List(Of GrpFeature)
      Dim lst As New List(Of GrpFeature)
      If Not IO.File.Exists(sPath) Then Return lst
      For Each s As String In IO.File.ReadAllLines(sPath)
        Dim a() As String = s.Split("|"c)
        Dim f As New GrpFeature
        f.sKind = a(0).Trim.ToUpper
        If a.Length < 3 Or Array.IndexOf(New String() {"POINT", "LINE", "AREA", "ROAD"}, f.sKind) < 0 Then lst.Add(Nothing) : Continue For
        f.c = Color.FromName(a(1).Trim)
        If f.c.A = 0 Then f.c = Color.Black
        f.sLabel = If(a.Length > 3, a(3), "")
        For Each sXY As String In a(2).Split(","c)
          Dim xy() As String = sXY.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
          If xy.Length < 2 Then Continue For
          Dim p As New dPoint(Val(xy(0)), Val(xy(1)))
          f.pts.Add(p)
          f.dMinX = Math.Min(f.dMinX, p.dX) : f.dMaxX = Math.Max(f.dMaxX, p.dX)
          f.dMinY = Math.Min(f.dMinY, p.dY) : f.dMaxY = Math.Max(f.dMaxY, p.dY)
        Next
        lst.Add(If(f.pts.Count > 0, f, Nothing))
      Next
      Return lst
    End Function

    ''' <summary>
    ''' Draws over what the bitmap holds: world (cenX, cenY) at its centre, dScale metres per pixel,
    ''' Y up. Features wholly outside the bitmap are skipped.
    ''' </summary>
    Public Sub DrawVectorOverlay(ByVal bmp As Bitmap, ByVal sPath As String, ByVal cenX As Double, ByVal cenY As Double, ByVal dScale As Double, ByVal bOverlay As Boolean)
      _dScale = dScale
      Dim w2 As Integer = CInt(bmp.Width / 2), h2 As Integer = CInt(bmp.Height / 2)
      Dim bExplode As Boolean = _sExplode <> "" AndAlso String.Compare(IO.Path.GetFileNameWithoutExtension(sPath.Replace("\", "/")), _sExplode, True) = 0
      Dim g As Graphics = Graphics.FromImage(bmp)
      Dim sf As New StringFormat()
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Center
      For Each f As GrpFeature In ReadOverlay(sPath)
        If f Is Nothing Then Continue For
        If f.dMaxX < cenX - w2 * dScale Or f.dMinX > cenX + w2 * dScale Or f.dMaxY < cenY - h2 * dScale Or f.dMinY > cenY + h2 * dScale Then Continue For
        Dim px(f.pts.Count - 1) As PointF
        For i As Integer = 0 To f.pts.Count - 1
          px(i) = New PointF(CSng(w2 + (f.pts(i).dX - cenX) / dScale), CSng(h2 - (f.pts(i).dY - cenY) / dScale))
        Next
        If f.sKind = "POINT" Then
          g.FillEllipse(New SolidBrush(f.c), px(0).X - 3, px(0).Y - 3, 6, 6)
        ElseIf f.sKind = "LINE" Then
          If px.Length > 1 Then g.DrawLines(New Pen(f.c), px)
        ElseIf px.Length > 2 Then
          If Not _bRoadFillOnly Or f.sKind = "ROAD" Then g.FillPolygon(New SolidBrush(f.c), px)
          g.DrawPolygon(Pens.DarkGray, px)
        End If
        If bExplode Then
          For Each p As PointF In px
            g.FillRectangle(Brushes.Black, p.X - 2, p.Y - 2, 4, 4)
          Next
        End If
        If _bAnno And f.sLabel <> "" Then
          Dim pLab As New PointF(CSng(w2 + ((f.dMinX + f.dMaxX) / 2 - cenX) / dScale), CSng(h2 - ((f.dMinY + f.dMaxY) / 2 - cenY) / dScale))
          g.DrawString(f.sLabel, New Font("Tahoma", 7, FontStyle.Regular), Brushes.Black, pLab, sf)
        End If
      Next
      g.Dispose()
    End Sub

    ''' <summary>
    ''' The RoadSide style fills ROAD areas only; other areas keep their outline.
    ''' </summary>
    Public Sub SetRoadFillOnly(ByVal bRoadFillOnly As Boolean)
      _bRoadFillOnly = bRoadFillOnly
    End Sub

    Public Sub SetAnno(ByVal bAnno As Boolean)
      _bAnno = bAnno
    End Sub

    ''' <summary>
    ''' The overlay of this file name (no extension) is drawn with its vertices marked. "" ends it.
    ''' </summary>
    Public Sub ExpolodeVectorLayer(ByVal sLayer As String)
      _sExplode = sLayer
    End Sub

    ''' <summary>
    ''' (x1, y1) top-left and (x2, y2) bottom-right of all features. False for a missing or empty file.
    ''' </summary>
    Public Shared Function GetOverlayExtents(ByVal sPath As String, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Boolean
      Dim bFound As Boolean = False
      For Each f As GrpFeature In ReadOverlay(sPath)
        If f Is Nothing Then Continue For
        If Not bFound Then x1 = f.dMinX : y1 = f.dMaxY : x2 = f.dMaxX : y2 = f.dMinY
        bFound = True
        x1 = Math.Min(x1, f.dMinX) : y1 = Math.Max(y1, f.dMaxY)
        x2 = Math.Max(x2, f.dMaxX) : y2 = Math.Min(y2, f.dMinY)
      Next
      Return bFound
    End Function

    ''' <summary>
    ''' Finds the feature nearest (x, y) within 25 px at the last drawn scale, measured to its
    ''' segments (an area's closing one too) or to the point. On a snap iCode is set to 1 and the
    ''' snapped nodes are the feature's vertices, or with bToLineSegment the nearest segment's two
    ''' ends. Otherwise iCode is left as passed.
    ''' </summary>
    Public Sub SnapVectorOverlay(ByVal sPath As String, ByVal x As Double, ByVal y As Double, ByRef iCode As Integer, ByVal bToLineSegment As Boolean)
      Dim dBest As Double = 25 * _dScale
      Dim lst As List(Of GrpFeature) = ReadOverlay(sPath)
      _snapped = Nothing
      _iSnappedRow = -1
      For i As Integer = 0 To lst.Count - 1
        Dim f As GrpFeature = lst(i)
        If f Is Nothing Then Continue For
        Dim n As Integer = f.pts.Count
        Dim iLast As Integer = If(f.sKind = "LINE" And n > 1, n - 2, n - 1)
        For j As Integer = 0 To iLast
          Dim a As dPoint = f.pts(j), b As dPoint = f.pts((j + 1) Mod n)
          Dim d As Double = SegmentDistance(x, y, a, b)
          If d <= dBest Then
            dBest = d
            _iSnappedRow = i
            _snapped = If(bToLineSegment And n > 1, New List(Of dPoint)(New dPoint() {a, b}), f.pts)
          End If
        Next
      Next
      If _snapped IsNot Nothing Then iCode = 1
    End Sub

    Private Shared Function SegmentDistance(ByVal x As Double, ByVal y As Double, ByVal a As dPoint, ByVal b As dPoint) As Double
      Dim dx As Double = b.dX - a.dX, dy As Double = b.dY - a.dY
      Dim t As Double = 0
      If dx <> 0 Or dy <> 0 Then t = Math.Max(0, Math.Min(1, ((x - a.dX) * dx + (y - a.dY) * dy) / (dx * dx + dy * dy)))
      Return Math.Sqrt((a.dX + t * dx - x) ^ 2 + (a.dY + t * dy - y) ^ 2)
    End Function

    ''' <summary>
    ''' The last snap's nodes; iRow is set to its 0-based row (the .LAY row).
    ''' </summary>
    Public Function GetSnappedNodeList(ByRef iRow As Integer) As List(Of dPoint)
      iRow = _iSnappedRow
      If _snapped Is Nothing Then Return New List(Of dPoint)
      Return New List(Of dPoint)(_snapped)
    End Function

  End Class
End Namespace
