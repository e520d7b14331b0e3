' Stands in for pelritoSketch.exe, the sketchpad the sketch and markup entries start: a window that
' shows the picture it is given (first argument), or a blank page, to draw on with the mouse. Done
' saves the drawing over the picture and writes Temp\SketchMarker.txt, or with no picture leaves it
' as Temp\pelritoSketch.jpg; closing the window without Done, or a picture that cannot be read,
' writes Temp\SketchAbortMarker.txt. Run without a user, it draws the strokes of
' PELRITO_SKETCH_STROKES ("x,y x,y ...;x,y ..." in picture pixels) and saves them as Done does.
Imports System.IO
Imports pelrito

Module pelritoSketch
    Private _bmp As Bitmap

    Sub Main(ByVal args() As String)
        Dim sTemp As String = pelritoUtils.GetTempFolder()
        Dim sTarget As String = sTemp & "\pelritoSketch.jpg"
        Dim bDone As Boolean
        Try
            If args.Length > 0 Then
                sTarget = args(0).Trim(Chr(34))
                Using fs As New FileStream(sTarget, FileMode.Open, FileAccess.Read), img As Image = Image.FromStream(fs)
                    _bmp = New Bitmap(img)
                End Using
            Else
                _bmp = New Bitmap(640, 480)
                Using g As Graphics = Graphics.FromImage(_bmp)
                    g.Clear(Color.White)
                End Using
            End If
            Dim sStrokes As String = Environment.GetEnvironmentVariable("PELRITO_SKETCH_STROKES")
            If sStrokes <> "" Then
                For Each sStroke As String In sStrokes.Split(";"c)
                    Dim pts() As String = sStroke.Trim().Split(" "c)
                    For i As Integer = 1 To pts.Length - 1
                        DrawLine(ToPoint(pts(i - 1)), ToPoint(pts(i)))
                    Next
                Next
                bDone = True
            Else
                Dim frm As New Form With {.Text = "Sketch"}
                Dim pnl As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
                Dim pic As New PictureBox With {.Image = _bmp, .SizeMode = PictureBoxSizeMode.AutoSize}
                Dim btn As New Button With {.Dock = DockStyle.Bottom, .Text = "Done"}
                pnl.Controls.Add(pic)
                frm.Controls.AddRange({pnl, btn})
                frm.ClientSize = New Size(Math.Min(_bmp.Width, 800), Math.Min(_bmp.Height, 560) + btn.Height)
                Dim ptLast As Point
                AddHandler pic.MouseDown, Sub(s, e) ptLast = e.Location
                AddHandler pic.MouseMove, Sub(s, e)
                                              If e.Button <> MouseButtons.Left Then Return
                                              DrawLine(ptLast, e.Location)
                                              ptLast = e.Location
                                              pic.Invalidate()
                                          End Sub
                AddHandler btn.Click, Sub(s, e)
                                          bDone = True
                                          frm.Close()
                                      End Sub
                Application.Run(frm)
            End If
            If bDone Then
                Using fs As New FileStream(sTarget, FileMode.Create)
                    _bmp.Save(fs, Imaging.ImageFormat.Jpeg)
                End Using
                If args.Length > 0 Then pelritoUtils.WriteCompleteFile(sTemp & "\SketchMarker.txt", sTarget)
            End If
        Catch
            bDone = False
        End Try
        If Not bDone Then pelritoUtils.WriteCompleteFile(sTemp & "\SketchAbortMarker.txt", sTarget)
    End Sub

    Private Sub DrawLine(ByVal a As Point, ByVal b As Point)
        Using g As Graphics = Graphics.FromImage(_bmp), pen As New Pen(Color.Red, 3)
            g.DrawLine(pen, a, b)
        End Using
    End Sub

    Private Function ToPoint(ByVal sXY As String) As Point
        Dim s() As String = sXY.Split(","c)
        Return New Point(CInt(s(0)), CInt(s(1)))
    End Function
End Module
