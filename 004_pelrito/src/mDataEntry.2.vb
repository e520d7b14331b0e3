' Reacts to values entered through the pelritoSIPControl input panel and reads and writes fields
' in the lstDataEntry grid. The grid alternates label rows and value rows, so most helpers walk
' the rows with a counter tested by isFieldValueRow and step two rows per field. When the panel
' completes a value, mySIP_eSIPcomplete runs special-case side effects, stores the value with
' SetGridField, fills follow-on fields from lookups, recounts section progress and then moves to
' the next visible field or hides the panel. Several helpers scan the current job file named by
' the CURRENTJOB setting, and TimerAutoAccept drives the automatic saves that DoDepthTest,
' ReadImmediateSaveFlags and the completion handler arm.
Imports System.IO
Imports Resco.Controls.SmartGrid

Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Input panel whose eSIPcomplete, eSIPAuxEvent and eDumpRequest events are handled below.
    ''' </summary>
    Friend WithEvents mySIP As pelritoSIPControl
    ''' <summary>
    ''' Automatic save timer; each caller sets its own Interval before enabling it (3000 ms for the
    ''' depth test, 200 ms for an immediate save, 100 ms at the end of a relocate or plot box form).
    ''' </summary>
    Friend WithEvents TimerAutoAccept As System.Windows.Forms.Timer
    ''' <summary>
    ''' Bottom banner shown by DoDepthTest, carrying lblAutoSaveMessage and lblCancel.
    ''' </summary>
    Friend WithEvents panelAutoAccepting As System.Windows.Forms.Panel
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents lblAutoSaveMessage As System.Windows.Forms.Label
    ''' <summary>
    ''' Overlay that SetUnfilledMandatoryFieldsToNA docks over the whole control while it rewrites
    ''' rows.
    ''' </summary>
    Friend WithEvents panelBusy As System.Windows.Forms.Panel

    ''' <summary>
    ''' When above zero, completing a field whose name starts with "-" refreshes the sub-section
    ''' view.
    ''' </summary>
    Private _iCurrentSubSection As Integer

    ''' <summary>
    ''' Returns the trimmed column 0 text of the first row whose column 1 equals the name. "_FOID"
    ''' falls back to the feature id only when no grid row carries that name, and any other missing
    ''' field gives an empty string.
    ''' </summary>
    Private Function GetGridField(ByVal sFindFieldName As String) As String
        For Each CurRow As Row In lstDataEntry.Rows
            Dim sfieldName As String = CurRow(1)
            If sFindFieldName = sfieldName Then
                Return CurRow(0).ToString.Trim()
            End If
        Next
        If sFindFieldName = "_FOID" Then
            Return _sFOID
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Copies lookup values into the value rows after the updated row, two grid rows per field. For
    ''' other fields, the first line of the matching .ILU file that starts with the search string
    ''' plus a comma is used. For example, the search "P1" and the line "P1,Oak,12" give two commas,
    ''' so "Oak" goes to row+2 and "12" to row+4, and field 0 (the key) is not written.
    ''' </summary>
    Private Sub SetAnySubsequentFields(ByVal iUpdatedRow As Integer, ByVal sField As String, ByVal sSearchString As String)
        Dim iRows As Integer
        Dim sLookup As String = ""

        ' A "Search" value such as "A;B;C" carries its own values. Field 0 goes to row+2, and
        ' because the row index was already moved on by two, the loop below then puts "B" at row+4
        ' and "C" at row+6.
        If sField = "Search" And sSearchString.Contains(";") Then

            sLookup = sSearchString.Replace(";", ",")
            iUpdatedRow = iUpdatedRow + 2
            Dim CurRow As Row = lstDataEntry.Rows(iUpdatedRow) ' next row

            ' Written values keep the three-space indent that other value rows use.
            CurRow(0) = "   " & pelritoUtils.getCSVField(0, sLookup, ",") ' overite the value

        Else

            'find file exists
            Dim sLookupFile As String = pelritoUtils.GetFormFilePath(sField)
            Dim sILUfile As String = Path.ChangeExtension((sLookupFile), ".ILU")
            ' No lookup file means nothing is filled in.
            If Not File.Exists(sILUfile) Then Exit Sub

            Dim sr As StreamReader = New StreamReader(sILUfile)
            Dim bFound As Boolean = False

            ' The trailing comma stops "P1" from matching a line that starts with "P10".
            sSearchString = sSearchString & ","

            Do
                sLookup = sr.ReadLine
                If sLookup Is Nothing Then Exit Do
                If sLookup.StartsWith(sSearchString) Then
                    bFound = True
                    Exit Do
                End If
            Loop

            sr.Close()
            If Not bFound Then Exit Sub

        End If


        ' The number of commas equals the number of values after the key, which sets how many
        ' following fields are overwritten.
        iRows = pelritoUtils.getCharCount(sLookup, ",")


        For iField As Integer = 1 To iRows
            Dim sValue As String = pelritoUtils.getCSVField(iField, sLookup, ",")
            ' The row index is not range-checked, so the lookup line must not hold more values
            ' than there are fields after the updated row.
            Dim CurRow As Row = lstDataEntry.Rows(iUpdatedRow + (iField * 2)) ' next row
            CurRow(0) = "   " & sValue ' overite the value
        Next

        lstDataEntry.Refresh()
    End Sub

    ''' <summary>
    ''' Stores the team setting, then swaps the team name for that team's ListEntries from
    ''' ManagedGroup.JSN and joins them with "+". sField is always changed to "SCHEMA", even when
    ''' the JSN file is missing, so the caller writes the result to the SCHEMA field.
    ''' </summary>
    Private Sub ExpandTeamSelection(ByRef sField As String, ByRef sNewValue As String)
        sField = "SCHEMA"
        Dim sJSNfile As String = pelritoUtils.GetMyDaldarixFolder & "\Forms\ManagedGroup.JSN"
        If Not File.Exists(sJSNfile) Then Exit Sub

        pelritoUtils.SetConfigSetting("SCHEMATEAM", sNewValue)

        MessageBox.Show("Setting Team to '" & sNewValue & "' a restart is required")

        Dim sLines As List(Of String) = pelritoUtils.ReadAllLines(sJSNfile)
        Dim sLine As String
        For Each sLine In sLines
            ' Each line is compared against the current sNewValue, which may already have been
            ' replaced by an earlier match.
            If sNewValue = pelritoUtils.ExtractJSONfield("FieldName", sLine) Then
                sNewValue = pelritoUtils.ExtractJSONfield("ListEntries", sLine)
            End If
        Next
        sNewValue = sNewValue.Replace(",", "+")
    End Sub
    ''' <summary>
    ''' Passes the number in quotes to pelritoDial.exe in the application folder, and does nothing
    ''' when the number is empty or the dialler is absent.
    ''' </summary>
    Private Sub ShellToDialler(ByVal sTelNum As String)
        If sTelNum = "" Then Exit Sub
        Dim sDialerPath As String = pelritoUtils.getAppPath & "\pelritoDial.exe"
        If Not File.Exists(sDialerPath) Then Exit Sub
        pelritoUtils.StartNewApp(sDialerPath, ControlChars.Quote & sTelNum & ControlChars.Quote, False, False, False)
    End Sub
    ''' <summary>
    ''' The field value itself is launched as the program or document path.
    ''' </summary>
    Private Sub ShellToHTML(ByVal sHTML As String)
        If sHTML = "" Then Exit Sub
        pelritoUtils.StartNewApp(sHTML, "", False, False, False)
    End Sub
    ''' <summary>
    ''' Writes progress to a section's header value row, e.g. 2 of 3 gives "2/3 Completed". Reaching
    ''' the total, including 0 of 0, gives "Section Completed".
    ''' </summary>
    Private Sub UpDateSectionHeader(ByVal iRow As Integer, ByVal iFilled As Integer, ByVal iTotal As Integer)
        Dim sStatus As String = iFilled & "/" & iTotal & " Completed"
        If iFilled >= iTotal Then sStatus = "Section Completed"
        lstDataEntry.Rows(iRow)(0) = sStatus
    End Sub
    ''' <summary>
    ''' On a label ending in " Section", the previous section's tally is flushed and the header
    ''' target becomes the value row just below it. Value rows under that header label, or under
    ''' labels starting with "-", are not counted. The last section is flushed after the loop.
    ''' </summary>
    Private Sub UpdateSectionCounts()
        Dim iSectionHeader As Integer = -1
        Dim iSectionFilled As Integer = 0
        Dim iSectionTotal As Integer = 0
        Dim OnFieldRow As Integer = 0
        Dim bFieldRow As Boolean = False
        Dim bInWorldOfPain As Boolean = False

        For Each CurRow As Row In lstDataEntry.Rows

            If Not isFieldValueRow(OnFieldRow) Then

                If CurRow(0).ToString.EndsWith(" Section") Then
                    bFieldRow = True
                    If iSectionHeader <> -1 Then
                        UpDateSectionHeader(iSectionHeader, iSectionFilled, iSectionTotal)
                        iSectionFilled = 0
                        iSectionTotal = 0
                    End If
                    iSectionHeader = OnFieldRow + 1
                Else
                    bFieldRow = False
                End If

                If CurRow(0).ToString.Trim.StartsWith("-") Then
                    bInWorldOfPain = True
                Else
                    bInWorldOfPain = False
                End If

            Else

                If iSectionHeader <> -1 Then
                    If bFieldRow = False And bInWorldOfPain = False Then
                        'count the number of filled fields
                        If CurRow(0).ToString.Trim <> "" And CurRow(0).ToString.Trim <> "dd/mm/yyyy" Then
                            iSectionFilled = iSectionFilled + 1
                        End If
                        iSectionTotal = iSectionTotal + 1
                    End If
                End If

            End If

            OnFieldRow += 1
        Next

        If iSectionHeader <> -1 Then UpDateSectionHeader(iSectionHeader, iSectionFilled, iSectionTotal)

        ReCalcScrollBar()

    End Sub

    ''' <summary>
    ''' Writes the grid as JSON (not in saving mode) to Cache\Current.jsn when the panel asks for a
    ''' dump.
    ''' </summary>
    Private Sub mySIP_eDumpRequest() Handles mySIP.eDumpRequest
        Dim sJSON As String = CompileJSNfromGrid(False)
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\Current.jsn", sJSON)
    End Sub
    ''' <summary>
    ''' The "!RECENTPHOTOUPDATE" marker reloads the panel's list with recent photos instead of
    ''' storing a value.
    ''' </summary>
    Private Sub mySIP_eSIPAuxEvent(ByVal sField As String, ByVal sNewValue As String) Handles mySIP.eSIPAuxEvent
        If sNewValue = "!RECENTPHOTOUPDATE" Then
            Dim sImplilicatePhotos As String = CompileAvailableRecentPhotos()
            mySIP.ReloadList(sImplilicatePhotos)
        Else
            SetGridField(sField, sNewValue)
        End If
    End Sub
    ''' <summary>
    ''' Returns False only when the next field has a default that is not empty, does not start with
    ''' "!" or "COM", and does not contain "NMEA" or "LASER". The caller then stops auto-advancing
    ''' onto that field.
    ''' </summary>
    Private Function okToAdvance(ByVal sNextFieldDefault As String) As Boolean

        If sNextFieldDefault = "" Then Return True
        If sNextFieldDefault.StartsWith("!") Then Return True
        If sNextFieldDefault.StartsWith("COM") Then Return True
        If sNextFieldDefault.Contains("NMEA") Then Return True
        If sNextFieldDefault.Contains("LASER") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Keeps "+"-separated recipients without repeats. For example, "a+b" with a new "b" becomes
    ''' "a+" after the removal, then "a" after trimming, then "a+" and finally "a+b". Replace also
    ''' strips the recipient where it appears inside a longer address.
    ''' </summary>
    Private Sub AddEmail(ByVal sNewRecip As String)
        Dim sExisting As String

        sExisting = GetGridField("emailto")

        sExisting = sExisting.Replace(sNewRecip, "")
        If sExisting <> "" Then sExisting = CStr(sExisting).Trim("+"c) & "+"
        sExisting = sExisting & sNewRecip

        SetGridField("emailto", sExisting)
    End Sub
    ''' <summary>
    ''' iFunc 1 adds two recipients when the value starts with "1" or "2". iFunc 2 adds one
    ''' recipient when the absolute numeric value exceeds 50, e.g. "-60".
    ''' </summary>
    Private Sub SetEmail(ByVal iFunc As Integer, ByVal sNewValue As String)
        If iFunc = 1 Then
            If sNewValue.StartsWith("2") Or sNewValue.StartsWith("1") Then
                AddEmail("reviewer.one@inspections.example+reviewer.two@inspections.example")
            End If
            Exit Sub
        End If

        If iFunc = 2 Then
            If Math.Abs(pelritoUtils.ToDouble(sNewValue)) > 50 Then
                AddEmail("reviewer.three@inspections.example")
            End If
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Strips the "*" mandatory markers from both ends of every label row.
    ''' </summary>
    Private Sub RemoveMandatorySettings(ByVal sField As Object)
        Dim OnFieldRow As Integer = 0
        For Each CurRow As Row In lstDataEntry.Rows

            If Not isFieldValueRow(OnFieldRow) Then
                CurRow(0) = CurRow(0).ToString.Trim("*"c)
            End If
            OnFieldRow += 1
        Next
    End Sub

    ''' <summary>
    ''' Scans the job file one JSON line at a time. The last line for the segment that has a
    ''' non-empty PoleNumber wins, and nothing is written if none is found.
    ''' </summary>
    Private Sub SetPreviousPoleNumberOnSegment(ByVal sSegment As String)
        If sSegment = "" Then Exit Sub
        Dim sJOBfile As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        If Not File.Exists(sJOBfile) Then Exit Sub

        Dim sJsnResult As String = ""

        Dim sr As StreamReader = New StreamReader(sJOBfile)
        Do
            Dim sLine As String = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            Dim sS As String = pelritoUtils.ExtractJSONfield("SegmentID", sLine)
            If sS = sSegment Then
                Dim sPN As String = pelritoUtils.ExtractJSONfield("PoleNumber", sLine)
                If sPN <> "" Then sJsnResult = sPN
            End If
        Loop
        sr.Close()
        If sJsnResult = "" Then Exit Sub
        SetGridField("PreviousPoleNumberOnSegment", sJsnResult)
    End Sub
    ''' <summary>
    ''' Fills every empty value row with "NA" after the standard spacer and leaves filled rows as
    ''' they are.
    ''' </summary>
    Private Sub SetAlltoNA()
        Dim sLastFieldName As String = ""
        Dim OnFieldRow As Integer = 0
        For Each r As Row In lstDataEntry.Rows
            If isFieldValueRow(OnFieldRow) Then
                Dim sCurrValue As String = r(0).ToString.Trim
                If sCurrValue = "" Then r(0) = sTabSpacer("") & "NA"
            End If
            OnFieldRow += 1
        Next
    End Sub

    ''' <summary>
    ''' True when any job line holds exactly this value for the field. It backs the "Unique" check
    ''' in the completion handler.
    ''' </summary>
    Private Function ValueAlreadyExists(ByVal sField As String, ByVal sTestValue As String) As Boolean
        Dim sJOBfile As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sJOBlines As List(Of String) = pelritoUtils.ReadAllLines(sJOBfile)
        For Each sLine As String In sJOBlines
            Dim sCurrValue As String = pelritoUtils.ExtractJSONfield(sField, sLine)
            If sCurrValue = sTestValue Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds a panel list of the field's distinct non-empty values from the job, in first-seen
    ''' order, with ",&lt;Other&gt;" appended. For example, lines with A, B, A give
    ''' "A,B,&lt;Other&gt;", and an empty job gives ",&lt;Other&gt;".
    ''' </summary>
    Private Function CompileDistinctList(ByVal sField As String) As String
        Dim sJOBfile As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sJOBlines As List(Of String) = pelritoUtils.ReadAllLines(sJOBfile)
        Dim sListed As New List(Of String)
        Dim sResult As String = ""

        For Each sLine As String In sJOBlines
            Dim sCurrValue As String = pelritoUtils.ExtractJSONfield(sField, sLine)
            If sCurrValue <> "" Then
                If Not sListed.Contains(sCurrValue) Then sListed.Add(sCurrValue)
            End If
        Next

        For Each sListEntry As String In sListed
            sResult = sResult & sListEntry & ","
        Next

        sResult = sResult.Trim(","c) & ",<Other>"
        Return sResult
    End Function

    ''' <summary>
    ''' Runs once per value committed or cancelled in the panel. The special checks before the
    ''' bAccepted test run even on cancel, and only accepted values are stored and can advance.
    ''' </summary>
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete

        Dim iRowStep As Integer = 1
        Dim iReturnRow As Integer
        Dim sFieldAbove As String = ""
        ' The label row above the active value row, whose text is checked for "Unique".
        If lstDataEntry.ActiveRowIndex > 0 Then
            sFieldAbove = lstDataEntry.Rows(lstDataEntry.ActiveRowIndex - 1)(0).ToString
        End If


        ' A photo request opens the camera with a generated file name in the job folder and leaves
        ' the height and advance logic untouched.
        If sNewValue = "!PHOTO" Or sNewValue = "<PHOTO>" Then
            Dim sII3 As String = GetCurrentJobFolder() & "\" & GenerateNicePhotoName(sField, "")
            mySIP.ShowCamera(sField, "", sII3, "")
            Exit Sub
        End If

        Height = _OriginalControlHeight

        If Not _bShowNextOnSIP Then bAdvance = False
        ' "###" fields are not grid fields. Their result is handed back through _sQuickSIPreturn,
        ' with "*CANCEL*" marking a cancel.
        If sField.StartsWith("###") Then
            _sQuickSIPreturn = sNewValue
            If Not bAccepted Then _sQuickSIPreturn = "*CANCEL*"
            Exit Sub
        Else
            If sField = "ZeroXYZ" And sNewValue = "Yes" Then
                SetNewGeom("POINT(0 0 0)", "", "PEN")
            End If
            If sField = "SegmentID" Then
                SetPreviousPoleNumberOnSegment(sNewValue)
            End If
            If sNewValue.Contains("All Now Optional") Then
                RemoveMandatorySettings(sField)
            End If

            ' "NA-ALL" fills every empty field with "NA" and stores "Not Applicable" in this field
            ' without advancing.
            If sNewValue = "NA-ALL" Then
                SetAlltoNA()
                sNewValue = "Not Applicable"
                bAdvance = False
            End If

            If sFieldAbove.Contains("Unique") And Not sNewValue = "" Then
                If ValueAlreadyExists(sField, sNewValue) Then
                    MessageBox.Show("Value " & sNewValue & " already exists")
                    sNewValue = ""
                    bAdvance = False
                End If
            End If

            If Not bAccepted Then Exit Sub

            ' After this call sField is "SCHEMA", so the expanded list is stored in the SCHEMA
            ' field.
            If sField = "SCHEMATEAM" Then ExpandTeamSelection(sField, sNewValue)
            ' SetGridField's returned row index anchors the follow-on lookups and the search for
            ' the next field.
            iReturnRow = SetGridField(sField, sNewValue)
            SetAnySubsequentFields(iReturnRow, sField, sNewValue)

            If sField = "SCHEMATEAM" Then ExpandTeamSelection(sField, sNewValue) ' repeat incase aux lookup required




            If sField = "Telephone" Then ShellToDialler(sNewValue)
            If sField = "HTML" Then ShellToHTML(sNewValue)
            If sField = "SpecificationRating" Then SetEmail(1, sNewValue)
            If sField = "WgtDiff" Then SetEmail(2, sNewValue)

            ' The active row is the last value row, so there is no next field.
            If lstDataEntry.ActiveRowIndex + 2 >= lstDataEntry.Rows.Count Then
                bAdvance = False
            ElseIf _bPaged Then


                ' In paged mode the next row is the next field's label, so advancing stops at a
                ' section boundary.
                If lstDataEntry.Rows(lstDataEntry.ActiveRowIndex + 1)(0).ToString.EndsWith(" Section") Then
                    bAdvance = False
                End If
            ElseIf _bAbortAdvanceOnDefaultFilledField Then

                If iReturnRow < lstDataEntry.Rows.Count - 2 Then
                    ' Column 1 of the next label row holds that field's JSON settings, whose
                    ' Default is tested by okToAdvance.
                    Dim sNextRowControlSettings As String = lstDataEntry.Rows(iReturnRow + 1)(1).ToString
                    Dim sNextFieldDefault As String = pelritoUtils.ExtractJSONfield("Default", sNextRowControlSettings)
                    If Not okToAdvance(sNextFieldDefault) Then
                        bAdvance = False
                    End If
                End If

            Else
                ' Finds the next field whose label row (iReturnRow+1, +3, +5 and so on) has a
                ' non-zero height. For example, iReturnRow 5 with row 6 hidden and row 8 visible
                ' gives iRowStep 2, so the active row moves by 4. Running past the grid cancels
                ' the advance.
                Dim bFound As Boolean = False
                Do Until bFound
                    If iReturnRow + (iRowStep * 2) >= lstDataEntry.Rows.Count Then
                        bAdvance = False
                        Exit Do
                    End If
                    If lstDataEntry.Rows(iReturnRow + (((iRowStep - 1) * 2) + 1)).Height > 0 Then
                        bFound = True
                    Else
                        iRowStep = iRowStep + 1
                    End If
                Loop

            End If

            ' Finishing the last field of a relocate or plot box form saves automatically after
            ' 100 ms, but only for an existing feature.
            If (_bRelocateMode Or _bIsPlotBox) And iReturnRow + 2 >= lstDataEntry.Rows.Count Then

                If _bIsPlotBox Then DoAdditionalPlotBoxStuff()
                If Not _bNew Then
                    pelritoUtils.PlaySoundFile("Save.WAV")
                    TimerAutoAccept.Interval = 100
                    TimerAutoAccept.Enabled = True
                End If

            End If

            If _bPaged Then UpdateSectionCounts()
            If _iCurrentSubSection > 0 And sField.StartsWith("-") Then refreshSubSectionView()

            ' With photo-then-save, a geometry already set and no unfilled mandatory fields, the
            ' panel is hidden and the automatic save starts instead of advancing.
            If _bPhotoThenSave AndAlso _sGEOM <> "" AndAlso GetUnfilledMandatoryFields() = "" Then
                Me.mySIP.Visible = False
                If GetUnfilledMandatoryFields() = "" Then
                    TimerAutoAccept.Enabled = True
                End If
            Else


                ' A ";" list in a wide photo field can change which rows must be hidden, so they
                ' are hidden again before redrawing.
                If _bAllowWidePhotoFields AndAlso sNewValue.Contains(";") Then
                    HideAllHiddenFields()
                    lstDataEntry.Refresh()
                End If

                If Not bAdvance Then
                    Me.mySIP.Visible = False
                Else

                    ' Moves the active row by the step found above and replays a click to start
                    ' editing the next field.
                    lstDataEntry.ActiveRowIndex = lstDataEntry.ActiveRowIndex + (iRowStep * 2)
                    lstDataEntry_Click(Nothing, Nothing)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only for POINT geometry: rebuilds the point from fields whose settings default is "!E", "!N"
    ''' or "!Z", read from the label row's column 1 and applied to the following value row. Any axis
    ''' without such a field stays 0, and the point is returned as WKT.
    ''' </summary>
    Private Function UpdateGeomFromAttributes()

        If Not _sGEOM.StartsWith("POINT") Then
            Return _sGEOM
        End If

        Dim dPT As New pelritoMaths.dPT3d(0.0, 0.0, 0.0)

        Dim OnFieldRow As Integer = 0
        Dim sPrevFieldName As String = ""
        For Each CurRow As Row In lstDataEntry.Rows

            If Not isFieldValueRow(OnFieldRow) Then
                sPrevFieldName = CurRow(1).ToString.Trim
            Else
                Select Case pelritoUtils.ExtractJSONfield("Default", sPrevFieldName)
                    Case "!E"
                        dPT.X = pelritoUtils.ToDouble(CurRow(0).ToString)
                    Case "!N"
                        dPT.Y = pelritoUtils.ToDouble(CurRow(0).ToString)
                    Case "!Z"
                        dPT.Z = pelritoUtils.ToDouble(CurRow(0).ToString)
                End Select
            End If
            OnFieldRow += 1
        Next

        Return pelritoMaths.PTtoWKT(dPT)

    End Function


    ''' <summary>
    ''' Records or clears the open state of an inventory or defect run in the .run file beside the
    ''' current job, keyed by XSP and type, e.g. "L1-INV C1". A Transition starting with "S" stores
    ''' the settings plus " Chn" and the chainage, "E" stores an empty value, and any other
    ''' Transition writes nothing. Spaces in the defect detail become "_" so the value stays
    ''' space-separated.
    ''' </summary>
    Private Sub RecordTransistion(ByVal sClass As String, ByVal sJSON As String)
        Dim sTrans, sInv, sXSP, sChn, sTarget As String
        sTrans = pelritoUtils.ExtractJSONfield("Transition", sJSON)
        sXSP = pelritoUtils.ExtractJSONfield("XSP", sJSON)
        sChn = pelritoUtils.ExtractJSONfield("Chainage", sJSON)
        Dim ssettings As String = ""
        sInv = ""
        If sClass.ToUpper.Contains("INVENTORY") Then
            sInv = "INV " & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Inventory", sJSON), "|")
            ssettings = pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Surface", sJSON), "|") & " " & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Construction", sJSON), "|") & " " & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("Feature", sJSON), "|") & " " & pelritoUtils.ExtractJSONfield("Width", sJSON) & " " & pelritoUtils.ExtractJSONfield("Attrib2", sJSON)
        Else
            sInv = "DEF " & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield("DefectType", sJSON), "|")
            ssettings = pelritoUtils.getCSVField(1, pelritoUtils.ExtractJSONfield("DefectType", sJSON), "|").Replace(" ", "_") & " " & pelritoUtils.ExtractJSONfield("Width", sJSON) & " " & pelritoUtils.ExtractJSONfield("Attrib2", sJSON) & " " & pelritoUtils.ExtractJSONfield("Attrib3", sJSON)
        End If

        sTarget = Path.ChangeExtension(pelritoDataEngine.GetCurrentJob, ".run")
        If sTrans.StartsWith("S") Then
            pelritoUtils.SetSetting(sXSP & "-" & sInv, ssettings & " Chn" & sChn, sTarget)
        ElseIf sTrans.StartsWith("E") Then
            pelritoUtils.SetSetting(sXSP & "-" & sInv, "", sTarget)
        End If
    End Sub
    ''' <summary>
    ''' Hands the form's state back through ByRef arguments. The geometry is refreshed from
    ''' attribute fields first, so sGEOM reflects edited coordinates.
    ''' </summary>
    Public Sub GetUpdatedDataGrid(ByRef bNew As Boolean, ByRef sClass As String, ByRef sFOID As String, ByRef sGEOM As String, ByRef sJSON As String, ByVal bSaving As Boolean)
        If _gbLoadedGeomAsAttributes Then _sGEOM = UpdateGeomFromAttributes()
        bNew = _bNew
        sClass = _sClass
        sFOID = _sFOID
        sGEOM = _sGEOM
        sJSON = CompileJSNfromGrid(bSaving)

        ' When saving a "DVI " class, an inventory record with Surface other than "NA" is also
        ' cached as <XSP>.JSN, and every such save updates the .run transition file.
        If sClass.StartsWith("DVI ") And bSaving Then

            If sClass = "DVI inventory" And Not GetGridField("Surface") = "NA" Then
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\" & GetGridField("XSP") & ".JSN", sJSON)
            End If
            RecordTransistion(sClass, sJSON)
        End If
    End Sub
    ''' <summary>
    ''' Above the configured minimum depth, the record saves itself after 3 seconds unless aborted,
    ''' and Range is set to orange, or to green above 1.5 times the minimum. With a minimum of 0.2,
    ''' a depth of 0.25 is orange and 0.35 is green. At or below the minimum, the timer is stopped
    ''' and Range is red.
    ''' </summary>
    Private Sub DoDepthTest()
        Dim dDepth As Double = pelritoUtils.ToDouble(GetGridField("Depth"))
        Dim dMin As Double = pelritoUtils.ToDouble(pelritoUtils.GetConfigSetting("MINRDDEPTH"))
        TimerAutoAccept.Interval = 3000
        If dDepth > dMin Then
            lblAutoSaveMessage.Text = "Depth measurement of " & dDepth & "m will be autorecorded"
            lblCancel.Text = "Abort"
            TimerAutoAccept.Enabled = True
            SetGridField("emailto", "NA")
            'adjust for orange reading
            SetGridField("Range", "OK[Orange]")
            If dDepth > dMin * 1.5 Then
                SetGridField("Range", "Good[Green]")
            End If
        Else
            lblAutoSaveMessage.Text = "Warning - depth Measurement of " & dDepth & "m is to low to autorecord"
            lblCancel.Text = "Clear"
            TimerAutoAccept.Enabled = False
            SetGridField("Range", "Low[Red]")

        End If
        ' Places the banner along the bottom with a 10-unit margin, scaled through pixels().
        panelAutoAccepting.Top = Me.Height - (panelAutoAccepting.Height + pelritoUtils.pixels(10))

        panelAutoAccepting.Left = pelritoUtils.pixels(10)
        panelAutoAccepting.Width = Me.Width - pelritoUtils.pixels(20)
        panelAutoAccepting.Visible = True
    End Sub

    ''' <summary>
    ''' A label ending in "*" marks a mandatory field, and its empty value row becomes "NA". The
    ''' label and its settings are held until the value row that follows.
    ''' </summary>
    Public Sub SetUnfilledMandatoryFieldsToNA()
        Dim OnFieldRow As Integer = 0
        panelBusy.Dock = DockStyle.Fill
        panelBusy.Visible = True
        panelBusy.BringToFront()
        Dim sFieldName As String = ""
        Dim sJSN As String = ""
        Dim sFieldVal As String = ""

        For Each CurRow As Row In lstDataEntry.Rows
            If Not isFieldValueRow(OnFieldRow) Then
                sFieldName = CurRow(0).ToString.Trim
                sJSN = CurRow(1).ToString.Trim
            Else
                sFieldVal = CurRow(0).ToString.Trim
                If sFieldVal = "" Then
                    If sFieldName.EndsWith("*") Then
                        CurRow(0) = "NA"
                    End If
                End If

            End If
            OnFieldRow += 1
        Next

    End Sub
    ''' <summary>
    ''' The flag file is deleted once read, so an immediate save happens for only one form load.
    ''' Mandatory fields are filled with NA so the 200 ms automatic save has nothing missing.
    ''' </summary>
    Private Sub ReadImmediateSaveFlags()
        Dim sFlagFile As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\ImmediateSave.TXT"
        If Not File.Exists(sFlagFile) Then Exit Sub
        pelritoUtils.DeleteFile(sFlagFile)
        SetUnfilledMandatoryFieldsToNA()
        TimerAutoAccept.Interval = 200
        _bImmedieteSave = True
    End Sub
    Private Sub ShowDrainageFields()

        Dim sUpRef As String = pelritoUtils.GetSpecialFieldName("UpRef")
        Dim sUpDepth As String = pelritoUtils.GetSpecialFieldName("UpDepth")
        Dim sMHRef As String = pelritoUtils.GetSpecialFieldName("MHRef")
        Dim sDownRef As String = pelritoUtils.GetSpecialFieldName("DnRef")
        Dim sDnDepth As String = pelritoUtils.GetSpecialFieldName("DnDepth")
        Dim sCoverLevel As String = pelritoUtils.GetSpecialFieldName("CoverLevel")


    End Sub

    ''' <summary>
    ''' Consumes DVIClose.txt once and pre-fills an end transition from its "|"-separated fields,
    ''' with field 0 as the XSP. Defect classes read fields 2 to 6 and also take the current surface
    ''' and feature from the last inventory, while other classes read fields 2 to 7.
    ''' </summary>
    Private Sub ReadCloseConditions()

        Dim sInputTransFile As String = pelritoUtils.GetTempFolder & "\DVIClose.txt"

        If Not File.Exists(sInputTransFile) Then Exit Sub

        Dim sTrans As String = pelritoUtils.ReadCompleteFile(sInputTransFile)
        pelritoUtils.DeleteFile(sInputTransFile)

        SetGridField("Transition", "E| End")
        SetGridField("XSP", pelritoUtils.getCSVField(0, sTrans, "|"))
        If _sClass.ToUpper.Contains("DEFECT") Then

            ' Rejoins the two DefectType parts with "|" and turns underscores back into spaces,
            ' the reverse of the encoding in RecordTransistion.
            SetGridField("DefectType", pelritoUtils.getCSVField(2, sTrans, "|") & "|" & pelritoUtils.getCSVField(3, sTrans, "|").Replace("_", " "))
            SetGridField("Width", pelritoUtils.getCSVField(4, sTrans, "|"))
            SetGridField("Attrib2", pelritoUtils.getCSVField(5, sTrans, "|"))
            SetGridField("Attrib3", pelritoUtils.getCSVField(6, sTrans, "|"))

            SetGridField("CurrentInventory", ReadLastInventoryValue("!INV,Surface"))
            SetGridField("Feature", ReadLastInventoryValue("!INV,Feature"))

        Else

            SetGridField("Inventory", pelritoUtils.getCSVField(2, sTrans, "|"))
            SetGridField("Surface", pelritoUtils.getCSVField(3, sTrans, "|"))
            SetGridField("Construction", pelritoUtils.getCSVField(4, sTrans, "|"))
            SetGridField("Feature", pelritoUtils.getCSVField(5, sTrans, "|"))
            SetGridField("Width", pelritoUtils.getCSVField(6, sTrans, "|"))
            SetGridField("Attrib2", pelritoUtils.getCSVField(7, sTrans, "|"))

        End If

    End Sub

End Class
