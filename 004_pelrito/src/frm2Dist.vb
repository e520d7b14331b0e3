''' <summary>
''' Finds where two circles cross in plan, each centred on a control point with a given distance as
''' its radius, and offers the result through a small always-on-top dialog. The host fills in the
''' points and distances through SetXYZ and SetDist, and the form raises eRequest with command
''' strings from its buttons. CalcIntersectOptionsFromDialogValues must succeed before
''' GetClosestMatch, since it fills dSoln1 and dSoln2, which start at the origin.
''' </summary>
Public Class frm2Dist


    Public Event eRequest(ByVal sMSG As String)

    Private dSoln1 As New pelritoMaths.dPT3d(0, 0, 0)
    Private dSoln2 As New pelritoMaths.dPT3d(0, 0, 0)

    ''' <summary>
    ''' Works in X and Y only and zeroes the result's Z. RefOpt is written only when it returns
    ''' True.
    ''' </summary>
    Private Function CalcIntersectOptions(ByVal RefPnt1 As pelritoMaths.dPT3d, ByVal dDist1 As Double, ByVal RefPnt2 As pelritoMaths.dPT3d, ByVal dDist2 As Double, ByRef RefOpt As pelritoMaths.dPT3d) As Boolean

        ' check for no solution first
        ' dChordLength as c, radii R and r, with
        ' c(R + r) >= cc,
        ' c(R - r) <= cc

        Dim a, b, c, A1, A2, cc As Double

        ' get chord length between 
        cc = pelritoMaths.GetDist(RefPnt1.X, RefPnt1.Y, RefPnt2.X, RefPnt2.Y)
        A1 = Math.Abs(dDist1) : A2 = Math.Abs(dDist2)
        ' These three tests are the triangle inequality: the circles are too far apart, or one
        ' lies inside the other. Touching circles pass.
        If cc > (A1 + A2) Then Return False
        If A1 > (A2 + cc) Then Return False
        If A2 > (cc + A1) Then Return False

        ' Half-angle formula with semiperimeter s. For cc=5, A1=3, A2=4: s=6, the crossing angle a
        ' is 90° and b, the angle at RefPnt2, is about 36.87°. A zero distance or coincident
        ' control points would divide by zero, so those return False.
        If cc = 0 Or A1 = 0 Or A2 = 0 Then Return False
        Dim s As Double = (cc + A1 + A2) / 2
        ' cos(a/2) = sqrt(s(s-cc)/(A1·A2)), so a is the angle opposite the chord, at the crossing
        ' itself.
        Dim p As Double = Math.Sqrt((s * (s - cc)) / (A1 * A2))
        a = 2 * Math.Acos(p)
        ' The same form gives b, the angle opposite A1, which sits at RefPnt2.
        p = Math.Sqrt((s * (s - A1)) / (cc * A2))
        b = 2 * Math.Acos(p)
        ' acos(-cos(x)) is π - x for x in 0..π, so c is the third triangle angle, at RefPnt1.
        c = Math.Acos(-Math.Cos(a + b))

        ' get bearing in 

        Dim ang As Double = pelritoMaths.GetBearing(RefPnt2.X, RefPnt2.Y, RefPnt1.X, RefPnt1.Y)
        ' Turning by b from the bearing toward RefPnt1 and stepping A2 out lands on a crossing.
        ' Swapping the points turns the same way from the other end, giving the crossing on the
        ' other side of the chord.
        ang -= b

        Dim xx, yy As Double
        pelritoMaths.BrgDistCalc2D(RefPnt2.X, RefPnt2.Y, ang, A2, xx, yy)

        RefOpt.X = xx : RefOpt.Y = yy : RefOpt.Z = 0

        Return True

    End Function

    Public Function GetClosestMatch(ByVal X As Double, ByVal Y As Double) As pelritoMaths.dPT3d
        ' Returns the nearer candidate, with dSoln2 winning a tie, and enables the create-point
        ' button.
        Dim d1 As Double = pelritoMaths.GetDist(X, Y, dSoln1.X, dSoln1.Y)
        Dim d2 As Double = pelritoMaths.GetDist(X, Y, dSoln2.X, dSoln2.Y)
        btnCreatePt.Enabled = True

        If d1 < d2 Then Return dSoln1
        Return dSoln2

    End Function

    Public Function CalcIntersectOptionsFromDialogValues() As Boolean
        Dim d1, d2 As Double

        ' Reads back the "X,Y" text that SetXYZ wrote, with Z forced to 0.
        Dim A As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, lblXYZ1.Text, ","), pelritoUtils.getCSVFieldN(1, lblXYZ1.Text, ","), 0)
        Dim B As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, lblXYZ2.Text, ","), pelritoUtils.getCSVFieldN(1, lblXYZ2.Text, ","), 0)


        d1 = pelritoUtils.ToDouble(btnD1.Text)
        d2 = pelritoUtils.ToDouble(btnD2.Text)

        ' The tests are symmetric in the two distances, so both calls succeed or both fail.
        If Not CalcIntersectOptions(A, d1, B, d2, dSoln1) Then Return False
        If Not CalcIntersectOptions(B, d2, A, d1, dSoln2) Then Return False

        Return True

    End Function

    Private Sub UpdateSummary()
        Dim A As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, lblXYZ1.Text, ","), pelritoUtils.getCSVFieldN(1, lblXYZ1.Text, ","), 0)
        Dim B As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, lblXYZ2.Text, ","), pelritoUtils.getCSVFieldN(1, lblXYZ2.Text, ","), 0)
        ' Refreshed only when point 2 is set, so point 1 should be set first.
        lblSummary.Text = "Dist between Control Points:" + pelritoMaths.GetDist(A.X, A.Y, B.X, B.Y).ToString("0.0") + "m"
    End Sub

    Public Sub SetXYZ(ByVal iLabel As Integer, ByVal X As Double, ByVal Y As Double)
        ' Invariant culture keeps the period as the decimal sign, leaving the comma free to split
        ' X from Y.
        Dim s As String = X.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture) + "," + Y.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture)
        If iLabel = 1 Then lblXYZ1.Text = s
        If iLabel = 2 Then
            lblXYZ2.Text = s
            UpdateSummary()
        End If
    End Sub

    Public Sub SetDist(ByVal iLabel As String, ByVal sDist As String)
        ' Values other than 1 and 2 do nothing.
        If iLabel = 1 Then btnD1.Text = sDist
        If iLabel = 2 Then btnD2.Text = sDist
    End Sub

    Private Sub frm2Dist_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' TopMost keeps the dialog above the host window.
        Me.Height = btnCreate.Top + btnCreate.Height + 50
        Me.Width = btnCreatePt.Left + btnCreatePt.Width + 40
        Me.TopMost = True

    End Sub

    Public Sub myReset()

        ' The empty text and "<XYZ>" placeholder are what btnCreate_Click treats as missing input.
        btnD1.Text = "" : btnD2.Text = ""
        lblXYZ1.Text = "<XYZ>" : lblXYZ2.Text = "<XYZ>"
        btnCreatePt.Enabled = False

    End Sub

    Private Sub btnD1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnD1.Click
        RaiseEvent eRequest("SIP Distance 1")
    End Sub

    Private Sub btnD2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnD2.Click
        RaiseEvent eRequest("SIP Distance 2")
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click

        ' The checks only test that inputs exist, not that the circles cross.
        If btnD1.Text = "" Then MessageBox.Show("No Dist1") : Exit Sub
        If btnD2.Text = "" Then MessageBox.Show("No Dist2") : Exit Sub
        If lblXYZ1.Text.StartsWith("<") Then MessageBox.Show("No Control 1") : Exit Sub
        If lblXYZ2.Text.StartsWith("<") Then MessageBox.Show("No Control 2") : Exit Sub

        RaiseEvent eRequest("SHOWCIRCLES")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        RaiseEvent eRequest("CANCEL")
        ' Hidden rather than closed, so entered values remain until myReset.
        Me.Hide()
    End Sub

    Private Sub lblXYZ2_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblXYZ2.ParentChanged

    End Sub

    Private Sub lblSummary_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSummary.ParentChanged

    End Sub

    Private Sub btnCreatePt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreatePt.Click
        RaiseEvent eRequest("CREATEPT")
        Me.Hide()
    End Sub
End Class
