' Stands in for pelritoSync.exe, started by the Sync menu: it posts every Outbox file to the tracker
' server (TRACKERSERVER), a .lnk entry standing for the job file it names, removes what the server
' answered ACK: for, marks a sent job .syncd (its .unsyncd count cleared), counts any other answer
' as failed and then writes Temp\SyncFinished.mrk, which k-mobile waits for.
Imports System.IO
Imports System.Net
Imports pelrito

Module pelritoSync
    Sub Main()
        Dim sServer As String = pelritoUtils.GetConfigSetting("TRACKERSERVER").TrimEnd("/"c)
        Dim sQuery As String = "/Tracker/kmobileSync?sCompany=" & Uri.EscapeDataString(pelritoUtils.GetConfigSetting("COMPANY")) & _
            "&sUser=" & Uri.EscapeDataString(pelritoUtils.GetConfigSetting("USERNAME")) & "&sFile="
        Dim iSent As Integer = 0, iFailed As Integer = 0
        For Each sFile As String In Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder() & "\Outbox", "*", SearchOption.AllDirectories)
            Dim sSend As String = sFile
            If sFile.ToLower.EndsWith(".lnk") Then sSend = pelritoUtils.ReadCompleteFile(sFile).Trim()
            Try
                Using wc As New WebClient
                    Dim b() As Byte = wc.UploadData(sServer & sQuery & Uri.EscapeDataString(Path.GetFileName(sSend)), File.ReadAllBytes(sSend))
                    If Not Text.Encoding.UTF8.GetString(b).StartsWith("ACK:") Then Throw New WebException("not received")
                End Using
                If sSend <> sFile Then
                    File.Delete(Path.ChangeExtension(sSend, ".unsyncd"))
                    pelritoUtils.WriteCompleteFile(Path.ChangeExtension(sSend, ".syncd"), Now.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
                File.Delete(sFile)
                iSent += 1
            Catch
                iFailed += 1
            End Try
        Next
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\SyncFinished.mrk", "Sent:" & iSent & " Failed:" & iFailed)
    End Sub
End Module
