' Stands in for the barcode scanner programs K-Scanner.exe (device) and K-Scanner64.exe (PC): it
' leaves the code in Temp\BarCodeScanner.TXT. The code is taken from K_SCANNER_CODE, else typed or
' scanned into its window and ended with Enter; closing the window leaves no code.
Imports pelrito

Module K_Scanner
    Sub Main(ByVal args() As String)
        Dim sCode As String = Environment.GetEnvironmentVariable("K_SCANNER_CODE")
        If sCode = "" Then
            Dim frm As New Form With {.Text = If(args.Length > 0, String.Join(" ", args).Trim(Chr(34)), "Scan")}
            Dim txt As New TextBox With {.Dock = DockStyle.Top}
            frm.Controls.Add(txt)
            AddHandler txt.KeyDown, Sub(s, e)
                                        If e.KeyCode = Keys.Enter Then sCode = txt.Text : frm.Close()
                                    End Sub
            Application.Run(frm)
        End If
        If sCode <> "" Then pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\BarCodeScanner.TXT", sCode)
    End Sub
End Module
