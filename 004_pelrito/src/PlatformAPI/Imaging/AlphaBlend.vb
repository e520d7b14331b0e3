' Draws a bitmap onto a target Graphics at a given position with a constant opacity by handing
' device contexts for both surfaces to the native alpha-blend routines in DrawingAPI. DrawAlpha
' tries the coredll entry point and, if that call throws, redraws through GDI+ with a colour
' matrix. DrawAlpha32 uses the gdi32 entry point and no fallback. Both device contexts must be
' released before either Graphics is drawn with again or disposed.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Imaging

Namespace PlatformAPI.Imaging
    Public NotInheritable Class AlphaBlend
        Private Sub New()
        End Sub 'New

        Public Shared Sub DrawAlpha(ByVal gx As Graphics, ByVal image As Bitmap, ByVal transp As [Byte], ByVal x As Integer, ByVal y As Integer)
            Using memoryGraphics As Graphics = Graphics.FromImage(image)
                Dim hDC As IntPtr = gx.GetHdc()
                Dim hMemDC As IntPtr = memoryGraphics.GetHdc()
                Dim blend As New BlendFunction()
                blend.BlendOp = 0
                blend.BlendFlags = 0
                blend.SourceConstantAlpha = transp
                blend.AlphaFormat = 0
                Dim bNoNative As Boolean = False
                Try
                    DrawingAPI.AlphaBlend(hDC, x, y, image.Width, image.Height, hMemDC, 0, 0, image.Width, image.Height, blend)
                Catch ex As Exception
                    ' Any exception, such as the library or entry point being absent, selects the
                    ' GDI+ path below instead of propagating.
                    bNoNative = True
                End Try
                gx.ReleaseHdc(hDC)
                memoryGraphics.ReleaseHdc(hMemDC)
                ' Without coredll the same constant alpha is applied through a colour matrix.
                If bNoNative Then
                    Dim ia As New ImageAttributes()
                    ' Matrix33 scales each pixel's alpha, so a transp of 128 draws the image at
                    ' 128/255, about 50% opacity.
                    ia.SetColorMatrix(New ColorMatrix() With {.Matrix33 = transp / 255.0F})
                    gx.DrawImage(image, New Rectangle(x, y, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, ia)
                End If
            End Using
        End Sub 'DrawAlpha

        Public Shared Sub DrawAlpha32(ByVal gx As Graphics, ByVal image As Bitmap, ByVal transp As [Byte], ByVal x As Integer, ByVal y As Integer)
            Using memoryGraphics As Graphics = Graphics.FromImage(image)
                Dim hDC As IntPtr = gx.GetHdc()
                Dim hMemDC As IntPtr = memoryGraphics.GetHdc()
                Dim blend As New BlendFunction()
                blend.BlendOp = 0
                blend.BlendFlags = 0
                blend.SourceConstantAlpha = transp
                ' A value of 1 makes the blend also use the bitmap's per-pixel alpha, which
                ' Windows expects premultiplied.
                blend.AlphaFormat = 1
                DrawingAPI.GdiAlphaBlend(hDC, x, y, image.Width, image.Height, hMemDC, 0, 0, image.Width, image.Height, blend)
                gx.ReleaseHdc(hDC)
                memoryGraphics.ReleaseHdc(hMemDC)
            End Using
        End Sub 'DrawAlpha32
    End Class 'AlphaBlend
End Namespace
