Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports pelrito.pelritoRender

Public Class MapTests

    ' .GRP overlay: drawn at the bitmap centre (Y up), RoadSide fills only ROAD areas, extents span
    ' every feature, a snap gives the .LAY row (blank lines keep their row), the whole feature or
    ' just the nearest segment, and a miss leaves the code as passed.
    <Fact>
    Public Sub VectorOverlayDrawExtentsAndSnap()
        Dim sGRP As String = Path.Combine(Path.GetTempPath(), "maptest.GRP")
        File.WriteAllLines(sGRP, {"AREA|Khaki|100 100,200 100,200 200,100 200|Park", "", "LINE|Red|100 300,300 300", "ROAD|Blue|0 0,50 0,50 50,0 50"})
        Dim r As New clsVectorRender
        Dim bmp As New Bitmap(200, 200)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
        End Using
        r.DrawVectorOverlay(bmp, sGRP, 200, 250, 2.5, True)
        Assert.Equal(Color.Khaki.ToArgb, bmp.GetPixel(65, 155).ToArgb)   ' world (112.5, 112.5)
        Assert.Equal(Color.Red.ToArgb, bmp.GetPixel(100, 80).ToArgb)     ' (200, 300)
        Assert.Equal(Color.White.ToArgb, bmp.GetPixel(100, 90).ToArgb)
        r.SetRoadFillOnly(True)
        r.DrawVectorOverlay(bmp, sGRP, 100, 100, 1, True)
        Assert.Equal(Color.White.ToArgb, bmp.GetPixel(150, 50).ToArgb)   ' the AREA is not filled
        Assert.Equal(Color.Khaki.ToArgb, bmp.GetPixel(65, 155).ToArgb)   ' nor the bitmap cleared
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(25, 175).ToArgb)

        Dim x1, y1, x2, y2 As Double
        Assert.True(clsVectorRender.GetOverlayExtents(sGRP, x1, y1, x2, y2))
        Assert.Equal({0.0, 300.0, 300.0, 0.0}, {x1, y1, x2, y2})
        Assert.False(clsVectorRender.GetOverlayExtents(sGRP & ".none", x1, y1, x2, y2))

        Dim iCode As Integer = -100, iRow As Integer
        r.SnapVectorOverlay(sGRP, 250, 310, iCode, False)          ' 25 px at 1 m/px reaches 10 m
        Assert.Equal(1, iCode)
        Assert.Equal(2, r.GetSnappedNodeList(iRow).Count)
        Assert.Equal(2, iRow)
        iCode = 0
        r.SnapVectorOverlay(sGRP, 195, 150, iCode, True)
        Dim seg As List(Of dPoint) = r.GetSnappedNodeList(iRow)
        Assert.Equal(0, iRow)
        Assert.Equal({200.0, 100.0, 200.0, 200.0}, {seg(0).dX, seg(0).dY, seg(1).dX, seg(1).dY})
        r.SnapVectorOverlay(sGRP, 150, 195, iCode, False)
        Assert.Equal(4, r.GetSnappedNodeList(iRow).Count)
        iCode = -100
        r.SnapVectorOverlay(sGRP, 1000, 1000, iCode, False)
        Assert.Equal(-100, iCode)
        File.Delete(sGRP)
    End Sub

    ' Map engine pen: a tap reports the world point under it, a drag moves the centre against the
    ' pen, and a swipe from the left edge to the right half locks the screen without panning.
    <Fact>
    Public Sub EngineTapDragAndSwipe()
        Dim e As New pelritoMapEngine
        Dim clicks As New List(Of Double)
        Dim iLocks As Integer = 0
        AddHandler e.eMapClick, Sub(x As Double, y As Double, b As Boolean) clicks.AddRange({x, y})
        AddHandler e.eLockScreen, Sub() iLocks += 1
        e.Resize(400, 400)
        e.Zoom("1000,2000,5")                                     ' 2.5 m/px
        e.bEnable = True
        Dim g As Graphics = Graphics.FromImage(New Bitmap(400, 400))

        e.MouseDown(240, 160)
        e.MouseMove(241, 161, MouseButtons.Left, g)              ' a jitter is no drag
        e.MouseUp(241, 161)
        Assert.Equal({1100.0, 2100.0}, clicks.ToArray)

        e.MouseDown(200, 200)
        e.MouseMove(240, 220, MouseButtons.Left, g)
        e.MouseUp(240, 220)
        Assert.Equal("900.000,2050.000", e.GetCentre)
        Assert.Equal(2, clicks.Count)

        e.MouseDown(5, 300)
        e.MouseMove(300, 300, MouseButtons.Left, g)
        e.MouseUp(300, 300)
        Assert.Equal(1, iLocks)
        Assert.Equal("900.000,2050.000", e.GetCentre)
    End Sub

    ' Without coredll the constant-alpha blend still draws: 80 of 255 red over white.
    <Fact>
    Public Sub AlphaBlendDrawsWithoutNativeCall()
        Dim bmp As New Bitmap(20, 20)
        Dim src As New Bitmap(20, 20)
        Using gs As Graphics = Graphics.FromImage(src)
            gs.Clear(Color.Red)
        End Using
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            pelrito.PlatformAPI.Imaging.AlphaBlend.DrawAlpha(g, src, 80, 0, 0)
        End Using
        Assert.Equal(Color.FromArgb(255, 175, 175).ToArgb, bmp.GetPixel(10, 10).ToArgb)
    End Sub

End Class
