' Stands in for the camera apps the photo entry control starts (pelritoCameraApp.exe and, on a PC,
' pelritoTabletCameraApp, pelritoWifiCameraApp, pelritoMultiCameraApp): it leaves the photo where
' the control polls for it. The photo is the file named in CAMERA_PHOTO, else a picture it draws.
Imports System.IO
Imports pelrito

Module pelritoCameraApp
    Sub Main()
        Dim sFolder As String = pelritoUtils.GetTempFolder()
        If pelritoUtils.isPC() And pelritoUtils.isELTARELMobile And pelritoUtils.GetConfigSetting("FORCEMYDOCSPHOTOS") = "True" Then
            sFolder = pelritoUtils.GetMyDocsFolder() & "\daldarix\temp"
        End If
        Dim sPreview As String = sFolder & "\pelritoPreview.jpg"
        ' The multi-photo camera leaves pelritoPreview1.JPG and then the photo count in the preview name.
        Dim bMulti As Boolean = Path.GetFileName(Application.ExecutablePath).ToLower.Contains("multi")
        Dim sPhoto As String = If(bMulti, sFolder & "\pelritoPreview1.JPG", sPreview)

        Dim sGiven As String = Environment.GetEnvironmentVariable("CAMERA_PHOTO")
        If sGiven <> "" AndAlso File.Exists(sGiven) Then
            File.Copy(sGiven, sPhoto, True)
        Else
            Using bmp As New Bitmap(640, 480), g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.SteelBlue)
                For i As Integer = 0 To 640 Step 40
                    g.DrawLine(Pens.LightBlue, i, 0, 640 - i, 480)
                Next
                g.DrawString(Now.ToString("yyyy-MM-dd HH:mm:ss"), New Font("Arial", 28), Brushes.White, 20, 200)
                Using fs As New FileStream(sPhoto, FileMode.Create)
                    bmp.Save(fs, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
        End If
        If bMulti Then pelritoUtils.WriteCompleteFile(sPreview, "1")
    End Sub
End Module
