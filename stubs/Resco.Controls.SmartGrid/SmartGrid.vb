' Stand-in for Resco.Controls.SmartGrid.SmartGrid (Resco SmartGrid for .NET CF): an owner-drawn list grid.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace Resco.Controls.SmartGrid

    Public Class SmartGrid
        Inherits Control

        Public Event CustomizeCell As EventHandler(Of CustomizeCellEventArgs)
        Public Event SelectionChanged As EventHandler
        Public Event Scroll As EventHandler

        Private _active As Integer = -1
        Private _selColumn As Integer = 0
        Private _top As Integer = 0
        Private _down As Point
        Private _dragY As Integer
        Private _dragging As Boolean
        Private _barDrag As Boolean

        Public Sub New()
            Rows = New RowCollection(Me)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
            DoubleBuffered = True
        End Sub

        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Columns As New Collection(Of Column)
        Public ReadOnly Property Styles As New Collection(Of Style)

        Public Property RowHeight As Integer = 20
        Public Property ColumnHeadersVisible As Boolean = True
        Public Property ColumnHeaderHeight As Integer
        Public Property HeaderFont As Font
        Public Property HeaderBackColor As Color = SystemColors.Control
        Public Property HeaderForeColor As Color = SystemColors.ControlText
        Public Property HeaderVistaStyle As Boolean
        Public Property BackgroundColor As Color = Color.Empty
        Public Property AlternatingBackColor As Color = Color.Empty
        Public Property AlternatingForeColor As Color = Color.Empty
        Public Property SelectionBackColor As Color = SystemColors.Highlight
        Public Property SelectionForeColor As Color = SystemColors.HighlightText
        Public Property GridLines As Boolean = True
        Public Property GridLineColor As Color = Color.LightGray
        Public Property FullRowSelect As Boolean
        Public Property Border As Boolean = True
        Public Property BorderStyle As BorderStyle = BorderStyle.FixedSingle
        Public Property ScrollBars As ScrollBars = ScrollBars.Vertical
        ''' <summary>Width of the vertical scroll bar; 0 shows none.</summary>
        Public Property ScrollWidth As Integer = 12
        Public Property TouchScrolling As Boolean = True
        ''' <summary>Pixels a press must move before it scrolls instead of tapping.</summary>
        Public Property TouchSensitivity As Integer = 5
        ' Accepted from the designers, not used here.
        Public Property ScrollHeight As Integer
        Public Property ScrollVFullPage As Boolean
        Public Property KeyNavigation As Boolean
        Public Property FreeSpaceWidth As Integer

        Public Shadows Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal value As Boolean)
                MyBase.DoubleBuffered = value
            End Set
        End Property

        ''' <summary>Selected row, -1 for none. A change raises SelectionChanged.</summary>
        Public Property ActiveRowIndex As Integer
            Get
                Return _active
            End Get
            Set(ByVal value As Integer)
                If value < -1 OrElse value >= Rows.Count Then value = -1
                If value = _active Then Return
                _active = value
                Invalidate()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>First row drawn. A change raises Scroll.</summary>
        Public Property TopmostRowIndex As Integer
            Get
                Return _top
            End Get
            Set(ByVal value As Integer)
                value = Math.Max(0, Math.Min(value, Rows.Count - 1))
                If value = _top Then Return
                _top = value
                Invalidate()
                RaiseEvent Scroll(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The cell of the active row in the column last tapped.</summary>
        Public ReadOnly Property SelectedCell As Cell
            Get
                If _active < 0 Then Return New Cell(Nothing, -1, _selColumn, "", 0, False)
                Return MakeCell(_active, _selColumn)
            End Get
        End Property

        Public Function GetCellAtPoint(ByVal pt As Point) As Cell
            Dim r As Integer = RowAt(pt.Y), c As Integer = ColumnAt(pt.X)
            If r < 0 OrElse c < 0 Then Return Nothing
            Return MakeCell(r, c)
        End Function

        Friend Sub RowsChanged()
            If _active >= Rows.Count Then _active = Rows.Count - 1
            If _top >= Rows.Count Then _top = Math.Max(0, Rows.Count - 1)
            Invalidate()
        End Sub

        Private Function MakeCell(ByVal r As Integer, ByVal c As Integer) As Cell
            Dim row As Row = Rows(r)
            Return New Cell(row, r, c, row(c), row.Height, False)
        End Function

        Private ReadOnly Property HeaderHeight As Integer
            Get
                If Not ColumnHeadersVisible Then Return 0
                If ColumnHeaderHeight > 0 Then Return ColumnHeaderHeight
                Return If(HeaderFont, Font).Height + 6
            End Get
        End Property

        Private Function VisibleHeight(ByVal fromRow As Integer) As Integer
            Dim h As Integer = 0
            For i As Integer = Math.Max(fromRow, 0) To Rows.Count - 1
                h += Math.Max(Rows(i).Height, 0)
            Next
            Return h
        End Function

        Private ReadOnly Property BarShown As Boolean
            Get
                Return ScrollWidth > 0 AndAlso (ScrollBars And ScrollBars.Vertical) <> 0 AndAlso
                    VisibleHeight(0) > ClientSize.Height - HeaderHeight
            End Get
        End Property

        ''' <summary>Highest top row that still fills the grid.</summary>
        Private Function MaxTop() As Integer
            Dim room As Integer = ClientSize.Height - HeaderHeight, i As Integer = Rows.Count - 1
            Do While i > 0
                room -= Rows(i).Height
                If room < 0 Then Return i + 1
                i -= 1
            Loop
            Return 0
        End Function

        Private Function RowAt(ByVal y As Integer) As Integer
            Dim yy As Integer = HeaderHeight
            If y < yy Then Return -1
            For i As Integer = _top To Rows.Count - 1
                Dim h As Integer = Rows(i).Height
                If h > 0 AndAlso y < yy + h Then Return i
                yy += Math.Max(h, 0)
            Next
            Return -1
        End Function

        Private Function ColumnAt(ByVal x As Integer) As Integer
            Dim xx As Integer = 0
            For c As Integer = 0 To Columns.Count - 1
                xx += Columns(c).Width
                If x < xx Then Return c
            Next
            Return -1
        End Function

        ''' <summary>Moves the top row by n shown rows (negative: up), within MaxTop.</summary>
        Private Function StepTop(ByVal n As Integer) As Boolean
            Dim t As Integer = _top, lim As Integer = MaxTop()
            Do While n <> 0
                Dim s As Integer = Math.Sign(n), i As Integer = t + s
                Do While i >= 0 AndAlso i < Rows.Count AndAlso Rows(i).Height <= 0
                    i += s
                Loop
                If i < 0 OrElse i >= Rows.Count OrElse (s > 0 AndAlso i > lim) Then Exit Do
                t = i
                n -= s
            Loop
            If t = _top Then Return False
            TopmostRowIndex = t
            Return True
        End Function

        ''' <summary>Scroll bar press or drag: the top row follows the pointer in proportion.</summary>
        Private Sub ScrollToBar(ByVal y As Integer)
            Dim track As Integer = ClientSize.Height - HeaderHeight
            Dim want As Integer = CInt(VisibleHeight(0) * Math.Max(0, y - HeaderHeight) / Math.Max(track, 1)) - track \ 2
            Dim acc As Integer = 0, t As Integer = 0
            Do While t < Rows.Count - 1 AndAlso acc + Math.Max(Rows(t).Height, 0) <= want
                acc += Math.Max(Rows(t).Height, 0)
                t += 1
            Loop
            TopmostRowIndex = Math.Min(t, MaxTop())
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            _down = e.Location
            _dragY = e.Y
            _dragging = False
            _barDrag = BarShown AndAlso e.X >= ClientSize.Width - ScrollWidth
            If _barDrag Then ScrollToBar(e.Y)
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If e.Button <> MouseButtons.Left Then Return
            If _barDrag Then ScrollToBar(e.Y) : Return
            If Not TouchScrolling Then Return
            If Not _dragging AndAlso Math.Abs(e.Y - _down.Y) > TouchSensitivity Then _dragging = True
            If Not _dragging Then Return
            ' Dragging up by a row's height moves the list one row on.
            Dim h As Integer = Math.Max(RowHeight, 1)
            Do While Math.Abs(_dragY - e.Y) >= h
                Dim s As Integer = Math.Sign(_dragY - e.Y)
                If Not StepTop(s) Then _dragY = e.Y : Exit Do
                _dragY -= s * h
            Loop
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            StepTop(-3 * Math.Sign(e.Delta))
        End Sub

        ''' <summary>A tap on a row selects it before Click; drags, bar presses and taps off the rows raise no Click.</summary>
        Private Function TapSelects() As Boolean
            If _dragging OrElse _barDrag Then Return False
            Dim r As Integer = RowAt(_down.Y)
            If r < 0 Then Return False
            _selColumn = Math.Max(ColumnAt(_down.X), 0)
            ActiveRowIndex = r
            Invalidate()
            Return True
        End Function

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            If TapSelects() Then MyBase.OnClick(e)
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            If TapSelects() Then MyBase.OnDoubleClick(e)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim w As Integer = ClientSize.Width, ht As Integer = ClientSize.Height
            g.Clear(If(BackgroundColor.IsEmpty, BackColor, BackgroundColor))
            Dim y As Integer = HeaderHeight
            If y > 0 Then
                Dim x As Integer = 0
                For c As Integer = 0 To Columns.Count - 1
                    Dim col As Column = Columns(c)
                    Dim cell As New Cell(Nothing, -1, c, col.HeaderText, y, True)
                    If col.CustomizeCells Then RaiseEvent CustomizeCell(Me, New CustomizeCellEventArgs(cell))
                    Dim rc As New Rectangle(x, 0, col.Width, y)
                    If HeaderVistaStyle Then
                        Using b As New LinearGradientBrush(New Rectangle(0, 0, 1, y), ControlPaint.Light(HeaderBackColor), HeaderBackColor, LinearGradientMode.Vertical)
                            g.FillRectangle(b, rc)
                        End Using
                    Else
                        Using b As New SolidBrush(HeaderBackColor)
                            g.FillRectangle(b, rc)
                        End Using
                    End If
                    DrawText(g, cell, rc, If(cell.Style.Font, If(HeaderFont, Font)), HeaderForeColor)
                    x += col.Width
                Next
            End If
            ' Alternate colours go by shown rows, counted from the first row.
            Dim shown As Integer = 0
            For i As Integer = 0 To Math.Min(_top, Rows.Count) - 1
                If Rows(i).Height > 0 Then shown += 1
            Next
            For i As Integer = _top To Rows.Count - 1
                If y >= ht Then Exit For
                Dim row As Row = Rows(i)
                Dim h As Integer = row.Height
                If h <= 0 Then Continue For
                Dim alt As Boolean = shown Mod 2 = 1
                Dim x As Integer = 0
                For c As Integer = 0 To Columns.Count - 1
                    Dim col As Column = Columns(c)
                    Dim cell As Cell = MakeCell(i, c)
                    If col.CustomizeCells Then RaiseEvent CustomizeCell(Me, New CustomizeCellEventArgs(cell))
                    Dim st As Style = If(cell.Style, New Style)
                    Dim sel As Boolean = i = _active AndAlso (FullRowSelect OrElse c = _selColumn)
                    Dim back As Color = If(sel, SelectionBackColor, If(Not st.BackColor.IsEmpty, st.BackColor, If(alt AndAlso Not AlternatingBackColor.IsEmpty, AlternatingBackColor, BackColor)))
                    Dim fore As Color = If(sel, SelectionForeColor, If(Not st.ForeColor.IsEmpty, st.ForeColor, If(alt AndAlso Not AlternatingForeColor.IsEmpty, AlternatingForeColor, ForeColor)))
                    Dim rc As New Rectangle(x, y, col.Width, h)
                    Using b As New SolidBrush(back)
                        g.FillRectangle(b, rc)
                    End Using
                    If cell.Image IsNot Nothing Then g.DrawImage(cell.Image, rc)
                    DrawText(g, cell, rc, If(st.Font, Font), fore)
                    If GridLines Then
                        Using p As New Pen(GridLineColor)
                            g.DrawLine(p, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1)
                            If col.GridLine Then g.DrawLine(p, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1)
                        End Using
                    End If
                    x += col.Width
                Next
                shown += 1
                y += h
            Next
            If BarShown Then
                Dim track As New Rectangle(w - ScrollWidth, HeaderHeight, ScrollWidth, ht - HeaderHeight)
                Dim total As Integer = VisibleHeight(0)
                Dim above As Integer = total - VisibleHeight(_top)
                g.FillRectangle(Brushes.Gainsboro, track)
                Dim th As Integer = Math.Max(8, CInt(track.Height * track.Height / total))
                g.FillRectangle(Brushes.Gray, track.X + 1, track.Y + CInt(track.Height * above / total), ScrollWidth - 2, Math.Min(th, track.Height))
            End If
            If Border AndAlso BorderStyle = BorderStyle.FixedSingle Then
                g.DrawRectangle(Pens.Black, 0, 0, w - 1, ht - 1)
            ElseIf Border AndAlso BorderStyle = BorderStyle.Fixed3D Then
                ControlPaint.DrawBorder3D(g, ClientRectangle, Border3DStyle.Sunken)
            End If
            MyBase.OnPaint(e)
        End Sub

        Private Shared Sub DrawText(ByVal g As Graphics, ByVal cell As Cell, ByVal rc As Rectangle, ByVal f As Font, ByVal fore As Color)
            Using sf As New StringFormat, b As New SolidBrush(fore)
                If cell.Style IsNot Nothing AndAlso cell.Style.TextAlignment = Alignment.Center Then sf.Alignment = StringAlignment.Center
                If cell.Header OrElse sf.Alignment = StringAlignment.Center Then sf.LineAlignment = StringAlignment.Center
                g.DrawString(cell.Text, f, b, New RectangleF(rc.X + 2, rc.Y + 1, rc.Width - 4, rc.Height - 2), sf)
            End Using
        End Sub
    End Class

End Namespace
