' Stands in for pelritoWMS.exe, started by Map Sync and live WMS with "x,y[,zoom][,layer]". For a
' layer (defined by <mapping>\<layer>.TXT) it makes the map picture of the area around x,y and
' indexes it in <mapping>\<layer>\index.inx, then tells the map to redraw through
' Temp\WMSRedraw.TXT ("REDRAW"; "DONE" when there is no layer to fetch).
Imports System.IO
Imports System.Globalization
Imports pelrito

Module pelritoWMS
    Sub Main(ByVal args() As String)
        Dim p() As String = String.Join(" ", args).Split(","c)
        Dim dX As Double = Val(p(0)), dY As Double = Val(p(1))
        Dim iLevel As Integer = 4
        If p.Length > 2 AndAlso IsNumeric(p(2)) Then iLevel = CInt(p(2)) + 1
        Dim sLayer As String = If(p.Length > 2 AndAlso Not IsNumeric(p(p.Length - 1)), p(p.Length - 1), "")
        Dim sAnswer As String = "DONE"
        Dim sDef As String = pelritoUtils.GetMyMappingMobileFolder() & "\" & sLayer & ".TXT"
        If sLayer <> "" AndAlso File.Exists(sDef) Then
            ' Metres per pixel of the map's standard levels 0 to 12.
            Dim dScales() As Double = {0.075, 0.125, 0.25, 0.5, 1, 2.5, 5, 12.5, 50, 100, 200, 400, 800}
            Dim dM As Double = dScales(Math.Max(0, Math.Min(12, iLevel))) * 500
            Dim sFolder As String = pelritoUtils.GetMyMappingMobileFolder() & "\" & sLayer
            Directory.CreateDirectory(sFolder)
            For Each sOld As String In Directory.GetFiles(sFolder, "wms*.jpg")
                File.Delete(sOld)
            Next
            Dim sTile As String = "wms" & Now.Ticks & ".jpg"
            Using bmp As New Bitmap(1000, 1000), g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Beige)
                For i As Integer = 0 To 1000 Step 100
                    g.DrawLine(Pens.Tan, i, 0, i, 1000)
                    g.DrawLine(Pens.Tan, 0, i, 1000, i)
                Next
                Dim sText As String = sLayer & Environment.NewLine & pelritoUtils.ReadCompleteFile(sDef).Trim() & Environment.NewLine & _
                    (dX - dM).ToString("0") & "," & (dY + dM).ToString("0") & " - " & (dX + dM).ToString("0") & "," & (dY - dM).ToString("0")
                g.DrawString(sText, New Font("Arial", 14), Brushes.SaddleBrown, New RectangleF(10, 10, 980, 980))
                Using fs As New FileStream(sFolder & "\" & sTile, FileMode.Create)
                    bmp.Save(fs, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            pelritoUtils.WriteCompleteFile(sFolder & "\index.inx", String.Join(",", {sTile, (dX - dM).ToString(ci), (dY + dM).ToString(ci), (dX + dM).ToString(ci), (dY - dM).ToString(ci), "0", "0"}))
            sAnswer = "REDRAW"
        End If
        ' Several requests run at once: "DONE" never overwrites a redraw not yet read.
        Dim sRedraw As String = pelritoUtils.GetTempFolder() & "\WMSRedraw.TXT"
        If sAnswer = "REDRAW" OrElse Not File.Exists(sRedraw) Then pelritoUtils.WriteCompleteFile(sRedraw, sAnswer)
    End Sub
End Module
