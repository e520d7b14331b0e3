''' <summary>
''' Decides at each launch whether to raise an alert: a pending alert is sent again, and a third
''' launch within a minute starts a new one. Launch times are kept as lines in alert.cnt. A raised
''' alert's message is saved in alert.act, so later launches keep sending it until the alert form
''' deletes both files.
''' </summary>
Module modMain

    Private Function GenerateAlertMessage() As String
        Dim dLat As Double
        Dim dLng As Double
        Dim sLastll As String = pelritoUtils.GetConfigSetting("LASTLATLNG")
        dLat = pelritoUtils.getCSVFieldN(0, sLastll, ",")
        dLng = pelritoUtils.getCSVFieldN(1, sLastll, ",")

        ' The leading & follows the ? that the form adds. Coordinates use the invariant culture
        ' with six decimals, so 51.5 becomes 51.500000 with a dot in any locale.
        Return "&msgId=999&Company=" & Uri.EscapeDataString(pelritoUtils.GetConfigSetting("COMPANY")) _
                & "&Device=" & Uri.EscapeDataString(pelritoUtils.GetConfigSetting("DEVICE")) _
                & "&User=" & Uri.EscapeDataString(pelritoUtils.GetConfigSetting("USERNAME")) _
                & "&GPSDateTime=" & pelritoUtils.StandardURLDate(Date.Now) _
                & "&Lat=" & dLat.ToString("0.000000", Globalization.CultureInfo.InvariantCulture) _
                & "&Lng=" & dLng.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function CountNumberWithinActivationPeriod(ByVal sLines As List(Of String), ByVal iSecs As Integer)
        Dim iCount As Integer = 0
        For Each sLine As String In sLines
            ' A line counts when its age is under iSecs; a timestamp later than now has a negative
            ' age and is counted too.
            Dim d As Date = pelritoUtils.ToDate(sLine)
            If Date.Now.Subtract(d).TotalSeconds < iSecs Then
                iCount += 1
            End If
        Next

        Return iCount
    End Function

    Private Sub ActivateAlert(ByVal sAlertMsg As String)
        Dim f As New frmSendAlert
        f.Show()
        f.SendAlertMessage(sAlertMsg)
        ' Blocks until the form sets bAcked, checking every five seconds.
        Do Until f.bAcked
            pelritoUtils.pauseForSecs(5)
        Loop
        f.Close()
        f = Nothing

    End Sub

    Public Sub main()

        Dim sAlertPath As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act"
        Dim sCountPath As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.cnt"
        If IO.File.Exists(sAlertPath) Then
            Dim sAlertMsg As String = pelritoUtils.ReadCompleteFile(sAlertPath)
            ActivateAlert(sAlertMsg)
            Return
        End If
        Dim sLines As List(Of String) = pelritoUtils.ReadAllLines(sCountPath)
        If sLines.Count > 0 Then
            Dim i As Integer = CountNumberWithinActivationPeriod(sLines, 60)
            ' Example: launches at 0 s and 20 s leave two lines, and a launch at 40 s finds both
            ' within 60 seconds and raises the alert. With one recent line the launch is only
            ' recorded; with none, the stale file is deleted first.
            If i <= 0 Then
                IO.File.Delete(sCountPath)
            ElseIf i >= 2 Then
                Dim sAlertMsg As String = GenerateAlertMessage()
                pelritoUtils.WriteCompleteFile(sAlertPath, sAlertMsg)
                ActivateAlert(sAlertMsg)
                Return
            End If
        End If
        pelritoUtils.PlaySoundFile("GoodGPS.WAV")
        pelritoUtils.AppendToFile(sCountPath, pelritoUtils.StandardDate(Now, True))

    End Sub
End Module
