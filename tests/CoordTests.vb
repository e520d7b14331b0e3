Imports System.IO

Public Class CoordTests

    ' Grids 2 and 3 are plain transverse Mercator; grid 1 adds the shifts of the binary file.
    <Fact>
    Public Sub GridCoordinatesAndRefusals()
        ' The same e, n and z receive every conversion, so each pair of assertions reads the
        ' values of the call just before it.
        Dim e, n, z As Double
        Dim c As New UKCoordSys()
        Assert.True(c.SetCoordSystem(3, ""))
        Assert.True(c.LatLngAltToENZ(53.5, -8, 0, e, n, z))
        Assert.Equal(600000.0, e, 3)
        Assert.Equal(750000.0, n, 3)
        Assert.True(c.SetCoordSystem(2, ""))
        Assert.True(c.LatLngAltToENZ(53.5, -8, 0, e, n, z))
        Assert.Equal(200049.209, e, 3)
        Assert.Equal(249976.519, n, 3)

        ' Every 6-byte record holds east and north shifts in mm around +100 m / -60 m.
        Dim sFile As String = Path.GetTempFileName()
        Dim e0, n0 As Double
        ' The file is written twice: all-zero shifts give the baseline e0, n0, then 1000 mm east
        ' and 2000 mm north must move the result by exactly 1 m and 2 m.
        For Each shift As Short() In {New Short() {0, 0}, New Short() {1000, 2000}}
            Using w As New BinaryWriter(File.Create(sFile))
                ' "0 To 141 * 80" is inclusive, so 11281 records of three Shorts are written, the
                ' third always 0.
                For i As Integer = 0 To 141 * 80
                    w.Write(shift(0)) : w.Write(shift(1)) : w.Write(CShort(0))
                Next
            End Using
            Dim g As New UKCoordSys()
            Assert.True(g.SetCoordSystem(1, sFile))
            Assert.True(g.LatLngAltToENZ(52, -2, 0, e, n, z))
            If shift(0) = 0 Then
                Assert.Equal(400100.0, e, 3)
                e0 = e : n0 = n
            Else
                Assert.Equal(e0 + 1, e, 3)
                Assert.Equal(n0 + 2, n, 3)
            End If
        Next
        File.Delete(sFile)

        Dim bad As New UKCoordSys()
        ' The result of choosing grid 7 is not checked; only the failed conversion after it is
        ' required.
        bad.SetCoordSystem(7, "")
        Assert.False(bad.LatLngAltToENZ(53.5, -8, 0, e, n, z))
        ' sFile was deleted just above, so grid 1 must refuse a missing shift file.
        Assert.False(New UKCoordSys().SetCoordSystem(1, sFile))
    End Sub

End Class
