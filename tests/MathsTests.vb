Imports Xunit
Imports pelrito

Public Class MathsTests

    ''' <summary>
    ''' Reads the values in x,y pairs and sets every Z to 0, so Pts(0, 0, 10, 0) gives the two
    ''' points (0,0,0) and (10,0,0).
    ''' </summary>
    Private Shared Function Pts(ParamArray xy() As Double) As List(Of pelritoMaths.dPT3d)
        Dim l As New List(Of pelritoMaths.dPT3d)
        For i As Integer = 0 To xy.Length - 1 Step 2
            l.Add(New pelritoMaths.dPT3d(xy(i), xy(i + 1), 0))
        Next
        Return l
    End Function

    <Fact>
    Public Sub WktRoundTrips()
        Dim p As New pelritoMaths.dPT3d(412345.5, 287654.25, 12.125)
        ' Each coordinate is written with three decimals, so 287654.25 comes out as 287654.250.
        Assert.Equal("POINT(412345.500 287654.250 12.125)", pelritoMaths.PTtoWKT(p))
        Dim back As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(p.asWKT)
        Assert.Equal(12.125, back.Z)
        ' A point given with only two values reads back with Z as 0, while an empty string or an
        ' empty POINT yields Nothing rather than a point.
        Assert.Equal(0, pelritoMaths.WKTtoPT("POINT(1 2)").Z)
        Assert.Null(pelritoMaths.WKTtoPT(""))
        Assert.Null(pelritoMaths.WKTtoPT("POINT()"))

        Dim line As String = pelritoMaths.PolyLinetoWKT(Pts(0, 0, 10, 0, 10, 10), False)
        Assert.Equal("LINESTRING(0.000 0.000 0.000,10.000 0.000 0.000,10.000 10.000 0.000)", line)
        Dim l As New List(Of pelritoMaths.dPT3d) From {New pelritoMaths.dPT3d(9, 9, 9)}
        ' WKTtoPTS returns the count and replaces the list's contents. If it appended to the
        ' seeded (9,9,9), l(2) would be (10,0) with Y 0, not 10.
        Assert.Equal(3, pelritoMaths.WKTtoPTS(line, l))
        Assert.Equal(10, l(2).Y)
        ' With the origin cut out, the string constructor reads the first remaining triple,
        ' (10,0,0).
        Assert.Equal(10, New pelritoMaths.dPT3d(line.Replace("LINESTRING(0.000 0.000 0.000,", "LINESTRING(")).X)
        Assert.Equal(0, pelritoMaths.WKTtoPTS("LINESTRING()", l))

        ' an open ring is closed once; reading and writing it again changes nothing
        Dim poly As String = pelritoMaths.PolyLinetoWKT(Pts(0, 0, 10, 0, 10, 10), True)
        ' Closing a polygon repeats the first node at the end, so three nodes become four.
        Assert.Equal("POLYGON((0.000 0.000 0.000,10.000 0.000 0.000,10.000 10.000 0.000,0.000 0.000 0.000))", poly)
        Assert.Equal(4, pelritoMaths.WKTtoPTS(poly, l))
        ' The ring read back is already closed, so writing it again adds no fifth node.
        Assert.Equal(poly, pelritoMaths.PolyLinetoWKT(l, True))
    End Sub

    <Fact>
    Public Sub DistanceAndBearing()
        ' dx 3 and dy 4 give 5. In 3D, 3, 4 and 12 give 13.
        Assert.Equal(5, pelritoMaths.GetDist(1, 1, 4, 5), 9)
        Assert.Equal(13, pelritoMaths.GetDist3d(0, 0, 0, 3, 4, 12), 9)
        ' Bearings run clockwise from north (+Y) in radians, so due east is π/2. North-west (-1,1)
        ' comes out as 1.75π, not -π/4, so results stay in 0 to 2π.
        Assert.Equal(Math.PI / 2, pelritoMaths.GetBearing(0, 0, 10, 0), 9)
        Assert.Equal(Math.PI * 1.75, pelritoMaths.GetBearing(0, 0, -1, 1), 9)
        Assert.Equal(Math.PI, pelritoMaths.asRads(180), 9)

        Dim x, y As Double
        ' At 30° the east shift is 10·sin 30° = 5, giving X 105, and Y gains 10·cos 30°.
        ' GetBearing on the result recovers the 30°.
        pelritoMaths.BrgDistCalc2D(100, 200, pelritoMaths.asRads(30), 10, x, y)
        Assert.Equal(105, x, 9)
        Assert.Equal(200 + 10 * Math.Cos(Math.PI / 6), y, 9)
        Assert.Equal(pelritoMaths.asRads(30), pelritoMaths.GetBearing(100, 200, x, y), 9)
        ' screen pixels: north is up, so Y falls
        pelritoMaths.pixBrgDistCalc2D(50, 50, 0, 20, x, y)
        Assert.Equal(30, y, 9)

        ' From (9,8), node (10,10) is about 2.24 away, against 8.06 to (10,0) and 12.04 to (0,0),
        ' so the last node is returned.
        Dim n As pelritoMaths.dPT3d = pelritoMaths.FindClosestNode(Pts(0, 0, 10, 0, 10, 10), New pelritoMaths.dPT3d(9, 8, 0))
        Assert.Equal(10, n.Y)
    End Sub

    <Fact>
    Public Sub ChainageAndOffsetOnBentLineAndBack()
        Dim line As List(Of pelritoMaths.dPT3d) = Pts(0, 0, 10, 0, 10, 10)
        ' Only the end node has a height, so Z is interpolated along the second leg.
        line(2).Z = 5
        Dim chn, off As Double
        ' left of the first leg is negative
        Assert.True(pelritoMaths.CalcChainageDownLine(line, New pelritoMaths.dPT3d(4, 2, 0), chn, off))
        Assert.Equal(4, chn, 9)
        Assert.Equal(-2, off, 9)
        ' right of the second leg (heading north) is east
        Assert.True(pelritoMaths.CalcChainageDownLine(line, New pelritoMaths.dPT3d(13, 6, 0), chn, off))
        Assert.Equal(16, chn, 9)
        Assert.Equal(3, off, 9)
        ' CalcXYDownLine inverts the pair. Z comes from 6 of the leg's 10 units toward 5, which
        ' gives 3.
        Dim back As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(line, chn, off)
        Assert.Equal(13, back.X, 9)
        Assert.Equal(6, back.Y, 9)
        Assert.Equal(3, back.Z, 9)
        ' the ends run on: beyond the last node the chainage passes the length
        Assert.True(pelritoMaths.CalcChainageDownLine(line, New pelritoMaths.dPT3d(10, 14, 0), chn, off))
        Assert.Equal(24, chn, 9)
        ' A negative chainage extends the first leg backwards to (-4,0).
        Assert.Equal(-4, pelritoMaths.CalcXYDownLine(line, -4).X, 9)
        ' a node's own chainage
        pelritoMaths.CalcChainageDownLine(line, line(1), chn, off)
        Assert.Equal(10, chn, 9)
        ' A single-node line has no leg, so the call returns False.
        Assert.False(pelritoMaths.CalcChainageDownLine(Pts(3, 3), line(1), chn, off))

        Dim across As Double
        ' Against the segment (0,0)–(10,0), the point (-3,5) lies 3 before its start and 5 to its
        ' left, so both values come out negative.
        pelritoMaths.CalcChainageBetween2points(New pelritoMaths.dPT3d(-3, 5, 0), line(0), line(1), chn, across)
        Assert.Equal(-3, chn, 9)
        Assert.Equal(-5, across, 9)
    End Sub

    <Fact>
    Public Sub AreaLengthAndExtent()
        Dim sq As List(Of pelritoMaths.dPT3d) = Pts(0, 0, 0, 10, 10, 10, 10, 0)
        ' Area is 100 in either winding order, and a repeated closing node is not counted twice.
        Assert.Equal(100, pelritoMaths.CalcTotalArea(sq), 9)
        sq.Reverse()
        Assert.Equal(100, pelritoMaths.CalcTotalArea(sq), 9)
        sq.Add(sq(0))
        Assert.Equal(100, pelritoMaths.CalcTotalArea(sq), 9)
        ' The closed ring measures four sides of 10. Open, the three nodes make two legs (20).
        ' Passing True adds the closing leg of 10·√2 ≈ 14.142.
        Assert.Equal(40, pelritoMaths.CalcTotalLength(sq), 9)
        Assert.Equal(20, pelritoMaths.CalcTotalLength(Pts(0, 0, 0, 10, 10, 10)), 9)
        Assert.Equal(34.142135624, pelritoMaths.CalcTotalLength(Pts(0, 0, 0, 10, 10, 10), True), 6)

        Dim nodes As List(Of pelritoMaths.dPT3d) = Pts(5, -2, 1, 7, 3, 4)
        ' For these nodes pLL is (1,-2) and pUR is (5,7).
        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(nodes)
        r.pLL.X -= 1
        Assert.Equal(0, r.pLL.X)
        ' Moving the corner left nodes(1) at X 1, so the corners are fresh points.
        Assert.Equal(1, nodes(1).X) ' the corners are new points, the nodes stay
        Assert.Equal(7, r.pUR.Y)
        ' is_between includes the edges: Y 7 equals pUR.Y and passes, while 7.1 fails.
        Assert.True(pelritoMaths.is_between(New pelritoMaths.dPT3d(0, 7, 0), r.pLL, r.pUR))
        Assert.False(pelritoMaths.is_between(New pelritoMaths.dPT3d(0, 7.1, 0), r.pLL, r.pUR))
        ' The result (10,5) is the middle of the extent. The triangle's centroid would be (20/3,
        ' 20/3).
        Dim c As pelritoMaths.dPT3d = pelritoMaths.PolyCentre(Pts(0, 0, 0, 10, 20, 10))
        Assert.Equal(10, c.X)
        Assert.Equal(5, c.Y)

        ' crown spread N 3, E 2, S 1, W 4 round (100,200): a closed ring through all four
        Dim crown As List(Of pelritoMaths.dPT3d) = pelritoMaths.GenerateSmoothedEllipse(Pts(100, 203, 102, 200, 100, 199, 96, 200))
        Assert.Equal(33, crown.Count)
        Assert.Same(crown(0), crown(32))
        Assert.Equal(203, crown(0).Y, 9)
        Assert.Equal(102, crown(8).X, 9)
        Assert.Equal(199, crown(16).Y, 9)
        Assert.Equal(96, crown(24).X, 9)
        Assert.True(crown.TrueForAll(Function(p) p.X >= 96 - 0.000001 And p.X <= 102.000001 And p.Y >= 199 - 0.000001 And p.Y <= 203.000001))
    End Sub

    <Fact>
    Public Sub PointInPolygon()
        ' a U shape: the notch (5,8) is outside
        Dim u As List(Of pelritoMaths.dPT3d) = Pts(0, 0, 10, 0, 10, 10, 7, 10, 7, 4, 3, 4, 3, 10, 0, 10)
        Assert.True(pelritoMaths.PointInActualPolygon(New pelritoMaths.dPT3d(8, 8, 0), u))
        Assert.False(pelritoMaths.PointInActualPolygon(New pelritoMaths.dPT3d(5, 8, 0), u))
        Assert.True(pelritoMaths.PointInActualPolygon(New pelritoMaths.dPT3d(5, 2, 0), u))
        Assert.False(pelritoMaths.PointInActualPolygon(New pelritoMaths.dPT3d(11, 2, 0), u))

        ' A fresh folder name on each run keeps runs apart, and the Finally block removes it.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mathstest" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Try
            ' Each record carries its class, an id and its shape as WKT in _GEOM.
            IO.File.WriteAllLines(IO.Path.Combine(dir, "A.TXT"), {
                "{_CLASS:""PostCode"",_FOID:""AB1 1AA"",_GEOM:""POLYGON((0 0,10 0,10 10,0 10,0 0))""},",
                "{_CLASS:""PostCode"",_FOID:""AB1 2BB"",_GEOM:""POLYGON((10 0,20 0,20 10,10 10,10 0))""},"})
            ' The index lists the data file A.TXT followed by four numbers. PointInPolygonGroup
            ' reaches the records through this index.
            IO.File.WriteAllLines(IO.Path.Combine(dir, "index.inx"), {"A.TXT,0,10,20,0"})
            Dim sIndex As String = IO.Path.Combine(dir, "index.inx")
            ' (15,5) falls in the second square, so that record's text comes back. A point outside
            ' every polygon, or a Nothing point, gives an empty string.
            Dim sRec As String = pelritoMaths.PointInPolygonGroup(sIndex, New pelritoMaths.dPT3d(15, 5, 0))
            Assert.Contains("AB1 2BB", sRec)
            Assert.Equal("", pelritoMaths.PointInPolygonGroup(sIndex, New pelritoMaths.dPT3d(25, 5, 0)))
            Assert.Equal("", pelritoMaths.PointInPolygonGroup(sIndex, pelritoMaths.WKTtoPT("")))
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OffsetAndIntersection()
        Dim line As List(Of pelritoMaths.dPT3d) = Pts(0, 0, 10, 0, 10, 10)
        Dim outList As New List(Of pelritoMaths.dPT3d)
        ' A positive offset goes right of travel, which is south on the first leg. The corner is
        ' carried out to where both shifted legs meet, at (12,-2).
        Assert.True(pelritoMaths.ApplyOffset(line, 2, outList))
        Assert.Equal("LINESTRING(0.000 -2.000 0.000,12.000 -2.000 0.000,12.000 10.000 0.000)", pelritoMaths.PolyLinetoWKT(outList, False))
        ' the output list is refilled, not appended to
        Assert.True(pelritoMaths.ApplyOffset(line, -2, outList))
        Assert.Equal("LINESTRING(0.000 2.000 0.000,8.000 2.000 0.000,8.000 10.000 0.000)", pelritoMaths.PolyLinetoWKT(outList, False))
        Assert.False(pelritoMaths.ApplyOffset(Pts(1, 1), 2, outList))

        Dim ptX As New pelritoMaths.dPT3d()
        ' The crossing line runs from y -5 to 5, so it meets y 0 halfway, at X 5.
        Assert.True(pelritoMaths.real_intersect(line(0), line(1), New pelritoMaths.dPT3d(4, -5, 0), New pelritoMaths.dPT3d(6, 5, 0), ptX))
        Assert.Equal(5, ptX.X, 9)
        Assert.Equal(0, ptX.Y, 9)
        ' the lines cross at (12,0), beyond the first segment
        Assert.False(pelritoMaths.real_intersect(line(0), line(1), New pelritoMaths.dPT3d(12, -5, 0), New pelritoMaths.dPT3d(12, 5, 0), ptX))
        ' Parallel segments give False.
        Assert.False(pelritoMaths.real_intersect(line(0), line(1), New pelritoMaths.dPT3d(0, 1, 0), New pelritoMaths.dPT3d(10, 1, 0), ptX))
    End Sub

    <Fact>
    Public Sub GridExpansion()
        Dim l As New List(Of pelritoMaths.dPT3d)
        ' 2 x 2 cells of 10 from a point, base line (north) as the left edge
        Dim sGrid As String = pelritoMaths.ConvertGeomtoGrid("POINT(100 200 3)", 2, 2, 10, 2)
        Assert.StartsWith("LINESTRING(100.000 200.000 3.000,120.000 200.000 3.000,120.000 210.000 3.000,100.000 210.000 3.000,100.000 220.000 3.000,120.000 220.000 3.000,120.000 200.000 3.000,110.000 200.000", sGrid)
        ' The whole grid is drawn as one 11-node line string.
        Assert.Equal(11, pelritoMaths.WKTtoPTS(sGrid, l))
        Assert.Equal(100, l(10).X, 6)
        Assert.Equal(220, l(9).Y, 6)
        ' centred on the point
        pelritoMaths.WKTtoPTS(pelritoMaths.ConvertGeomtoGrid("POINT(100 200 0)", 2, 4, 10, 0), l)
        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(l)
        Assert.Equal(80, r.pLL.X, 6)
        Assert.Equal(190, r.pLL.Y, 6)
        Assert.Equal(120, r.pUR.X, 6)
        ' base line heading east as the bottom edge: the grid lies north of it
        pelritoMaths.WKTtoPTS(pelritoMaths.ConvertGeomtoGrid("LINESTRING(0 0,50 0)", 3, 1, 10, 3), l)
        r = pelritoMaths.GetNodeListRectangle(l)
        Assert.Equal(0, r.pLL.Y, 6)
        Assert.Equal(10, r.pUR.X, 6)
        Assert.Equal(30, r.pUR.Y, 6)
        Assert.Equal("", pelritoMaths.ConvertGeomtoGrid("", 2, 2, 10, 0))

        ' The ring starts due north at radius 5 and has 37 nodes, 36 segments plus the closing
        ' node. All nodes lie 5 from the centre.
        Dim sRing As String = pelritoMaths.ConvertGeomtoGridCircles("POINT(100 200 0)", 1, 5)
        Assert.StartsWith("POLYGON((100.000 205.000 0.000,", sRing)
        Assert.Equal(37, pelritoMaths.WKTtoPTS(sRing, l))
        Assert.True(l.TrueForAll(Function(p) Math.Abs(pelritoMaths.GetDist(100, 200, p.X, p.Y) - 5) < 0.001))
        ' Two rings give 74 nodes, and the second ring's radius is 2 × 5 = 10.
        Assert.Equal(74, pelritoMaths.WKTtoPTS(pelritoMaths.ConvertGeomtoGridCircles("POINT(100 200 0)", 2, 5), l))
        Assert.Equal(10, pelritoMaths.GetDist(100, 200, l(73).X, l(73).Y), 3)
        Assert.Equal("", pelritoMaths.ConvertGeomtoGridCircles("LINESTRING()", 2, 5))
    End Sub

End Class
