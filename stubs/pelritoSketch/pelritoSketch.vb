' Stands in for pelritoSketch.exe, the sketchpad the sketch and markup entries start. Given a picture
' (first argument) it marks it up in place and writes Temp\SketchMarker.txt, or
' Temp\SketchAbortMarker.txt when the picture cannot be marked; with no argument it leaves a new
' sketch as Temp\pelritoSketch.jpg.
Imports System.IO
Imports pelrito

Module pelritoSketch
    Sub Main(ByVal args() As String)
        Dim sTemp As String = pelritoUtils.GetTempFolder()
        Dim sTarget As String = sTemp & "\pelritoSketch.jpg"
        Dim bmp As Bitmap
        Try
            If args.Length > 0 Then
                sTarget = args(0).Trim(Chr(34))
                Using fs As New FileStream(sTarget, FileMode.Open, FileAccess.Read), img As Image = Image.FromStream(fs)
                    bmp = New Bitmap(img)
                End Using
            Else
                bmp = New Bitmap(640, 480)
            End If
            Using g As Graphics = Graphics.FromImage(bmp), pen As New Pen(Color.Red, Math.Max(3, bmp.Width \ 100))
                If args.Length = 0 Then g.Clear(Color.White)
                g.DrawEllipse(pen, bmp.Width \ 4, bmp.Height \ 4, bmp.Width \ 2, bmp.Height \ 2)
                g.DrawString("Sketch " & Now.ToString("yyyy-MM-dd HH:mm"), New Font("Arial", Math.Max(10, bmp.Height \ 30)), Brushes.Red, 8, 8)
            End Using
            Using fs As New FileStream(sTarget, FileMode.Create)
                bmp.Save(fs, Imaging.ImageFormat.Jpeg)
            End Using
            bmp.Dispose()
            If args.Length > 0 Then pelritoUtils.WriteCompleteFile(sTemp & "\SketchMarker.txt", sTarget)
        Catch
            pelritoUtils.WriteCompleteFile(sTemp & "\SketchAbortMarker.txt", sTarget)
        End Try
    End Sub
End Module
