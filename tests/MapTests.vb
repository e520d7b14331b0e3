Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports pelrito.pelritoRender

Public Class MapTests

    ' .GRP rules the map jobs' overlays don't reach: a blank line keeps its .LAY row, a snap that
    ' misses leaves the code as passed, and a missing file has no extents.
    <Fact>
    Public Sub VectorOverlayRowsMissAndMissingFile()
        Dim sGRP As String = Path.Combine(Path.GetTempPath(), "maptest.GRP")
        File.WriteAllLines(sGRP, {"AREA|Khaki|100 100,200 100,200 200,100 200|Park", "", "LINE|Red|100 300,300 300"})
        Dim r As New clsVectorRender
        Dim iCode As Integer = -100, iRow As Integer
        r.SnapVectorOverlay(sGRP, 250, 310, iCode, False)          ' 25 px at 1 m/px reaches 10 m
        Assert.Equal(1, iCode)
        r.GetSnappedNodeList(iRow)
        Assert.Equal(2, iRow)
        iCode = -100
        r.SnapVectorOverlay(sGRP, 1000, 1000, iCode, False)
        Assert.Equal(-100, iCode)
        Dim x1, y1, x2, y2 As Double
        Assert.False(clsVectorRender.GetOverlayExtents(sGRP & ".none", x1, y1, x2, y2))
        File.Delete(sGRP)
    End Sub

    ' Map engine pen beyond the map view's drag: a jitter of a pixel is still a tap on the world point
    ' under the pen, and a swipe from the left edge to the right half locks the screen unpanned.
    <Fact>
    Public Sub EngineTapJitterAndSwipe()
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
        e.MouseMove(241, 161, MouseButtons.Left, g)
        e.MouseUp(241, 161)
        Assert.Equal({1100.0, 2100.0}, clicks.ToArray)

        e.MouseDown(5, 300)
        e.MouseMove(300, 300, MouseButtons.Left, g)
        e.MouseUp(300, 300)
        Assert.Equal(1, iLocks)
        Assert.Equal("1000.000,2000.000", e.GetCentre)
    End Sub

End Class
