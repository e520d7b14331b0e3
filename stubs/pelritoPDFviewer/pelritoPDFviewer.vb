' Stands in for pelritoPDFviewer.exe, started by View PDF: it lists the documents in the folder named
' by Temp\PDFinstruction.txt, shows the one picked (the text of a text file, else its name and
' size) and on closing writes Temp\PDFread.txt with the documents read, which k-mobile appends
' to the "PDF QA" field.
Imports System.IO
Imports pelrito

Module pelritoPDFviewer
    Sub Main()
        Dim sTemp As String = pelritoUtils.GetTempFolder()
        Dim sFolder As String = pelritoUtils.ReadCompleteFile(sTemp & "\PDFinstruction.txt").Trim()
        Dim lstRead As New List(Of String)
        Dim frm As New Form With {.Text = "PDF Viewer - " & Path.GetFileName(sFolder.Replace("\", "/")), .Width = 800, .Height = 600}
        Dim lst As New ListBox With {.Dock = DockStyle.Left, .Width = 220}
        Dim txt As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
        Dim btn As New Button With {.Dock = DockStyle.Bottom, .Text = "Done"}
        frm.Controls.AddRange({txt, lst, btn})
        If Directory.Exists(sFolder) Then
            For Each s As String In Directory.GetFiles(sFolder)
                lst.Items.Add(Path.GetFileName(s))
            Next
        End If
        AddHandler lst.SelectedIndexChanged, Sub(s, e)
                                                 Dim sName As String = CStr(lst.SelectedItem)
                                                 Dim sDoc As String = sFolder & "\" & sName
                                                 If sName.ToLower.EndsWith(".txt") Then
                                                     txt.Text = File.ReadAllText(sDoc)
                                                 Else
                                                     txt.Text = sName & Environment.NewLine & New FileInfo(sDoc).Length & " bytes"
                                                 End If
                                                 If Not lstRead.Contains(sName) Then lstRead.Add(sName)
                                             End Sub
        AddHandler btn.Click, Sub(s, e) frm.Close()
        If lst.Items.Count > 0 Then lst.SelectedIndex = 0
        Application.Run(frm)
        If lstRead.Count > 0 Then
            pelritoUtils.WriteCompleteFile(sTemp & "\PDFread.txt", "Read " & String.Join(", ", lstRead) & " " & pelritoUtils.StandardDate(Now, True))
        End If
    End Sub
End Module
