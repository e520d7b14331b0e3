Imports System.Globalization

''' <summary>
''' Plane geometry on grid metres (X east, Y north). Bearings are radians clockwise from north
''' (Y up); offsets across a line are positive to the right of its direction. WKT is the form the
''' job files store in _GEOM: POINT(x y z), LINESTRING(x y z,...), POLYGON((x y z,...)).
''' </summary>
Public Module pelritoMaths

    Public Class dPT
        Public X As Double
        Public Y As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Class

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(ByVal p As dPT3d)
            clone(p)
        End Sub
        ''' <summary>First node of any WKT; 0,0,0 when none can be read.</summary>
        Public Sub New(ByVal sWKT As String)
            Dim p As dPT3d = WKTtoPT(sWKT)
            If Not p Is Nothing Then clone(p)
        End Sub
        Public Sub clone(ByVal p As dPT3d)
            X = p.X : Y = p.Y : Z = p.Z
        End Sub
        Public Function asWKT() As String
            Return PTtoWKT(Me)
        End Function
    End Class

    Public Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d
        Public Sub New(ByVal pLL As dPT3d, ByVal pUR As dPT3d)
            Me.pLL = pLL : Me.pUR = pUR
        End Sub
    End Class

#Region "Distance and bearing"
    Public Function GetDist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function

    Public Function GetDist3d(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
        Return Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
    End Function

    ''' <summary>Bearing from point 1 to point 2, 0 to 2 pi.</summary>
    Public Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim b As Double = Math.Atan2(x2 - x1, y2 - y1)
        If b < 0 Then b += 2 * Math.PI
        Return b
    End Function

    Public Sub BrgDistCalc2D(ByVal x As Double, ByVal y As Double, ByVal dBrg As Double, ByVal dDist As Double, ByRef xOut As Double, ByRef yOut As Double)
        xOut = x + dDist * Math.Sin(dBrg)
        yOut = y + dDist * Math.Cos(dBrg)
    End Sub

    ''' <summary>As BrgDistCalc2D on screen pixels, where Y grows downwards.</summary>
    Public Sub pixBrgDistCalc2D(ByVal x As Double, ByVal y As Double, ByVal dBrg As Double, ByVal dDist As Double, ByRef xOut As Double, ByRef yOut As Double)
        xOut = x + dDist * Math.Sin(dBrg)
        yOut = y - dDist * Math.Cos(dBrg)
    End Sub

    Public Function asRads(ByVal dDegrees As Double) As Double
        Return dDegrees * Math.PI / 180
    End Function
#End Region

#Region "Along a line"
    ''' <summary>
    ''' Chainage of pt along the straight p1 to p2 (negative before p1) and its signed distance
    ''' across it. False when p1 and p2 coincide.
    ''' </summary>
    Public Function CalcChainageBetween2points(ByVal pt As dPT3d, ByVal p1 As dPT3d, ByVal p2 As dPT3d, ByRef dChn As Double, ByRef dAcross As Double) As Boolean
        Dim dLen As Double = GetDist(p1.X, p1.Y, p2.X, p2.Y)
        If dLen = 0 Then Return False
        Dim ux As Double = (p2.X - p1.X) / dLen
        Dim uy As Double = (p2.Y - p1.Y) / dLen
        dChn = (pt.X - p1.X) * ux + (pt.Y - p1.Y) * uy
        dAcross = (pt.X - p1.X) * uy - (pt.Y - p1.Y) * ux
        Return True
    End Function

    ''' <summary>
    ''' Chainage of the nearest place on the line and the signed distance to it. The first and last
    ''' segments run on past the ends, so chainage can be below 0 or above the length. False for
    ''' fewer than two distinct nodes.
    ''' </summary>
    Public Function CalcChainageDownLine(ByVal nodes As List(Of dPT3d), ByVal pt As dPT3d, ByRef dChn As Double, ByRef dOffset As Double) As Boolean
        Dim bFound As Boolean = False
        Dim dBest As Double = Double.MaxValue
        Dim dStart As Double = 0
        For i As Integer = 1 To nodes.Count - 1
            Dim dLen As Double = GetDist(nodes(i - 1).X, nodes(i - 1).Y, nodes(i).X, nodes(i).Y)
            Dim c, a As Double
            If CalcChainageBetween2points(pt, nodes(i - 1), nodes(i), c, a) Then
                Dim cc As Double = c
                If i > 1 And cc < 0 Then cc = 0
                If i < nodes.Count - 1 And cc > dLen Then cc = dLen
                Dim d As Double = Math.Sqrt((c - cc) ^ 2 + a ^ 2)
                If d < dBest Then
                    dBest = d
                    dChn = dStart + cc
                    dOffset = If(a < 0, -d, d)
                    bFound = True
                End If
            End If
            dStart += dLen
        Next
        Return bFound
    End Function

    ''' <summary>
    ''' The point at chainage dChn, dOffset to the right (negative: left). Z follows the line. Beyond
    ''' the ends the first and last segments are extended.
    ''' </summary>
    Public Function CalcXYDownLine(ByVal nodes As List(Of dPT3d), ByVal dChn As Double, Optional ByVal dOffset As Double = 0) As dPT3d
        Dim i As Integer = 1
        Dim dStart As Double = 0
        Dim dLen As Double = 0
        Do
            dLen = GetDist(nodes(i - 1).X, nodes(i - 1).Y, nodes(i).X, nodes(i).Y)
            If i >= nodes.Count - 1 OrElse dStart + dLen >= dChn Then Exit Do
            dStart += dLen
            i += 1
        Loop
        If dLen = 0 Then dLen = 1 ' coincident nodes: direction 0,0 gives the node itself
        Dim a As dPT3d = nodes(i - 1)
        Dim b As dPT3d = nodes(i)
        Dim ux As Double = (b.X - a.X) / dLen
        Dim uy As Double = (b.Y - a.Y) / dLen
        Dim d As Double = dChn - dStart
        Return New dPT3d(a.X + d * ux + dOffset * uy, a.Y + d * uy - dOffset * ux, a.Z + (b.Z - a.Z) * d / dLen)
    End Function

    Public Function CalcTotalLength(ByVal nodes As List(Of dPT3d), Optional ByVal bClosed As Boolean = False) As Double
        Dim dLen As Double = 0
        For i As Integer = 1 To nodes.Count - 1
            dLen += GetDist(nodes(i - 1).X, nodes(i - 1).Y, nodes(i).X, nodes(i).Y)
        Next
        If bClosed And nodes.Count > 1 Then dLen += GetDist(nodes(nodes.Count - 1).X, nodes(nodes.Count - 1).Y, nodes(0).X, nodes(0).Y)
        Return dLen
    End Function

    Public Function FindClosestNode(ByVal nodes As List(Of dPT3d), ByVal pt As dPT3d) As dPT3d
        Dim best As dPT3d = Nothing
        Dim dBest As Double = Double.MaxValue
        For Each n As dPT3d In nodes
            Dim d As Double = GetDist(n.X, n.Y, pt.X, pt.Y)
            If d < dBest Then dBest = d : best = n
        Next
        Return best
    End Function
#End Region

#Region "Areas and extents"
    ''' <summary>Area enclosed by the nodes, open or closed ring (always positive).</summary>
    Public Function CalcTotalArea(ByVal nodes As List(Of dPT3d)) As Double
        Dim dSum As Double = 0
        For i As Integer = 0 To nodes.Count - 1
            Dim j As Integer = (i + 1) Mod nodes.Count
            dSum += nodes(i).X * nodes(j).Y - nodes(j).X * nodes(i).Y
        Next
        Return Math.Abs(dSum / 2)
    End Function

    ''' <summary>New corner points: pLL the smallest X, Y, Z, pUR the largest.</summary>
    Public Function GetNodeListRectangle(ByVal nodes As List(Of dPT3d)) As dRECT3d
        Dim r As New dRECT3d(New dPT3d(Double.MaxValue, Double.MaxValue, Double.MaxValue), New dPT3d(Double.MinValue, Double.MinValue, Double.MinValue))
        For Each n As dPT3d In nodes
            r.pLL.X = Math.Min(r.pLL.X, n.X) : r.pLL.Y = Math.Min(r.pLL.Y, n.Y) : r.pLL.Z = Math.Min(r.pLL.Z, n.Z)
            r.pUR.X = Math.Max(r.pUR.X, n.X) : r.pUR.Y = Math.Max(r.pUR.Y, n.Y) : r.pUR.Z = Math.Max(r.pUR.Z, n.Z)
        Next
        Return r
    End Function

    Public Function is_between(ByVal pt As dPT3d, ByVal pLL As dPT3d, ByVal pUR As dPT3d) As Boolean
        Return pt.X >= pLL.X And pt.X <= pUR.X And pt.Y >= pLL.Y And pt.Y <= pUR.Y
    End Function

    ''' <summary>Ray crossing test; the ring may be open or closed.</summary>
    Public Function PointInActualPolygon(ByVal pt As dPT3d, ByVal nodes As List(Of dPT3d)) As Boolean
        Dim bIn As Boolean = False
        Dim j As Integer = nodes.Count - 1
        For i As Integer = 0 To nodes.Count - 1
            If (nodes(i).Y > pt.Y) <> (nodes(j).Y > pt.Y) AndAlso _
               pt.X < nodes(i).X + (pt.Y - nodes(i).Y) * (nodes(j).X - nodes(i).X) / (nodes(j).Y - nodes(i).Y) Then bIn = Not bIn
            j = i
        Next
        Return bIn
    End Function

    ''' <summary>
    ''' The _FOID record of the polygon holding pt, or "". Index file lines are "file,x1,y1,x2,y2"
    ''' as in the map index.inx: file (beside the index) holds job-file records, one per line, each
    ''' with _FOID and a POLYGON _GEOM; x1,y1,x2,y2 are two opposite corners of their extent.
    ''' </summary>
    Public Function PointInPolygonGroup(ByVal sIndexFile As String, ByVal pt As dPT3d) As String
        If pt Is Nothing Then Return ""
        Dim sFolder As String = sIndexFile.Substring(0, sIndexFile.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        For Each sEntry As String In System.IO.File.ReadAllLines(sIndexFile)
            Dim v() As String = sEntry.Split(","c)
            If v.Length < 5 Then Continue For
            Dim x1 As Double = Val(v(1)), y1 As Double = Val(v(2)), x2 As Double = Val(v(3)), y2 As Double = Val(v(4))
            If pt.X < Math.Min(x1, x2) Or pt.X > Math.Max(x1, x2) Or pt.Y < Math.Min(y1, y2) Or pt.Y > Math.Max(y1, y2) Then Continue For
            Dim sFile As String = sFolder & v(0).Trim
            If Not System.IO.File.Exists(sFile) Then Continue For
            For Each sRecord As String In System.IO.File.ReadAllLines(sFile)
                Dim iGeom As Integer = sRecord.IndexOf("_GEOM:""")
                If iGeom < 0 Then Continue For
                Dim nodes As New List(Of dPT3d)
                WKTtoPTS(sRecord.Substring(iGeom + 7).Split(""""c)(0), nodes)
                If PointInActualPolygon(pt, nodes) Then Return sRecord
            Next
        Next
        Return ""
    End Function

    ''' <summary>Centre of the nodes' extent.</summary>
    Public Function PolyCentre(ByVal nodes As List(Of dPT3d)) As dPT3d
        Dim r As dRECT3d = GetNodeListRectangle(nodes)
        Return New dPT3d((r.pLL.X + r.pUR.X) / 2, (r.pLL.Y + r.pUR.Y) / 2, (r.pLL.Z + r.pUR.Z) / 2)
    End Function
#End Region

#Region "WKT"
    Private Function WKTnode(ByVal p As dPT3d) As String
        Return p.X.ToString("0.000", CultureInfo.InvariantCulture) & " " & p.Y.ToString("0.000", CultureInfo.InvariantCulture) & " " & p.Z.ToString("0.000", CultureInfo.InvariantCulture)
    End Function

    Public Function PTtoWKT(ByVal pt As dPT3d) As String
        Return "POINT(" & WKTnode(pt) & ")"
    End Function

    ''' <summary>A POLYGON ring is closed with the first node when it is not closed already.</summary>
    Public Function PolyLinetoWKT(ByVal nodes As List(Of dPT3d), ByVal bPolygon As Boolean) As String
        Dim s As New List(Of String)
        For Each n As dPT3d In nodes
            s.Add(WKTnode(n))
        Next
        If Not bPolygon Then Return "LINESTRING(" & String.Join(",", s) & ")"
        If s.Count > 0 AndAlso s(s.Count - 1) <> s(0) Then s.Add(s(0))
        Return "POLYGON((" & String.Join(",", s) & "))"
    End Function

    ''' <summary>Clears pts, adds every node of the WKT (Z 0 when absent) and returns the count.</summary>
    Public Function WKTtoPTS(ByVal sWKT As String, ByVal pts As List(Of dPT3d)) As Integer
        pts.Clear()
        Dim i As Integer = sWKT.IndexOf("(")
        If i < 0 Then Return 0
        For Each sNode As String In sWKT.Substring(i).Replace("(", "").Replace(")", "").Split(","c)
            Dim v() As String = sNode.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim x, y, z As Double
            If v.Length < 2 OrElse Not Double.TryParse(v(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) _
               OrElse Not Double.TryParse(v(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then Continue For
            If v.Length > 2 Then Double.TryParse(v(2), NumberStyles.Float, CultureInfo.InvariantCulture, z)
            pts.Add(New dPT3d(x, y, z))
        Next
        Return pts.Count
    End Function

    ''' <summary>The first node of the WKT, or Nothing when it has none.</summary>
    Public Function WKTtoPT(ByVal sWKT As String) As dPT3d
        Dim pts As New List(Of dPT3d)
        If WKTtoPTS(sWKT, pts) = 0 Then Return Nothing
        Return pts(0)
    End Function
#End Region

#Region "Geometry operations"
    ''' <summary>Crossing of segments a1-a2 and b1-b2, into ptOut (Z taken along a).</summary>
    Public Function real_intersect(ByVal a1 As dPT3d, ByVal a2 As dPT3d, ByVal b1 As dPT3d, ByVal b2 As dPT3d, ByRef ptOut As dPT3d) As Boolean
        Dim d As Double = (a2.X - a1.X) * (b2.Y - b1.Y) - (a2.Y - a1.Y) * (b2.X - b1.X)
        If d = 0 Then Return False
        Dim t As Double = ((b1.X - a1.X) * (b2.Y - b1.Y) - (b1.Y - a1.Y) * (b2.X - b1.X)) / d
        Dim u As Double = ((b1.X - a1.X) * (a2.Y - a1.Y) - (b1.Y - a1.Y) * (a2.X - a1.X)) / d
        If t < 0 Or t > 1 Or u < 0 Or u > 1 Then Return False
        ptOut.X = a1.X + t * (a2.X - a1.X)
        ptOut.Y = a1.Y + t * (a2.Y - a1.Y)
        ptOut.Z = a1.Z + t * (a2.Z - a1.Z)
        Return True
    End Function

    Private Sub UnitVector(ByVal a As dPT3d, ByVal b As dPT3d, ByRef ux As Double, ByRef uy As Double)
        Dim d As Double = GetDist(a.X, a.Y, b.X, b.Y)
        ux = 0 : uy = 0
        If d > 0 Then ux = (b.X - a.X) / d : uy = (b.Y - a.Y) / d
    End Sub

    ''' <summary>
    ''' Fills outList (cleared first) with the line dOffset to the right (negative: left), corners
    ''' mitred. False for fewer than two nodes.
    ''' </summary>
    Public Function ApplyOffset(ByVal nodes As List(Of dPT3d), ByVal dOffset As Double, ByVal outList As List(Of dPT3d)) As Boolean
        outList.Clear()
        If nodes.Count < 2 Then Return False
        Dim iLast As Integer = nodes.Count - 1
        For i As Integer = 0 To iLast
            Dim u1x, u1y, u2x, u2y As Double
            UnitVector(nodes(Math.Max(i - 1, 0)), nodes(Math.Max(i, 1)), u1x, u1y)
            UnitVector(nodes(Math.Min(i, iLast - 1)), nodes(Math.Min(i + 1, iLast)), u2x, u2y)
            ' the mitre (n1 + n2) / (1 + cos turn) meets both offset segments; a full reversal keeps n2
            Dim k As Double = 1 + u1x * u2x + u1y * u2y
            Dim mx As Double = u2y, my As Double = -u2x
            If k > 0.000001 Then mx = (u1y + u2y) / k : my = -(u1x + u2x) / k
            outList.Add(New dPT3d(nodes(i).X + dOffset * mx, nodes(i).Y + dOffset * my, nodes(i).Z))
        Next
        Return True
    End Function

    ''' <summary>
    ''' A closed ring through four points N, E, S, W of a centre (the crown spread): quarter
    ''' ellipses, 8 steps each, with the radii of the two points they join.
    ''' </summary>
    Public Function GenerateSmoothedEllipse(ByVal pts As List(Of dPT3d)) As List(Of dPT3d)
        Dim cx As Double = pts(0).X
        Dim cy As Double = pts(1).Y
        Dim lst As New List(Of dPT3d)
        For i As Integer = 0 To 31
            Dim a As Double = i * Math.PI / 16
            Dim rx As Double = If(Math.Sin(a) >= 0, pts(1).X - cx, cx - pts(3).X)
            Dim ry As Double = If(Math.Cos(a) >= 0, pts(0).Y - cy, cy - pts(2).Y)
            lst.Add(New dPT3d(cx + rx * Math.Sin(a), cy + ry * Math.Cos(a), 0))
        Next
        lst.Add(lst(0))
        Return lst
    End Function

    ''' <summary>
    ''' GRIDLINES: iRows x iCols cells of dSpacing as one LINESTRING that runs along every row and
    ''' then every column. The first node is the origin and the first to second node the base line
    ''' (north for a point). The base line runs up the grid: 0 grid centred on the origin,
    ''' 1 base line up the middle, 2 base line as the left edge; 3 base line as the bottom edge,
    ''' grid on its left. "" when the geometry has no node.
    ''' </summary>
    Public Function ConvertGeomtoGrid(ByVal sGEOM As String, ByVal iRows As Integer, ByVal iCols As Integer, ByVal dSpacing As Double, ByVal iBaseLineOption As Integer) As String
        Dim pts As New List(Of dPT3d)
        If WKTtoPTS(sGEOM, pts) = 0 Or iRows < 1 Or iCols < 1 Or dSpacing <= 0 Then Return ""
        Dim o As dPT3d = pts(0)
        Dim dBrg As Double = 0
        If pts.Count > 1 Then dBrg = GetBearing(o.X, o.Y, pts(1).X, pts(1).Y)
        Dim brgUp As Double = dBrg, brgAcross As Double = dBrg + Math.PI / 2
        If iBaseLineOption = 3 Then brgAcross = dBrg : brgUp = dBrg - Math.PI / 2
        Dim W As Double = iCols * dSpacing, H As Double = iRows * dSpacing
        Dim x0 As Double = 0, y0 As Double = 0
        If iBaseLineOption = 0 Or iBaseLineOption = 1 Then x0 = -W / 2
        If iBaseLineOption = 0 Then y0 = -H / 2
        Dim xy As New List(Of dPT)
        For r As Integer = 0 To iRows
            Dim y As Double = y0 + r * dSpacing
            Dim xA As Double = If(r Mod 2 = 0, x0, x0 + W)
            xy.Add(New dPT(xA, y)) : xy.Add(New dPT(2 * x0 + W - xA, y))
        Next
        ' the rows end at the top, on the right when iRows is even; the columns start there
        For c As Integer = 0 To iCols
            Dim x As Double = If(iRows Mod 2 = 0, x0 + W - c * dSpacing, x0 + c * dSpacing)
            Dim yA As Double = If(c Mod 2 = 0, y0 + H, y0)
            If c > 0 Then xy.Add(New dPT(x, yA))
            xy.Add(New dPT(x, 2 * y0 + H - yA))
        Next
        Dim grid As New List(Of dPT3d)
        For Each p As dPT In xy
            Dim gx, gy As Double
            BrgDistCalc2D(o.X, o.Y, brgAcross, p.X, gx, gy)
            BrgDistCalc2D(gx, gy, brgUp, p.Y, gx, gy)
            grid.Add(New dPT3d(gx, gy, o.Z))
        Next
        Return PolyLinetoWKT(grid, False)
    End Function

    ''' <summary>
    ''' GRIDCIRCLES: iRings circles of radius dSpacing, 2 x dSpacing ... round the first node, 36
    ''' steps each from north. One ring is a POLYGON; more are one LINESTRING, each ring joined to
    ''' the next along the north line. "" when the geometry has no node.
    ''' </summary>
    Public Function ConvertGeomtoGridCircles(ByVal sGEOM As String, ByVal iRings As Integer, ByVal dSpacing As Double) As String
        Dim pts As New List(Of dPT3d)
        If WKTtoPTS(sGEOM, pts) = 0 Or iRings < 1 Or dSpacing <= 0 Then Return ""
        Dim o As dPT3d = pts(0)
        Dim rings As New List(Of dPT3d)
        For r As Integer = 1 To iRings
            Dim iStart As Integer = rings.Count
            For a As Integer = 0 To 35
                Dim x, y As Double
                BrgDistCalc2D(o.X, o.Y, a * Math.PI / 18, r * dSpacing, x, y)
                rings.Add(New dPT3d(x, y, o.Z))
            Next
            rings.Add(rings(iStart))
        Next
        Return PolyLinetoWKT(rings, iRings = 1)
    End Function
#End Region

End Module
