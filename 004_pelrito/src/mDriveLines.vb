''' <summary>
''' Shows a sortable list of drive-line instructions read from a job file and reports the picked
''' record's FOID to the host through events. LoadJob fills the list and stores the path in _sJFL,
''' which the Done button needs in order to reload. Selection changes and the Done action both pull
''' the FOID back out of the list text, after the "|".
''' </summary>
Public Class mDriveLines
    ''' <summary>
    ''' Path given to the last LoadJob call, kept even when that file is missing.
    ''' </summary>
    Private _sJFL As String

    Public event eSelectionChange(byval sFOID as String)

    Public event eMarkAsDone(sFOID as string)

    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click
        MarkAsDone()
        Dim iIndex As Integer = lstInstructions.SelectedIndex
        ' Reload after raising eMarkAsDone so the list reflects whatever the handler changed.
        LoadJob(_sJFL)
        ' Clamps the old index to the new count, so with 5 items at index 4 and 4 after reload,
        ' index 3 is selected; an empty list gives -1.
        lstInstructions.SelectedIndex = Math.Min(iIndex, lstInstructions.Items.Count - 1)
        ' Then moves on to the next instruction, if there is one.
        btnNext_Click(sender, e)
    End Sub

    Private Sub mDriveLines_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

    End Sub

    Public Sub LoadJob(ByVal sJFL As String)
        ' Cleared before the existence check, so a missing file leaves an empty list.
        lstInstructions.Items.Clear()
        _sJFL = sJFL
        If IO.File.Exists(sJFL) = False Then Exit Sub

        Dim JFL As List(Of String) = pelritoUtils.ReadAllLines(sJFL)
        Dim aLines As New List(Of String)
        Dim sClass As String
        Dim s As String
        For Each s In JFL
            'get class and feature area and instruction
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", s)
            If sClass = "DriveLine" Then
                Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", s)
                Dim sArea As String = pelritoUtils.ExtractJSONfield("Area", s)
                Dim sInstruction As String = pelritoUtils.ExtractJSONfield("Instruction", s)
                Dim sCapMode As String = pelritoUtils.ExtractJSONfield("CapMode", s)
                Dim sCapDate As String = pelritoUtils.ExtractJSONfield("CapDate", s)
                ' Only records with a CapMode are listed; the area leads the text, so the later
                ' sort groups by area.
                If sCapMode <> "" Then aLines.Add(sArea & "," & sInstruction & " " & sCapMode & " " & sCapDate & " |" & sFOID)
            End If
        Next

        aLines.Sort()
        Dim sL As String
        For Each sL In aLines
            lstInstructions.Items.Add(sL)
        Next

    End Sub

    Private Function GetSelectedFOID() As String
        Dim sFOID As String
        If lstInstructions.SelectedIndex < 0 Then Return ""
        Dim sSel As String = CStr(lstInstructions.Items(lstInstructions.SelectedIndex))
        'get foid from sel
        If sSel.Contains("|") = True Then
            'get foid
            sFOID = pelritoUtils.getCSVField(1, sSel, "|")
            Return sFOID
        End If

        Return ""
    End Function



    Private Sub MarkAsDone()
        Dim sFOID As String = GetSelectedFOID()
        RaiseEvent eMarkAsDone(sFOID)
    End Sub

    Private Sub lstInstructions_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstInstructions.SelectedIndexChanged
        Dim s As String = GetSelectedFOID()
        ' Also fires when code changes SelectedIndex, such as the Next, Previous and Done buttons.
        RaiseEvent eSelectionChange(s)
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        If lstInstructions.SelectedIndex < lstInstructions.Items.Count - 1 Then
            lstInstructions.SelectedIndex += 1
        End If
    End Sub

    Private Sub btnPrev_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrev.Click
        If lstInstructions.SelectedIndex > 0 Then
            lstInstructions.SelectedIndex -= 1
        End If
    End Sub

End Class
