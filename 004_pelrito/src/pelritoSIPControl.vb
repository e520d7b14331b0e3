''' <summary>
''' Acts as one reusable entry panel that the host opens in free-text, numeric, pick-list, camera or
''' sketch mode, and that reports every outcome through eSIPcomplete. Every Show method first calls
''' ShowSIP, which resets the per-mode flags and lays the panel out again, so a mode must set its
''' own flags after that call. Input comes from taps on a keyboard image that are decoded by
''' position, from grid rows, from photo files that external programs write and timers poll, or from
''' a serial port. Buttons, the Enter key, the auto-accept timer and photo capture all accept
''' through DoAcceptProcess, which validates the value, saves photos and encodes the text before it
''' raises eSIPcomplete; cancel raises eSIPcomplete with bAccepted False and an empty value. Side
''' values such as the review flag, embedded instructions and recent-photo refresh requests go out
''' through eSIPAuxEvent.
''' </summary>
Public Class pelritoSIPControl

    ''' <summary>
    ''' bAdvance is True when the accept came from Next, the Enter key or the auto-accept timer, and
    ''' False from the Accept button or from an automatic accept after a photo; cancel always sends
    ''' False with an empty value.
    ''' </summary>
    Public Event eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean)
    ''' <summary>
    ''' Raised as ("Review", "True"/"False") when the check box is clicked, as the name and value
    ''' parsed by PerformInstruction, and as (field, "!RECENTPHOTOUPDATE") when the recent-photo
    ''' marker file appears.
    ''' </summary>
    Public Event eSIPAuxEvent(ByVal sField As String, ByVal sNewValue As String)
    Public Event eDumpRequest()
    ''' <summary>
    ''' Used only to marshal UpdateMainTextBox onto the UI thread from the serial port's
    ''' DataReceived handler, which runs on a worker thread.
    ''' </summary>
    Public Delegate Sub MethodInvoker()
    Private _sField As String
    Private _sTargetFileName As String
    ''' <summary>
    ''' X position of the last press on the grid. ConfigureListControl sets it back to -1, so a
    ''' click that has no fresh press behind it is not auto-accepted.
    ''' </summary>
    Private giGridMouseDown As Integer = -1
    ''' <summary>
    ''' Shift state: 0 is off, 1 is one-shot (it drops back to 0 after the next character) and 2 is
    ''' locked. The letter page shows it only as the coloured dot drawn in picKeyboard_Paint, while
    ''' the numeric page also swaps in the symbol image and maps keys through ToSymbol.
    ''' </summary>
    Private _iShift As Integer = 0
    ''' <summary>
    ''' Chooses which key layout picKeyboard_MouseUp uses to decode a tap: True for letters, False
    ''' for the numeric and symbol page.
    ''' </summary>
    Private _isABC As Boolean = True
    Private _bIsSketch As Boolean = False
    ''' <summary>
    ''' Counts sketch program launches since the last ShowSIP. PrepareStartCamera copies a finished
    ''' preview into the target only when this is exactly 1, which covers the first relaunch after a
    ''' blank sketch.
    ''' </summary>
    Private _iSketchCount As Integer = 0
    ''' <summary>
    ''' An empty value means a single-choice list. Any other value turns on multi-select, where the
    ''' first character of each row is a selection slot (" " for off, "+" for on) and
    ''' CompileMultiSelect joins the selected rows with this separator.
    ''' </summary>
    Private _sMultiSepChar As String = ""
    Private _bReadOnly As Boolean = False
    ''' <summary>
    ''' 999 means no limit: lblLength is shown only below it. InsertKey refuses new characters once
    ''' the text reaches this length, and MyValidateNumber rejects longer numbers.
    ''' </summary>
    Private _iLength As Integer = 999
    Private _bNumericOnly As Boolean = False
    ''' <summary>
    ''' ShowSIP sets 999, which in effect allows any number of decimals. ShowNumeric turns 0 into 3.
    ''' A positive value caps the digits after the point, and a negative value forbids the point
    ''' altogether.
    ''' </summary>
    Private _iDecimals As Integer
    Private _bIsTime As Boolean = False
    Private _bIsDate As Boolean = False
    ''' <summary>
    ''' When True, TimerNewPhoto waits for the marker file from GetUpdatedFileMarkerFileName and
    ''' then reloads the edited image, instead of waiting for a new preview file to appear.
    ''' </summary>
    Private _bWatchForFileUpdate As Boolean = False
    ''' <summary>
    ''' When set, the next accept filters the list with the typed text instead of completing the
    ''' field.
    ''' </summary>
    Private _bFilterKeyboardOn As Boolean = False
    Private _bIsRFID As Boolean = False
    ''' <summary>
    ''' An empty string means no bound. When set, CheckLimitsOK compares the value as a double
    ''' against it.
    ''' </summary>
    Private _sMin As String
    Private _sMax As String
    Private _bExternalCamera As Boolean = False
    ''' <summary>
    ''' The list exactly as ShowList received it, before learnt entries are added. DoAcceptProcess
    ''' passes it back to ShowList to rebuild the list after an "other" value is added.
    ''' </summary>
    Private _sOriginalList As String
    Private _bMultiPocketPhotos As Boolean
    Private _bMultiYumaPhoto As Boolean = False
    Private _bLanviVan As Boolean = False
    ''' <summary>
    ''' Multi-select text compiled just before the panel switches to free text for an "other" entry.
    ''' DoAcceptProcess joins the typed value onto it with the separator.
    ''' </summary>
    Private _sCurrentSelection As String
    ''' <summary>
    ''' Set after ShowText when an "other" row is picked, so that DoAcceptProcess treats the typed
    ''' text as an addition to the list.
    ''' </summary>
    Private _bAddingOtherToList As Boolean = False
    Private _bUseTypeDescriptors As Boolean = True
    ''' <summary>
    ''' Simple multi-photo mode: each capture is moved out of the preview name into a stored temp
    ''' file listed in _sListOfAddtionalPhotos, and accept numbers them into the job folder.
    ''' </summary>
    Private _bSimpleMulti As Boolean = False
    ''' <summary>
    ''' Clicks on the panel itself while it is read-only. The first two clicks only warn; the third
    ''' also lifts read-only and enables the grid again. ShowSIP resets the count for each show.
    ''' </summary>
    Private Sub pelritoSIPControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        If _bReadOnly Then
            _iReadOnlyClickCnt += 1
            MessageBox.Show("List is Readonly", "Warning", MessageBoxButtons.OK, _
                            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            If _iReadOnlyClickCnt >= 3 Then
                MessageBox.Show("ReadOnly Removed")
                _bReadOnly = False
                gridList.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out whether a tap should auto-accept before it hands the row to ProcessGridClick. A
    ''' tap with no recorded press is never auto-accepted.
    ''' </summary>
    Private Sub gridList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridList.Click
        Dim bGoodToAccept As Boolean = True

        If gridList.ActiveRowIndex < 0 Then Exit Sub

        If giGridMouseDown < 0 Then bGoodToAccept = False

        ' With more than 7 rows a scroll bar may be present, so a press in the right third does
        ' not accept. Example: width 300 and 10 rows, so a press at X 210 (above 200) only selects
        ' the row.
        If gridList.Rows.Count > 7 And _
              giGridMouseDown > gridList.Width - gridList.Width / 3 Then bGoodToAccept = False

        ' In multi-select a tap normally just toggles the row. Only an "other>" row passes True
        ' on.
        If _sMultiSepChar <> "" Then
            bGoodToAccept = False
        End If
        If _sMultiSepChar <> "" Then
            If gridList.Rows(gridList.ActiveRowIndex).Item(0).ToString.ToLower.Contains("other>") Then
                bGoodToAccept = True
            End If
        End If

        ProcessGridClick(gridList.ActiveRowIndex, bGoodToAccept)

    End Sub

    ''' <summary>
    ''' Fires only while the column's CustomizeCells is True. CentraliseList sets it and ShowSIP
    ''' clears it, so only the enlarged two-option list gets centred text.
    ''' </summary>
    Private Sub gridList_CustomizeCell(ByVal sender As System.Object, ByVal e As Resco.Controls.SmartGrid.CustomizeCellEventArgs) Handles gridList.CustomizeCell
        e.Cell.Style.TextAlignment = Resco.Controls.SmartGrid.Alignment.Center
    End Sub

    Private Sub gridList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridList.SelectionChanged


    End Sub

    ''' <summary>
    ''' One-shot timer: it disables itself first so that the accept runs only once per tap, and then
    ''' accepts with advance.
    ''' </summary>
    Private Sub TimerAutoAccept_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoAccept.Tick
        TimerAutoAccept.Enabled = False
        DoAcceptProcess(True)

        Exit Sub

    End Sub

    ''' <summary>
    ''' Recorded for gridList_Click, which uses it to ignore taps near the right edge of long lists.
    ''' </summary>
    Private Sub gridList_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridList.MouseDown
        giGridMouseDown = e.X
    End Sub

    ''' <summary>
    ''' Refuses a key once the text is at _iLength, even when the key would replace a selection.
    ''' Otherwise it replaces the selection with the key and puts the caret right after it. Example:
    ''' "abcd" with caret 1 and selection 2, key "X" gives "aXd" with the caret at 2.
    ''' </summary>
    Private Sub InsertKey(ByVal strKey As String)
        If txtText.Text.Length >= _iLength Then
            Exit Sub
        End If

        Dim i As Integer = txtText.SelectionStart
        Dim ii As Integer = txtText.SelectionLength

        ' Caret at the end: the key is appended and the box scrolls to show it.
        If i = txtText.Text.Length Then
            txtText.Text = txtText.Text & strKey
            txtText.SelectionStart = txtText.Text.Length - txtText.SelectionStart
            txtText.ScrollToCaret()
        Else
            If txtText.SelectionLength >= 0 Then
                txtText.Text = txtText.Text.Substring(0, i) & strKey & txtText.Text.Substring(i + ii)
                txtText.SelectionStart = i + 1
                txtText.SelectionLength = 0
                txtText.ScrollToCaret()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Deletes the selection if there is one, otherwise the character before the caret. Example:
    ''' "abcd" with the caret at 2 gives "acd" with the caret at 1. With the caret at the end, or at
    ''' the start with nothing selected, the last character is removed. Empty text is left as it is.
    ''' </summary>
    Private Sub RemoveKey()
        Dim i As Integer = txtText.SelectionStart
        Dim ii As Integer = txtText.SelectionLength

        If txtText.Text.Length = 0 Then Exit Sub

        If i = txtText.Text.Length Or (i = 0 And ii = 0) Then
            txtText.Text = txtText.Text.Substring(0, txtText.Text.Length - 1)
            txtText.SelectionStart = txtText.Text.Length
        ElseIf txtText.SelectionLength > 0 Then
            txtText.Text = txtText.Text.Substring(0, i) & txtText.Text.Substring(i + ii)
            txtText.SelectionStart = i
        ElseIf txtText.SelectionLength = 0 Then
            txtText.Text = txtText.Text.Substring(0, i - 1) & txtText.Text.Substring(i)
            txtText.SelectionStart = i - 1
        End If

    End Sub

    ''' <summary>
    ''' Gives the file that camera and sketch programs write and TimerNewPhoto watches for. Sketches
    ''' use their own name. When isPC, isELTARELMobile and the FORCEMYDOCSPHOTOS setting are all
    ''' true, the file lives under the documents folder instead of the temp folder.
    ''' </summary>
    Private Function GetPreviewFileName() As String
        Dim sTemp As String = pelritoUtils.GetTempFolder()

        If _bIsSketch Then
            Return sTemp & "\pelritoSketch.jpg"
        End If

        If pelritoUtils.isPC() And pelritoUtils.isELTARELMobile Then
            If pelritoUtils.GetConfigSetting("FORCEMYDOCSPHOTOS") = "True" Then
                sTemp = pelritoUtils.GetMyDocsFolder() & "\daldarix\temp"
            End If
        End If
        Return sTemp & "\pelritoPreview.jpg"

    End Function
    ''' <summary>
    ''' TimerNewPhoto looks for this file while _bWatchForFileUpdate is set, and every launch that
    ''' sets the flag deletes it first, so a marker left over from an earlier edit cannot trigger a
    ''' reload.
    ''' </summary>
    Private Function GetUpdatedFileMarkerFileName() As String
        Dim sFile As String = pelritoUtils.GetTempFolder() & "\SketchMarker.txt"
        Return sFile
    End Function
    ''' <summary>
    ''' In multi-select the leading space reserves the selection slot that ProcessGridClick,
    ''' SelectCurrentTest and lnkClear_Click overwrite with "+" or " ". The row is added to the grid
    ''' before it is filled.
    ''' </summary>
    Private Sub AddGridListRow(ByVal strSeg As String)
        If _sMultiSepChar <> "" Then
            strSeg = " " & strSeg
        End If
        Dim row As New Resco.Controls.SmartGrid.Row(1)
        gridList.Rows.Add(row)
        row.Item(0) = strSeg
        row.Height = pelritoUtils.pixels(32 * 2)
    End Sub
    ''' <summary>
    ''' Resets per-mode state, hides every sub-panel and lays out the controls again while the panel
    ''' is hidden, then shows it. _sMultiSepChar, _sOriginalList, _bReadOnly and _bIsSketch are not
    ''' reset, so after ShowList switches to ShowText for an "other" entry, DoAcceptProcess still
    ''' sees the list's separator and original list. Read-only also lasts from show to show.
    ''' </summary>
    Private Sub ShowSIP()
        TimerBarcode.Enabled = False

        lblDesc.BackColor = pelritoUtils.GetHeroColor
        panelCamera.BackColor = pelritoUtils.GetHeroColor
        panelDel.BackColor = pelritoUtils.GetHeroColor
        panelAnother.BackColor = pelritoUtils.GetHeroColor
        Panel1.BackColor = pelritoUtils.GetHeroColor
        gridList.SelectionBackColor = pelritoUtils.GetHeroColor
        lblExtraDesc.Visible = False
        lnkAirCam.Visible = False
        TimerReecentPhotoRefresh.Enabled = False

        txtText.ScrollBars = ScrollBars.None

        ' Cleared for each show so that an external photo picked in an earlier show is not deleted
        ' by a later accept.
        _sDeleteMeWhenAccepted = ""

        Me.Visible = False

        If pelritoUtils.isPC Then
            lblDesc.Height = 56
            Panel1.Height = lblDesc.Height
        End If

        txtText.Top = Panel1.Height
        _bIsTime = False
        _bIsDate = False
        txtText.Left = 0
        txtText.Text = ""
        _iLength = 999
        _iSketchCount = 0
        _iDecimals = 999
        lblLength.Visible = False
        _bNumericOnly = False
        _bFilterKeyboardOn = False
        _sPhotoPrexfixFoid = ""
        _bMultiYumaPhoto = False
        _bMultiPocketPhotos = False
        _bSimpleMulti = False
        _bIsRFID = False
        _sMin = ""
        _sMax = ""
        _iReadOnlyClickCnt = 0
        _bAddToLearningList = False
        _bExternalCamera = False
        _bCAPSonly = False
        _sCurrentSelection = ""
        _bAddingOtherToList = False
        _bShowExtactMatchOption = False
        chkReview.Text = "Review"
        chkReview.Visible = False
        chkReview.CheckState = CheckState.Unchecked
        _bAlwaysWildSearch = False
        _biSRecentPhotoListField = False
        panelEasyDate.Visible = False

        ' With a hardware keyboard the keyboard image takes no height, so the text box below grows
        ' down to the buttons.
        If pelritoUtils.hasKeyboard Then
            picKeyboard.Height = 0
        End If

        mButtonCancel.ManualConfigure(99, 1, "Back", "Cancel")
        mButtonNext.ManualConfigure(99, 99, "Next", "Next")
        mButtonAccept.ManualConfigure(99, 3, "Accept", "Accept")
        mButtonAccept.Visible = True

        ' The text box, grid and preview all share one origin. The grid runs down to the top of
        ' the cancel button.
        txtText.Width = Me.Width - (txtText.Left * 2)
        txtText.Visible = False
        gridList.Left = txtText.Left
        gridList.Top = txtText.Top
        gridList.Width = txtText.Width
        gridList.Height = mButtonCancel.Top - gridList.Top
        If (gridList.Columns.Count > 0) Then
            gridList.Columns.Item(0).CustomizeCells = False
        End If
        gridList.Visible = False

        picPreview.Top = txtText.Top
        picPreview.Left = txtText.Left
        picPreview.Width = txtText.Width
        ' 4:3 preview. Example: width 480 gives height of about 360.
        picPreview.Height = picPreview.Width / 1.3333
        picPreview.Visible = False
        lnkClosePreview.Visible = False

        panelCamera.Visible = False
        panelAnother.Visible = False
        panelDel.Visible = False

        PanelRailMilage.Visible = False

        panelCamera.Left = (Me.Width - panelCamera.Width) / 2
        picPreview.Image = Nothing
        picPreview.Tag = ""

        If pelritoUtils.isPC Then
            panelCamera.Top = mButtonAccept.Top - panelCamera.Height
        End If
        panelCamera.BringToFront()

        ' Shortens the preview so that it ends where the camera panel begins and does not run
        ' under it.
        If picPreview.Top + picPreview.Height > panelCamera.Top Then
            picPreview.Height = panelCamera.Top - picPreview.Top
        End If

        mButtonAccept.Left = (Me.Width - mButtonAccept.Width) / 2

        picKeyboard.Top = mButtonAccept.Top - picKeyboard.Height
        picKeyboard.Visible = False

        picKeyboard.Left = 0

        ' The text box fills the space between the header and the keyboard image.
        txtText.Height = picKeyboard.Top - txtText.Top - 1
        lnkMarkup.Visible = False
        lnkFilter.Visible = False
        lnkClear.Visible = False
        ' Hidden, these do not follow their Right anchor, so they keep the designer's distances here.
        lnkClear.Left = Panel1.Width - lnkClear.Width - 50
        lnkMarkup.Left = Panel1.Width - lnkMarkup.Width - 3
        lnkFilter.Left = Panel1.Width - lnkFilter.Width
        lblLength.Left = Panel1.Width - lblLength.Width - 3

        ' In landscape the preview height runs down to the bottom of the camera panel, and the
        ' width follows at 4:3, centred. Example: height 300 gives width 399.
        If pelritoUtils.isLandscape Then
            picPreview.Height = panelCamera.Top + panelCamera.Height - picPreview.Top
            picPreview.Width = picPreview.Height * 1.333
            picPreview.Left = (Me.Width - picPreview.Width) / 2

        End If

        Me.Visible = True
        Me.BringToFront()


    End Sub
    ''' <summary>
    ''' Joins the selected rows, which are the ones whose slot is "+". Example: rows "+Red", " Blue"
    ''' and "+Green" with separator ";" build "+Red+Green", trim to "Red+Green" and return
    ''' "Red;Green".
    ''' </summary>
    Private Function CompileMultiSelect() As String
        Dim sMyList As String = ""

        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows
            If row.Item(0).ToString.StartsWith("+") Then
                sMyList = sMyList & row.Item(0).ToString
            End If
        Next

        sMyList = sMyList.Trim("+"c).Replace("+", _sMultiSepChar)

        Return sMyList

    End Function
    ''' <summary>
    ''' Handles list entries of the form "file.JPG(...)", where the text before the last "(" names a
    ''' file in EXTERNALPHOTOFOLDER. The file is copied into the job folder, with the prefix and "-"
    ''' in front when a prefix is set, and a copy sized for sending goes to the outbox. Example:
    ''' "IMG1.JPG(x)" with prefix "F12" becomes "F12-IMG1.JPG" in the job folder, and that name
    ''' becomes the value.
    ''' </summary>
    Private Sub CopyExternalPhotoSelectionIntoJob()

        Dim iPos As Integer
        Dim sFile As String
        Dim sExternalPhotoSelection As String = txtText.Text
        iPos = sExternalPhotoSelection.LastIndexOf("(")
        ' No "(" at all, or one at the very start, leaves the text unchanged.
        If iPos <= 0 Then Exit Sub

        sExternalPhotoSelection = sExternalPhotoSelection.Substring(0, iPos)
        txtText.Text = sExternalPhotoSelection

        Dim sSource As String = pelritoUtils.GetConfigSetting("EXTERNALPHOTOFOLDER")
        Dim sSourceFile As String = sSource & "\" & sExternalPhotoSelection
        If Not System.IO.File.Exists(sSourceFile) Then
            MessageBox.Show("Unable to find exPhoto")
            Exit Sub
        End If

        sFile = System.IO.Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob) & "\"

        If Not _sPhotoPrexfixFoid = "" Then
            sFile = sFile & _sPhotoPrexfixFoid & "-"
        End If
        sFile = sFile & sExternalPhotoSelection

        pelritoUtils.CopyFile(sSourceFile, sFile)
        CopyPhoto(sSourceFile, GenPhotoOutboxFolder() & "\" & System.IO.Path.GetFileName(sFile))
        LoadImage(picPreview, sSourceFile)
        picPreview.Left = gridList.Left
        picPreview.Width = gridList.Width
        picPreview.Height = picPreview.Width / 1.3333
        ' The preview sits just above the Accept button. On PC the grid shrinks to stop above it;
        ' on devices a close link is placed over its top-right corner instead.
        picPreview.Top = mButtonAccept.Top - picPreview.Height - 10
        picPreview.Visible = True
        If pelritoUtils.isPC Then
            gridList.Height = picPreview.Top - gridList.Top - 5
        Else
            lnkClosePreview.Visible = True
            lnkClosePreview.Top = picPreview.Top
            lnkClosePreview.Left = picPreview.Left + picPreview.Width - lnkClosePreview.Width
        End If

        txtText.Text = System.IO.Path.GetFileName(sFile)

        ' With MOVERECENTPHOTOS the source is deleted on accept, which turns the copy into a move.
        If pelritoUtils.GetConfigSetting("MOVERECENTPHOTOS") = "True" Then
            _sDeleteMeWhenAccepted = sSourceFile
        End If

    End Sub
    ''' <summary>
    ''' Copies the row text to the value and then chooses the follow-up. An "other&gt;" row opens
    ''' free text, and a row that also contains "&lt;add" has the typed value saved to the learning
    ''' file on accept. "&lt;othernumeric&gt;" opens numeric entry with 3 decimals. In multi-select
    ''' the row's slot is toggled. A ".JPG(" value copies the external photo. Only when nothing else
    ''' has cleared bAutoAccept does the auto-accept timer start.
    ''' </summary>
    Private Sub ProcessGridClick(ByVal iActiveRowIndex As Integer, ByVal bAutoAccept As Boolean)
        If iActiveRowIndex < 0 Then Exit Sub
        Dim row As Resco.Controls.SmartGrid.Row = gridList.Rows.Item(iActiveRowIndex)
        txtText.Text = CStr(row.Item(0))

        'Check for move to other
        If txtText.Text.ToLower.Contains("other>") Then
            Dim bAddToLearningList As Boolean = False
            Dim sPriorValue As String = ""
            If _sOtherStartText <> "" Then
                sPriorValue = _sOtherStartText
            End If
            bAutoAccept = False

            If txtText.Text.ToLower.Contains("<add") Then
                bAddToLearningList = True
            End If
            ' ShowText calls ShowSIP, which clears _bAddingOtherToList and _bAddToLearningList, so
            ' both flags must be set after this call.
            ShowText(_sField, sPriorValue, lblDesc.Text.Replace("Select ", ""), _iLength)
            _bAddingOtherToList = True
            If bAddToLearningList Then
                _bAddToLearningList = True
            End If
            ' In multi-select the current selection is saved and the method returns before the
            ' toggle below, so the "other" row itself is never marked.
            If _sMultiSepChar <> "" Then
                _sCurrentSelection = CompileMultiSelect()
                Exit Sub
            End If
        ElseIf txtText.Text.ToLower = "<othernumeric>" Then
            bAutoAccept = False
            ' _bAddingOtherToList is not set here, so the typed number is accepted as the field
            ' value on its own.
            ShowNumeric(_sField, "", lblDesc.Text.Replace("Select ", ""), _iLength, 3, "", "")
        End If

        ' Replaces only the first character. Example: " Red" becomes "+Red", and a second tap
        ' turns it back to " Red".
        If _sMultiSepChar <> "" Then
            If row.Item(0).ToString.StartsWith("+") Then
                row.Item(0) = " " & row.Item(0).ToString.Substring(1)

            Else
                row.Item(0) = "+" & row.Item(0).ToString.Substring(1)
            End If
            txtText.Text = CompileMultiSelect()
            gridList.Refresh()
        End If
        If txtText.Text.ToUpper.Contains(".JPG(") Then
            CopyExternalPhotoSelectionIntoJob()
            bAutoAccept = False
        End If


        If bAutoAccept Then TimerAutoAccept.Enabled = True

        Exit Sub

    End Sub
    ''' <summary>
    ''' Keeps long headers on one line. Example: a 30-character label with max 25 and normal size 12
    ''' gets size 8; 24 characters keep size 12.
    ''' </summary>
    Private Sub doFontCheck(ByRef lbl As Label, ByVal iMaxLen As Integer, ByVal iNormalFont As Integer)

        If lbl.Text.Length < iMaxLen Then
            lbl.Font = New Font(lbl.Font.Name, pelritoUtils.FixedFontSize(iNormalFont), lbl.Font.Style)
        Else
            lbl.Font = New Font(lbl.Font.Name, pelritoUtils.FixedFontSize(iNormalFont - 4), lbl.Font.Style)
        End If

    End Sub
    ''' <summary>
    ''' Sets up free text entry. iLength of 0 or less means no limit (999), and above 64 a vertical
    ''' scroll bar is added. The current value is selected so that the first key replaces it, and an
    ''' empty value starts with one-shot shift so that the first letter is a capital. Keywords in
    ''' the description switch on caps lock, the numeric page, the rail-mileage picker or the
    ''' barcode scanner.
    ''' </summary>
    Public Sub ShowText(ByVal sField As String, _
                        ByVal sCurrentValue As String, ByVal sDesc As String, Optional ByVal iLength As Integer = 0)

        ShowSIP()
        _sField = sField
        _iLength = iLength

        If _iLength <= 0 Then
            _iLength = 999
        End If

        If _iLength < 999 Then
            lblLength.Text = _iLength.ToString
            lblLength.Visible = True
        End If

        If sDesc = "" Then
            sDesc = sField
        End If

        ' BRIRERA-style configurations turn _bUseTypeDescriptors off, and the header then shows
        ' the description alone.
        lblDesc.Text = If(_bUseTypeDescriptors, "Enter ", "") & sDesc

        doFontCheck(lblDesc, 25, 12)

        If _iLength > 64 Then

            txtText.ScrollBars = ScrollBars.Vertical
        End If

        ' A field name starting with "-" hides Accept, leaving only Back and Next.
        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If

        picKeyboard.Visible = True

        txtText.Text = sCurrentValue

        'return text
        If txtText.Text.Contains("<cr>") Then
            ' Stored values encode line breaks as "<cr>". DoAcceptProcess turns newlines back into
            ' "<cr>" on the way out, so the value makes the round trip unchanged.
            txtText.Text = txtText.Text.Replace("<cr>", Environment.NewLine)
            txtText.Font = New Font("Courier New", pelritoUtils.FixedFontSize(12), FontStyle.Regular)

            If _bReadOnly Then
                txtText.Height = picKeyboard.Top + picKeyboard.Height - txtText.Top
                picKeyboard.Visible = False
            End If

        End If

        ' This exact description turns the check box into an "Exact" option, and on accept a
        ' ticked box prefixes the value with "=".
        If sDesc = "Search Attribute" Then
            _bShowExtactMatchOption = True
            chkReview.Visible = True
            chkReview.Text = "Exact"
            chkReview.Left = Me.Width - (chkReview.Width - 20)
            chkReview.Height = chkReview.Font.Height ' Mono draws no text in a check box lower than its font
        End If

        txtText.Visible = True
        txtText.Focus()

        If pelritoUtils.hasKeyboard() Then
            picKeyboard.Visible = False

        End If
        ' The letter page is the default. _iShift is 1 for an empty value and 0 otherwise.
        _isABC = True
        If sCurrentValue = "" Then
            _iShift = 1
        Else
            _iShift = 0
        End If
        SetKeyboardImage(0)

        ' Selecting all the text lets the first key replace the old value. In read-only mode the
        ' selection length is put back to 0 below.
        If txtText.Text.Length > 0 Then
            txtText.SelectionStart = 0
            txtText.SelectionLength = txtText.Text.Length

        End If

        If _bReadOnly Then
            txtText.SelectionLength = 0
            lblDesc.Text = lblDesc.Text & " (readonly)"

            doFontCheck(lblDesc, 25, 12)
        End If

        ' "(CAPS)" locks shift at 2, and _bCAPSonly both blocks the "^" key and makes accept
        ' upper-case the value.
        If sDesc.Contains("(CAPS)") Then
            _bCAPSonly = True
            _iShift = 2

        End If

        ' "Number" anywhere in the description opens the numeric page. Letters are still reachable
        ' through its "A" key because numeric-only is not set.
        If sDesc.Contains("Number") Then
            _isABC = False
            _iShift = 0
            SetKeyboardImage(1)
        End If

        ' Rail mileage fields cover the text box and keyboard with seven pickers. ClearMilageEntry
        ' sets each picker to its first item, and accept builds the value from them in
        ' CompileMilageDistance.
        If sField.Contains("RailMileage") Then
            PanelRailMilage.Location = txtText.Location
            PanelRailMilage.Width = txtText.Width
            PanelRailMilage.Height = picKeyboard.Top + picKeyboard.Height - PanelRailMilage.Top
            PanelRailMilage.Visible = True
            ClearMilageEntry()
        End If

        ' The scanner starts only when the description contains both words.
        If sDesc.Contains("Barcode") And sDesc.Contains("Scan") Then
            StartBarCodeScannerApp(sDesc)
        End If

    End Sub
    ''' <summary>
    ''' Lays a strip along the bottom edge of the text box. panelEasyDate_MouseUp uses its left half
    ''' to step back one day and its right half to step forward one day.
    ''' </summary>
    Private Sub ShowEasyDatePanel()
        panelEasyDate.Top = txtText.Top + txtText.Height - (panelEasyDate.Height + 2)
        panelEasyDate.Left = txtText.Left + 2
        panelEasyDate.Width = txtText.Width - 4
        panelEasyDate.Visible = True
    End Sub
    ''' <summary>
    ''' Sets up numeric entry. _bNumericOnly makes the hardware key filter, the keyboard decoder and
    ''' accept validation all apply number rules. Length defaults to 10 and decimals to 3. The shape
    ''' of the current value can switch on time or date entry, which overrides the length.
    ''' </summary>
    Public Sub ShowNumeric(ByVal sField As String, _
                           ByVal sCurrentValue As String, ByVal sDesc As String, _
                           ByVal iLength As Integer, ByVal iDecimals As Integer, _
                           ByVal sMin As String, ByVal sMax As String)

        ShowSIP()
        _bNumericOnly = True
        _sField = sField
        _iLength = iLength
        _iDecimals = iDecimals
        _sMin = sMin
        _sMax = sMax

        If _iLength <= 0 Then _iLength = 10
        If _iDecimals = 0 Then
            _iDecimals = 3
        End If

        ' A value with ":" at index 2, such as "hh:mm", is treated as a time. The keyboard then
        ' inserts ":" after the second character and the length is capped at 6.
        If sCurrentValue.IndexOf(":") = 2 Then
            _bIsTime = True
            _iLength = 6
        End If

        ' A value whose first "/" is at index 2 and that has no ":" is treated as a date. The
        ' keyboard inserts "/" after the 2nd and 5th characters, and the day-step strip is shown.
        If sCurrentValue.IndexOf("/") = 2 And Not sCurrentValue.Contains(":") Then
            _bIsDate = True
            _iLength = 11
            ShowEasyDatePanel()
        End If

        lblLength.Text = _iLength.ToString
        lblLength.Visible = True

        If sDesc = "" Then
            sDesc = sField
        End If
        lblDesc.Text = If(_bUseTypeDescriptors, "Enter ", "") & sDesc
        doFontCheck(lblDesc, 25, 12)

        txtText.Text = sCurrentValue

        txtText.Visible = True
        txtText.Focus()

        picKeyboard.Visible = True

        If pelritoUtils.hasKeyboard() Then
            picKeyboard.Visible = False
        End If

        _isABC = False
        _iShift = 0
        _bCAPSonly = False
        SetKeyboardImage(1)

        If txtText.Text.Length > 0 Then
            txtText.SelectionStart = 0
            txtText.SelectionLength = txtText.Text.Length
        End If

    End Sub
    ''' <summary>
    ''' Makes sure the grid has one full-width column and starts with no rows. Resetting
    ''' giGridMouseDown means the first click must follow a real press before it can auto-accept.
    ''' </summary>
    Private Sub ConfigureListControl()

        gridList.ScrollWidth = 0
        If gridList.Columns.Count < 1 Then
            gridList.Columns.Add(Column1)
        End If
        gridList.Columns(0).Width = gridList.Width - 2

        gridList.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
        gridList.Rows.Clear()
        giGridMouseDown = -1

    End Sub
    ''' <summary>
    ''' Runs right after each row is added, so it looks only at the last row. Single choice: the
    ''' option's text before any "[" must equal the current value exactly, and then the row becomes
    ''' active and the value is copied. Multi-select: the row is marked when its text appears
    ''' anywhere in the current value.
    ''' </summary>
    Private Sub SelectCurrentTest(ByVal sSingle As String, ByVal sCurrentValue As String)
        If _sMultiSepChar = "" Then
            If sSingle.Contains("[") Then
                sSingle = pelritoUtils.getCSVField(0, sSingle, "[")
            End If

            If sSingle = sCurrentValue Then
                gridList.ActiveRowIndex = gridList.Rows.Count - 1
                txtText.Text = sCurrentValue
            End If
        Else
            If sCurrentValue.Contains(sSingle) Then
                Dim row As Resco.Controls.SmartGrid.Row = gridList.Rows(gridList.Rows.Count - 1)
                row.Item(0) = "+" & row.Item(0).ToString.Substring(1)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Only items containing "!" get here. "!TE" becomes the current time as HH:mm and "!DE" the
    ''' current date from StandardDate.
    ''' </summary>
    Private Function ReplaceLookups(ByVal sSingle As String) As String
        sSingle = sSingle.Replace("!TE", Date.Now.ToString("HH:mm"))
        sSingle = sSingle.Replace("!DE", pelritoUtils.StandardDate(Date.Now, False))
        Return sSingle
    End Function
    ''' <summary>
    ''' Used for two-option lists. It insets the grid by a tenth of the width on each side and makes
    ''' each row tall enough to tap easily. Example: panel width 480 gives an inset of 48, a grid
    ''' width of 384, and a height of two rows of pixels(128) plus pixels(2) each.
    ''' </summary>
    Private Sub CentraliseList(ByVal iNumOptions As Integer)
        Dim iOff As Integer = Me.Width / 10
        Dim irowheight As Integer = pelritoUtils.pixels(32 * 4)

        Dim row As Resco.Controls.SmartGrid.Row
        gridList.Top = gridList.Top + iOff
        gridList.Left = gridList.Left + iOff
        gridList.Width = gridList.Width - (iOff * 2)

        gridList.Height = (irowheight + pelritoUtils.pixels(2)) * iNumOptions
        gridList.Columns(0).Width = gridList.Width - 2
        gridList.Columns(0).CustomizeCells = True
        For Each row In gridList.Rows
            row.Height = irowheight
        Next

    End Sub
    ''' <summary>
    ''' A description holding "|||" is split on "|": field 0 becomes the header and field 3 the
    ''' extra text shown above the buttons. Example: "Colour|||Pick the main colour" gives the
    ''' header "Colour". sDesc is ByRef so the caller gets the shortened header back.
    ''' </summary>
    Private Sub CheckForExtraDesc(ByRef sDesc As String)
        If Not sDesc.Contains("|||") Then Exit Sub

        lblExtraDesc.Text = pelritoUtils.getCSVField(3, sDesc, "|").Trim
        sDesc = pelritoUtils.getCSVField(0, sDesc, "|")
        lblExtraDesc.Left = gridList.Left + 20
        lblExtraDesc.Width = gridList.Width - 40
        lblExtraDesc.Height = 100
        lblExtraDesc.Top = mButtonCancel.Top - 100

        'show extra desc
        lblExtraDesc.Visible = True
        lblExtraDesc.BringToFront()

    End Sub
    ''' <summary>
    ''' Takes the part of the previous value after its last "-" (the dash count is used as the field
    ''' index) and selects the last row starting with it. Example: "F12-IMG1.JPG" has one "-", so
    ''' field 1 "IMG1.JPG" matches the row "IMG1.JPG(x)". That row goes through the external-photo
    ''' copy, which clears auto-accept.
    ''' </summary>
    Public Sub ReselectPhotoSelection(ByVal sPrevSelection As String)
        Dim iPos As Integer = pelritoUtils.getCharCount(sPrevSelection, "-")
        Dim sFieldValue As String = pelritoUtils.getCSVField(iPos, sPrevSelection, "-")
        Dim iFoundRow As Integer = -1
        Dim iRowCnt As Integer = 0
        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows
            If row.Item(0).ToString.StartsWith(sFieldValue) Then
                iFoundRow = iRowCnt
            End If
            iRowCnt += 1
        Next

        If iFoundRow > -1 Then
            gridList.ActiveRowIndex = iFoundRow
            ProcessGridClick(iFoundRow, True)
        End If
    End Sub
    ''' <summary>
    ''' Fills the grid from a comma-separated list that is extended with learnt entries. Items
    ''' holding "!" get lookups replaced, empty items are skipped, and each added row is checked
    ''' against the current value. A one-item list is accepted straight away, a two-item list gets
    ''' the large layout, and over 100 rows shows the filter link. "!FILTER" as the current value
    ''' opens filtering at once, and "????" marks a recent-photo list.
    ''' </summary>
    Public Sub ShowList(ByVal sField As String, ByVal sCurrentValue As String, ByVal sDesc As String, ByVal sList As String, ByVal sMultiSeparator As String, Optional ByVal iLength As Integer = 99)

        ShowSIP()
        _sField = sField
        ' Stored before AppendLearningEntries extends sList, so the stored copy never holds learnt
        ' entries. A rebuild reads the learning file again.
        _sOriginalList = sList
        ' Must be set before the rows are added so that AddGridListRow gives each row its
        ' selection slot.
        _sMultiSepChar = sMultiSeparator
        ConfigureListControl()

        If sDesc = "" Then
            sDesc = sField
        End If

        CheckForExtraDesc(sDesc)

        lblDesc.Text = If(_bUseTypeDescriptors, "Select ", "") & sDesc
        doFontCheck(lblDesc, 25, 12)

        ' sList is ByRef, so the learnt values come back inside the list that is split below.
        AppendLearningEntries(sField, sList)
        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If

        Dim sLine As String
        ' iPtr counts raw items, empty ones included. Example: "A,B," gives iPtr 3 and two rows,
        ' so the list is not centralised.
        Dim sParameters() As String = sList.Split(","c)
        Dim iPtr As Integer = sParameters.GetLength(0)
        Dim bLongerText As Boolean = False

        For i As Integer = 0 To iPtr - 1
            sLine = sParameters(i)
            If sLine.Contains("!") Then
                sLine = ReplaceLookups(sLine)
            End If

            If sLine <> "" Then
                AddGridListRow(sLine)
                ' One item longer than 32 characters switches the whole list to the smaller font
                ' below.
                If sLine.Length > 32 Then bLongerText = True
                SelectCurrentTest(sLine, sCurrentValue)

            End If

        Next

        If _sMultiSepChar <> "" Then
            txtText.Text = CompileMultiSelect()
        End If

        If bLongerText Then
            gridList.Font = New Font(gridList.Font.Name, pelritoUtils.FixedFontSize(8), gridList.Font.Style)
        Else
            gridList.Font = New Font(gridList.Font.Name, pelritoUtils.FixedFontSize(12), gridList.Font.Style)
        End If

        ' A lone item is accepted without the grid ever being shown, except a ".JPG(" photo entry,
        ' which waits for a tap.
        If iPtr = 1 AndAlso gridList.Rows.Count > 0 AndAlso Not sList.Contains(".JPG(") Then
            ProcessGridClick(0, True)
        Else
            If iPtr > 1 And iPtr < 3 Then
                CentraliseList(iPtr)
            End If

            gridList.Visible = True
            If _bReadOnly Then
                gridList.Enabled = False
            Else
                gridList.Enabled = True
            End If

            If gridList.Rows.Count > 100 Then
                lnkFilter.Visible = True
            End If

        End If


        ' ShowText runs ShowSIP, which clears both flags, so they are set afterwards. The next
        ' accept filters the list with a substring match.
        If sCurrentValue = "!FILTER" Then
            ShowText(_sField, "", "", 10)
            _bFilterKeyboardOn = True
            _bAlwaysWildSearch = True
        End If

        lnkClear.Visible = True

        ' Whatever is left after removing every "?" becomes the prefix for external photo copies.
        ' With AIRCAM set to "Active", the marker file is polled for refreshes.
        If sCurrentValue.Contains("????") Then

            _sPhotoPrexfixFoid = sCurrentValue.Replace("?", "")
            _biSRecentPhotoListField = True
            If pelritoUtils.GetConfigSetting("AIRCAM") = "Active" Then
                TimerReecentPhotoRefresh.Enabled = True
            End If

        End If

        If _bReadOnly Then
            lblDesc.Text = lblDesc.Text & " (readonly)"

            doFontCheck(lblDesc, 25, 12)
        End If
    End Sub
    ''' <summary>
    ''' Prefix put before the file name of external photos copied into the job. An empty value means
    ''' no prefix.
    ''' </summary>
    Dim _sPhotoPrexfixFoid As String = ""
    ''' <summary>
    ''' True when the target exists or its first numbered photo does. Example: "job\P.JPG" changes
    ''' to "job\P.", is trimmed to "job\P", and is tested as "job\P1.JPG".
    ''' </summary>
    Private Function AnyMultiPhotosExist(ByVal sTargetFileName As String) As Boolean
        Dim sTest As String

        If System.IO.File.Exists(sTargetFileName) Then Return True

        sTest = System.IO.Path.ChangeExtension(sTargetFileName, "").Trim("."c)
        sTest = sTest & "1.JPG"

        If System.IO.File.Exists(sTest) Then Return True

        Return False

    End Function
    ''' <summary>
    ''' Source file of a picked external photo. It is deleted only after a successful accept, and
    ''' ShowSIP clears it.
    ''' </summary>
    Private _sDeleteMeWhenAccepted As String = ""
    ''' <summary>
    ''' Sets up a photo field. Configuration and description choose external, pocket-multi,
    ''' simple-multi or PC multi capture. An existing value may be a ";" list, and then its last
    ''' photo is previewed. A missing existing photo falls back to the new path when that file
    ''' exists. Plain "Photo" or "Quick Photo" fields with no existing value open the camera at
    ''' once.
    ''' </summary>
    Public Sub ShowCamera(ByVal sField As String, ByVal sExisitngPhotoName As String, ByVal sNewPhotoFullPath As String, ByVal sDesc As String)

        ShowSIP()
        Dim sMode As String = pelritoUtils.GetConfigSetting("CAMERAMODE")

        If sMode = "External" Then _bExternalCamera = True

        ' One particular COMPANY setting value always turns on pocket multi-photo mode.
        If pelritoUtils.GetConfigSetting("COMPANY") = "MELNEDOR" Then
            _bMultiPocketPhotos = True
        End If

        If sDesc.ToLower.Contains("multiple") Then
            _bMultiPocketPhotos = True
        End If

        If pelritoUtils.GetConfigSetting("MULTIPHOTO") = "True" Then
            _bSimpleMulti = True
        End If
        ' Removes stored captures left from a previous simple-multi session before new ones are
        ' numbered.
        If _bSimpleMulti Then
            pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder(), "storedjpg*.jpg")
        End If
        _sField = sField
        If sDesc = "" Then sDesc = sField
        lblDesc.Text = If(_bUseTypeDescriptors, "Take ", "") & sDesc
        picPreview.Visible = True
        panelCamera.Visible = True
        lblCameraStart.Text = "Activate Camera"
        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If
        _sListOfAddtionalPhotos.Clear()

        _bIsSketch = False
        Dim sTargetSelection As String = ""
        ' Existing names are stored without a folder and resolved against the folder of the new
        ' photo path.
        sTargetSelection = System.IO.Path.GetDirectoryName(sNewPhotoFullPath) & "\" & sExisitngPhotoName

        If sExisitngPhotoName.Contains(";") Then
            LoadAdditionalArray(sExisitngPhotoName)
            sTargetSelection = _sListOfAddtionalPhotos(_sListOfAddtionalPhotos.Count - 1)
        End If

        If Not System.IO.File.Exists(sTargetSelection) Then
            sTargetSelection = ""
            If System.IO.File.Exists(sNewPhotoFullPath) Then
                sTargetSelection = sNewPhotoFullPath
            End If
        End If

        If sTargetSelection <> "" Then
            Try
                LoadImage(picPreview, sTargetSelection)
            Catch
            End Try

            txtText.Text = System.IO.Path.GetFileName(sTargetSelection)

            lnkMarkup.Visible = True

            ' Briefly making the host form topmost and repainting it brings it to the front over
            ' any camera program, and the normal z-order is restored afterwards.
            With CType(Me.TopLevelControl, Form)
                .TopMost = True
                .Refresh()
                .TopMost = False
            End With

            ShowAddOption()
        End If

        _sTargetFileName = sNewPhotoFullPath

        ' A "multi" header uses the multi-camera program on PC and pocket photos on devices,
        ' unless simple multi is on. The camera opens at once when no numbered photos exist yet.
        If lblDesc.Text.ToLower.Contains("multi") And Not _bSimpleMulti Then
            If pelritoUtils.isPC Then
                _bMultiYumaPhoto = True
            Else
                _bMultiPocketPhotos = True

            End If
            If Not AnyMultiPhotosExist(sNewPhotoFullPath) Then
                PrepareStartCamera(True)
            End If

        End If

        ' An external camera writes into a folder that CheckForNewPhoto polls. Deleting the
        ' preview first ensures only a newly arrived photo shows up.
        If _bExternalCamera Then
            lblCameraStart.Text = "Waiting..."
            EnsureFileDeleted(GetPreviewFileName())
            TimerNewPhoto.Enabled = True
            _bWatchForFileUpdate = False
        End If
        If _bLanviVan Then
            If Not pelritoUtils.isPC Then
                chkReview.Visible = True
            End If
            lblDesc.Text = "Take Photos"
        End If

        ' VB "Or" and "And" evaluate both sides, which is harmless here since they only compare
        ' strings.
        If (sDesc = "Photo" Or sDesc = "Quick Photo") And _
            sExisitngPhotoName = "" Then
            PrepareStartCamera(True)
        End If

    End Sub
    ''' <summary>
    ''' Reads the cached job JSON and takes the value stored under the chosen field as a photo file
    ''' name, then points sSourceJPGToMarkup at that name in the same folder. An empty value leaves
    ''' the path unchanged.
    ''' </summary>
    Private Sub FindPhotoToMarkup(ByVal sFieldToMarkup As String, ByRef sSourceJPGToMarkup As String)
        Dim sJSON As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder & "\Cache\Current.jsn")
        Dim sTextComment As String = pelritoUtils.ExtractJSONfield(sFieldToMarkup, sJSON)

        If sTextComment = "" Then Exit Sub
        sSourceJPGToMarkup = System.IO.Path.GetDirectoryName(sSourceJPGToMarkup) & "\" & sTextComment

    End Sub
    ''' <summary>
    ''' Sets up a sketch field. A "Markup &lt;field&gt;" description seeds the sketch from that
    ''' field's photo: the target's name up to its last "-" is joined with "-&lt;field&gt;.JPG".
    ''' Example: target "job\F12-SK.JPG" and "Markup Photo1" give "job\F12-Photo1.JPG". The photo is
    ''' copied only when the target does not exist yet, so an earlier markup is kept.
    ''' </summary>
    Public Sub ShowSketch(ByVal sField As String, ByVal sTargetFileName As String, ByVal sDesc As String)

        ShowSIP()

        If sDesc.StartsWith("Markup") Then
            Dim sChoice As String = sDesc.Substring(7)
            Dim ip As Integer
            Dim sTempFile As String
            ip = sTargetFileName.LastIndexOf("-")
            If ip > 0 Then
                sTempFile = sTargetFileName.Substring(0, ip) & "-" & sChoice & ".JPG"
                ' eDumpRequest is raised before the JSON cache is read, giving the host a chance
                ' to write out current values that the lookup depends on.
                If Not System.IO.File.Exists(sTempFile) Then
                    RaiseEvent eDumpRequest()
                    FindPhotoToMarkup(sChoice, sTempFile)
                End If

                If System.IO.File.Exists(sTempFile) And Not System.IO.File.Exists(sTargetFileName) Then
                    pelritoUtils.CopyFile(sTempFile, sTargetFileName)
                End If
            Else
                Dim sSchoice As String = sTargetFileName.Substring(0, Math.Max(ip, 0)) & "-" & sChoice & ".JPG"
            End If
        End If

        _sField = sField
        If sDesc = "" Then sDesc = sField
        lblDesc.Text = If(_bUseTypeDescriptors, "Take ", "") & sDesc
        picPreview.Visible = True
        panelCamera.Visible = True
        lblCameraStart.Text = "Open Sketchpad"
        ' Set after ShowSIP. GetPreviewFileName, PrepareStartCamera and DemoPhotoAvailable all
        ' read it.
        _bIsSketch = True

        If System.IO.File.Exists(sTargetFileName) Then
            LoadImage(picPreview, sTargetFileName)
            txtText.Text = System.IO.Path.GetFileName(sTargetFileName)

        End If
        _sTargetFileName = sTargetFileName

    End Sub

    Private Sub picCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DoAcceptProcess(False)
    End Sub
    ''' <summary>
    ''' An empty SENDPHOTOSIZE, "Original", or a setting that converts to 0 gives a plain overwrite
    ''' copy. Otherwise the image is scaled to that width with the aspect kept. Example: 4000x3000
    ''' with 1024 gives 1024x768. On failure every object created is disposed, a message is shown,
    ''' and the destination may be missing.
    ''' </summary>
    Private Sub CopyPhoto(ByVal sSource As String, ByVal sDest As String)
        Dim bResize As Boolean = True
        Dim iMax As Integer = 0
        Dim sCheck As String = pelritoUtils.GetConfigSetting("SENDPHOTOSIZE")

        If sCheck = "" Or sCheck = "Original" Then bResize = False

        If bResize Then
            iMax = pelritoUtils.ToInt(sCheck)
        End If

        If iMax = 0 Then bResize = False

        If Not bResize Then
            System.IO.File.Copy(sSource, sDest, True)
            Exit Sub
        End If


        Dim bmp As System.Drawing.Bitmap = Nothing
        Dim g As System.Drawing.Graphics = Nothing
        Dim bmp2 As System.Drawing.Bitmap = Nothing
        Dim iHeight As Integer
        Try
            bmp = New System.Drawing.Bitmap(sSource)
            iHeight = iMax * bmp.Height / bmp.Width
            bmp2 = New System.Drawing.Bitmap(iMax, iHeight)
            g = System.Drawing.Graphics.FromImage(bmp2)
            g.DrawImage(bmp, New Rectangle(0, 0, iMax, iHeight), New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
            g.Dispose()
            bmp2.Save(sDest, System.Drawing.Imaging.ImageFormat.Jpeg)
            bmp.Dispose()
            bmp2.Dispose()

        Catch ex As Exception
            If g IsNot Nothing Then g.Dispose()
            If bmp2 IsNot Nothing Then bmp2.Dispose()
            If bmp IsNot Nothing Then bmp.Dispose()
            MessageBox.Show("Uable to resize image, reduce original resolution")
        End Try

    End Sub
    ''' <summary>
    ''' Lanvivan configurations keep one subfolder per job, named after the job file and created on
    ''' demand.
    ''' </summary>
    Private Function GenPhotoOutboxFolder() As String

        ' Outbox root for the copies made by CopyPhoto. The per-job subfolder is added only in
        ' Lanvivan configurations.
        Dim newPhotoPath As String = pelritoUtils.GetMyDaldarixFolder & "\Outbox"

        If _bLanviVan Then
            newPhotoPath = newPhotoPath & "\" & System.IO.Path.GetFileNameWithoutExtension(pelritoDataEngine.GetCurrentJob())
            System.IO.Directory.CreateDirectory(newPhotoPath)
        End If

        Return newPhotoPath

    End Function
    ''' <summary>
    ''' Numbers the simple-multi captures into the job folder and rebuilds the value from them. The
    ''' base name is the first ";" entry of the target without its extension and any trailing "-01".
    ''' Example: target "F12-PH.JPG" with two photos gives "F12-PH-01.JPG" and "F12-PH-02.JPG", and
    ''' the value "F12-PH-01.JPG; F12-PH-02.JPG; ".
    ''' </summary>
    Private Sub CopyStoreJPGStoJOB()
        txtText.Text = ""
        Dim sTargetDest As String = System.IO.Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob)
        Dim sFilename As String = pelritoUtils.getCSVField(0, _sTargetFileName, ";")
        sFilename = System.IO.Path.GetFileNameWithoutExtension(sFilename)

        If sFilename.EndsWith("-01") Then
            sFilename = sFilename.Substring(0, sFilename.Length - 3)
        End If
        Dim icnt As Integer = 0
        For Each s As String In _sListOfAddtionalPhotos
            Dim sList2 As String = ""
            sList2 = sTargetDest & "\" & sFilename & "-" & (icnt + 1).ToString("00") & ".JPG"
            ' Only files still under a \TEMP\ path are copied to the outbox and moved. Photos
            ' already in the job keep their file, but still take the name for their position in
            ' the value.
            If System.IO.File.Exists(s) And _
                    s.ToUpper.Contains("\TEMP\") Then
                CopyPhoto(s, GenPhotoOutboxFolder() & "\" & System.IO.Path.GetFileName(sList2))
                NiceFileMove(s, sList2)
            End If

            txtText.Text = txtText.Text & System.IO.Path.GetFileName(sList2) & "; "
            icnt += 1
        Next
    End Sub
    ''' <summary>
    ''' Default text for an "other" entry, set through SetOtherTextDefaultValue. Both accept and
    ''' cancel clear it, so it must be set again before each use.
    ''' </summary>
    Private _sOtherStartText As String = ""
    ''' <summary>
    ''' The case order matters. Simple-multi lists win first. With no preview file, the existing
    ''' target is only copied again to the outbox. A single photo is moved into the target. A
    ''' pocket-multi photo is appended to the comma-separated value. Otherwise the preview holds a
    ''' photo count from the PC multi-camera program.
    ''' </summary>
    Private Sub SavePhotoIntoPlace()
        Dim sTempPreview As String = GetPreviewFileName()
        Dim sOutbox As String = GenPhotoOutboxFolder()

        If _sListOfAddtionalPhotos.Count > 0 Then
            CopyStoreJPGStoJOB()
            Exit Sub
        End If

        picPreview.Image = Nothing

        If Not System.IO.File.Exists(sTempPreview) Then
            If Not System.IO.File.Exists(_sTargetFileName) Then Exit Sub
            CopyPhoto(_sTargetFileName, sOutbox & "\" & System.IO.Path.GetFileName(_sTargetFileName))

            Exit Sub
        End If

        If _bMultiYumaPhoto = False And _bMultiPocketPhotos = False Then
            ' Nothing is sent to the outbox unless the move succeeded and the target exists.
            If Not NiceFileMove(sTempPreview, _sTargetFileName) Then Exit Sub
            If Not System.IO.File.Exists(_sTargetFileName) Then Exit Sub
            CopyPhoto(_sTargetFileName, sOutbox & "\" & System.IO.Path.GetFileName(_sTargetFileName))

            txtText.Text = System.IO.Path.GetFileName(_sTargetFileName)

            Exit Sub
        End If
        'On Entry: Mobile - PreviewFile has the single photo
        '          PC -      PreviewFile has file with amount of photos (TRGT-01.JPG)
        If _bMultiPocketPhotos Then
            If Not NiceFileMove(sTempPreview, _sTargetFileName) Then Exit Sub
            If Not System.IO.File.Exists(_sTargetFileName) Then Exit Sub
            CopyPhoto(_sTargetFileName, sOutbox & "\" & System.IO.Path.GetFileName(_sTargetFileName))

            ' Example: the value "A.JPG," becomes "A.JPG,B.JPG" when target B.JPG is saved, and an
            ' empty value becomes just "B.JPG".
            txtText.Text = If(txtText.Text.Trim(","c) = "", "", txtText.Text.Trim(","c) & ",") & System.IO.Path.GetFileName(_sTargetFileName)

            MessageBox.Show("FieldSetTo" & txtText.Text)
            Exit Sub
        End If

        'PC - CLIENT 
        If pelritoUtils.GetFileLength(sTempPreview) > 3 Then Exit Sub

        Dim iPhotoCount As Integer
        Dim iPtr As Integer
        Dim sNewPhotoFile As String
        Dim sTargetPhotoFile As String

        iPhotoCount = pelritoUtils.ToInt(pelritoUtils.ReadCompleteFile(sTempPreview))
        txtText.Text = ""

        ' Example: a count of 2 moves pelritoPreview1.JPG and pelritoPreview2.JPG to
        ' <target>1.JPG and <target>2.JPG, and the value becomes "<target>1.JPG,<target>2.JPG,". A
        ' failed move stops the loop, keeping the text built so far.
        For iPtr = 1 To iPhotoCount
            sNewPhotoFile = System.IO.Path.GetDirectoryName(sTempPreview) & "\" & System.IO.Path.GetFileNameWithoutExtension(sTempPreview) & iPtr.ToString & ".JPG"
            sTargetPhotoFile = System.IO.Path.GetDirectoryName(_sTargetFileName) & "\" & System.IO.Path.GetFileNameWithoutExtension(_sTargetFileName) & iPtr.ToString & ".JPG"
            If Not NiceFileMove(sNewPhotoFile, sTargetPhotoFile) Then Exit Sub
            If Not System.IO.File.Exists(sTargetPhotoFile) Then Exit Sub
            CopyPhoto(sTargetPhotoFile, sOutbox & "\" & System.IO.Path.GetFileName(sTargetPhotoFile))
            txtText.Text = txtText.Text & System.IO.Path.GetFileName(sTargetPhotoFile) & ","

        Next
        ' The count file goes only after every move has succeeded, because a failed move leaves
        ' the loop through Exit Sub.
        pelritoUtils.DeleteFile(sTempPreview)

    End Sub
    ''' <summary>
    ''' Hides rows that do not match by setting their height to 0, without removing them, so
    ''' multi-select marks and CompileMultiSelect still see every row. The caller upper-cases the
    ''' text. A leading "*" or _bAlwaysWildSearch gives a substring match; otherwise rows must start
    ''' with the text.
    ''' </summary>
    Private Sub FilterTheListNow(ByVal sStart As String)
        Dim bWildSearch As Boolean = False

        ' A "!" typed by the user stands for an apostrophe.
        sStart = sStart.Replace("!", "'")

        If sStart.StartsWith("*") Then
            bWildSearch = True
            sStart = sStart.Substring(1)
        End If
        If _bAlwaysWildSearch Then bWildSearch = True
        Dim bDontShowRow As Boolean
        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows

            bDontShowRow = False
            If bWildSearch Then
                If Not row.Item(0).ToString.ToUpper.Contains(sStart) Then
                    bDontShowRow = True
                End If
            Else
                If Not row.Item(0).ToString.ToUpper.StartsWith(sStart) Then
                    bDontShowRow = True
                End If
            End If

            If bDontShowRow = False Then
                row.Height = pelritoUtils.pixels(32 * 2)
            Else
                row.Height = 0
            End If

        Next

        ' ShowSIP hides the text box and keyboard and resets the flags but leaves the rows and
        ' their heights, so the grid is then shown again with the filter in place.
        ShowSIP()
        gridList.Visible = True
        gridList.Refresh()
        lnkFilter.Visible = True

    End Sub
    ''' <summary>
    ''' Learnt values for a field go to "&lt;field&gt;Extra.TXT" in the cache folder.
    ''' AppendLearningEntries reads them back the next time the list is shown.
    ''' </summary>
    Private Sub AppendLearningListEntry(ByVal sField As String, ByVal sNewValue As String)
        Dim sFile As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sField & "Extra.TXT"
        pelritoUtils.AppendToFile(sFile, sNewValue)

    End Sub
    ''' <summary>
    ''' Moves "&lt;Add Other&gt;" to the end after the learnt values, with newlines turned into
    ''' commas. Example: "A,B,&lt;Add Other&gt;" with file text "C" newline "D" newline gives
    ''' "A,B,C,D,&lt;Add Other&gt;". A missing or empty file leaves the list unchanged.
    ''' </summary>
    Private Sub AppendLearningEntries(ByVal sField As String, ByRef sList As String)
        Dim sFile As String, sData As String
        sFile = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sField & "Extra.TXT"
        If Not System.IO.File.Exists(sFile) Then Exit Sub

        sData = pelritoUtils.ReadCompleteFile(sFile)
        If sData = "" Then Exit Sub

        sList = sList.Replace("<Add Other>", "")
        sList = sList & sData.Replace(Environment.NewLine, ",")
        sList = sList & "<Add Other>"

    End Sub
    ''' <summary>
    ''' Empty bounds are skipped. A value that is too low or too high shows a warning and blocks the
    ''' accept.
    ''' </summary>
    Private Function CheckLimitsOK() As Boolean

        If _sMin <> "" Then

            If pelritoUtils.ToDouble(txtText.Text) < pelritoUtils.ToDouble(_sMin) Then
                MessageBox.Show("Entry below minimum(" & _sMin & ")", "Warning")
                Return False
            End If

        End If

        If _sMax <> "" Then

            If pelritoUtils.ToDouble(txtText.Text) > pelritoUtils.ToDouble(_sMax) Then
                MessageBox.Show("Entry above maximum(" & _sMax & ")", "Warning")
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Requires all three of ".", ":" and "(" in the text.
    ''' </summary>
    Private Function ContainsInstruction(ByVal sText As String) As String

        If Not sText.Contains(".") Then Return False
        If Not sText.Contains(":") Then Return False
        If Not sText.Contains("(") Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Example: "Main text.(Colour:Red)" becomes "Main text.~Colour:Red~". Field 1 "Colour:Red"
    ''' raises eSIPAuxEvent("Colour", "Red"), and the text before the first "." trimmed, "Main
    ''' text", becomes the value.
    ''' </summary>
    Private Function PerformInstruction(ByVal sText As String) As String
        Dim sNewText As String
        Dim sInstruction As String = sText.Replace("(", "~")
        sInstruction = sInstruction.Replace(")", "~")
        sInstruction = pelritoUtils.getCSVField(1, sInstruction, "~")
        RaiseEvent eSIPAuxEvent(pelritoUtils.getCSVField(0, sInstruction, ":"), pelritoUtils.getCSVField(1, sInstruction, ":"))
        sNewText = pelritoUtils.getCSVField(0, sText, ".").Trim

        Return sNewText

    End Function
    ''' <summary>
    ''' All seven pickers must have text; an empty result makes DoAcceptProcess keep the panel open.
    ''' Example: pickers showing 0,1,2 and 0,3,4,5 give "012mls 0345yds".
    ''' </summary>
    Private Function CompileMilageDistance() As String
        If cboRailMile1.Text = "" Or _
            cboRailMile2.Text = "" Or _
            cboRailMile3.Text = "" Or _
            cboRailMile4.Text = "" Or _
            cboRailMile5.Text = "" Or _
            cboRailMile6.Text = "" Or _
            cboRailMile7.Text = "" Then

            Return ""
        End If
        Return cboRailMile1.Text & cboRailMile2.Text & cboRailMile3.Text & "mls " & cboRailMile4.Text & cboRailMile5.Text & cboRailMile6.Text & cboRailMile7.Text & "yds"

    End Function
    ''' <summary>
    ''' Called when the rail mileage overlay opens, so each picker starts on its first item.
    ''' </summary>
    Private Sub ClearMilageEntry()
        cboRailMile1.SelectedIndex = 0
        cboRailMile2.SelectedIndex = 0
        cboRailMile3.SelectedIndex = 0
        cboRailMile4.SelectedIndex = 0
        cboRailMile5.SelectedIndex = 0
        cboRailMile6.SelectedIndex = 0
        cboRailMile7.SelectedIndex = 0

    End Sub
    Private _bAddToLearningList As Boolean = False
    Private _bCAPSonly As Boolean = False
    ''' <summary>
    ''' When False, MyValidateNumber accepts any text.
    ''' </summary>
    Private _bFullNumericValidate As Boolean = True
    ''' <summary>
    ''' Allows at most one ".", and "-" or "+" only at index 0, within _iLength characters. Example:
    ''' decimals 2 rejects "1.234" (3 digits after the point), and "1-2" fails on the minus. A
    ''' negative decimals value rejects any point with a message.
    ''' </summary>
    Private Function MyValidateNumber(ByVal sNumber As String) As Boolean

        ' Switched off for BRIRERA configurations in New, and then every value passes.
        If Not _bFullNumericValidate Then Return True

        If pelritoUtils.getCharCount(sNumber, ".") > 1 Then Return False
        If sNumber.LastIndexOf("-") > 0 Then Return False
        If sNumber.LastIndexOf("+") > 0 Then Return False
        If sNumber.Length > _iLength Then Return False

        Dim iPos As Integer
        If _iDecimals > 0 Then

            iPos = sNumber.IndexOf(".")
            If iPos > -1 Then

                If sNumber.Length - (iPos + 1) > _iDecimals Then Return False

            End If
        ElseIf _iDecimals < 0 Then
            iPos = sNumber.IndexOf(".")
            If iPos > -1 Then
                MessageBox.Show("Decimals not allowed", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                Return False
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Stops the timers, then checks rail mileage, filter mode, number rules and "Exact" in that
    ''' order. Next come RFID joining, closing the port, "other" handling and photo saving, then
    ''' hiding unless advancing, newline encoding, caps, instructions, and deletion of a picked
    ''' external photo. The flags are reset before eSIPcomplete is raised. Each early Exit Sub
    ''' leaves the panel open for correction.
    ''' </summary>
    Private Sub DoAcceptProcess(ByVal bAdvance As Boolean)
        TimerBarcode.Enabled = False
        TimerReecentPhotoRefresh.Enabled = False
        If PanelRailMilage.Visible Then
            txtText.Text = CompileMilageDistance()
            If txtText.Text = "" Then
                Exit Sub
            End If
        End If

        ' Filter mode uses the accept to apply the filter and stays open for a row to be picked.
        If _bFilterKeyboardOn Then
            _bFilterKeyboardOn = False
            FilterTheListNow(txtText.Text.ToUpper)
            Exit Sub
        End If

        If _bNumericOnly Then
            If Not MyValidateNumber(txtText.Text) Then Exit Sub

            If Not CheckLimitsOK() Then Exit Sub
        End If

        If _bShowExtactMatchOption Then
            If chkReview.Checked Then
                txtText.Text = "=" & txtText.Text
            End If
        End If

        ' Example: scanned lines "A" and "B" with a trailing newline become "A+B+" and then "A+B".
        If _bIsRFID Then
            txtText.Text = txtText.Text.Replace(Environment.NewLine, "+").Trim("+"c)
        End If

        If Not _Port Is Nothing Then
            DestroyPort()
        End If


        ' Saves the learnt value when asked. In multi-select, a list offering "<Add" is rebuilt
        ' with the typed value added to the current selection, so the new learnt row shows as
        ' marked. Otherwise the typed value is joined onto the saved selection with the separator.
        If _bAddingOtherToList Then
            If _bAddToLearningList Then
                AppendLearningListEntry(_sField, txtText.Text)
            End If
            If _sMultiSepChar <> "" Then
                If _sOriginalList.Contains("<Add") Then
                    ShowList(_sField, If(_sCurrentSelection <> "", _sCurrentSelection & _sMultiSepChar, "") & txtText.Text, lblDesc.Text.Replace("Enter ", ""), _sOriginalList, _sMultiSepChar)
                    Exit Sub
                Else
                    txtText.Text = If(_sCurrentSelection <> "", _sCurrentSelection & _sMultiSepChar, "") & txtText.Text
                End If
            End If
        End If

        TimerNewPhoto.Enabled = False

        ' The preview is visible in camera and sketch modes and after an external list photo is
        ' shown, so each of these runs the photo save step.
        If picPreview.Visible Then
            SavePhotoIntoPlace()
        End If

        picKeyboard.Image = Nothing

        ' Only a non-advancing accept hides the panel here.
        If Not bAdvance Then
            Me.Hide()
        End If
        ' Return text
        txtText.Text = txtText.Text.Replace(Environment.NewLine, "<cr>")
        ' Example: "a" newline "b" newline becomes "a<cr>b<cr>" and then "a<cr>b". The text box
        ' font goes back to Tahoma after the Courier display used for multi-line text.
        If txtText.Text.Contains("<cr>") Then
            If txtText.Text.EndsWith("<cr>") Then
                txtText.Text = txtText.Text.Substring(0, txtText.Text.Length - 4)
            End If

            txtText.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)

        End If

        If _bCAPSonly Then txtText.Text = txtText.Text.ToUpper


        If ContainsInstruction(txtText.Text) Then
            txtText.Text = PerformInstruction(txtText.Text)
        End If
        If _sDeleteMeWhenAccepted <> "" Then
            pelritoUtils.DeleteFile(_sDeleteMeWhenAccepted)
        End If

        ' Reset before the event so that a handler which reopens the panel starts clean.
        _bAddToLearningList = False
        _sOtherStartText = ""
        RaiseEvent eSIPcomplete(True, _sField, txtText.Text, bAdvance)

    End Sub
    Private Sub picNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DoAcceptProcess(True)
    End Sub

    ''' <summary>
    ''' Test hook: a temp "&lt;field&gt;.JPG" (or "DemoPhoto.JPG" for photos) is copied to the
    ''' preview name, and the camera program is not started. TimerNewPhoto then picks it up like a
    ''' real capture.
    ''' </summary>
    Private Function DemoPhotoAvailable() As Boolean
        Dim sDemoFile As String = pelritoUtils.GetTempFolder() & "\" & _sField & ".JPG"

        If Not System.IO.File.Exists(sDemoFile) And Not _bIsSketch Then
            sDemoFile = pelritoUtils.GetTempFolder() & "\DemoPhoto.JPG"
        End If

        If Not System.IO.File.Exists(sDemoFile) Then Return False

        Dim sPreviewFile As String = GetPreviewFileName()
        pelritoUtils.CopyFile(sDemoFile, sPreviewFile)
        Return True

    End Function
    ''' <summary>
    ''' With bClear the clipboard is set to an empty string and "" returned. Otherwise it returns
    ''' the clipboard object's ToString, or "" on any error.
    ''' </summary>
    Private Function GetClipBoard(ByVal bClear As Boolean) As String
        Dim sData As String = ""
        Try
            If bClear Then
                Clipboard.SetDataObject("")
                Return ""
            End If
            sData = Clipboard.GetDataObject().ToString
        Catch
        End Try
        Return sData
    End Function
    ''' <summary>
    ''' Clears the transmit file first, so that only fresh scanner output is read. On PC the scanner
    ''' is started and TimerBarcode polls the file. On devices the file is read right after the
    ''' launch returns. A missing file or "ABORT" leaves the text unchanged, and so does a missing
    ''' scanner program.
    ''' </summary>
    Private Sub StartBarCodeScannerApp(ByVal sDesc As String)
        Dim sXmitFile As String = pelritoUtils.GetTempFolder() & "\BarCodeScanner.TXT"
        pelritoUtils.DeleteFile(sXmitFile)

        If pelritoUtils.isPC() Then
            Dim sApp As String = pelritoUtils.getAppPath() & "\K-Scanner64.exe"
            If Not System.IO.File.Exists(sApp) Then Exit Sub
            pelritoUtils.StartNewApp(sApp, "", True, False, True)
            TimerBarcode.Enabled = True
        Else
            Dim sData As String
            Dim sApp As String = pelritoUtils.getAppPath() & "\K-Scanner.exe"
            If Not System.IO.File.Exists(sApp) Then Exit Sub
            ' Quotes are removed from the description so that it reaches the scanner as one quoted
            ' argument.
            pelritoUtils.StartNewApp(sApp, Chr(34) & sDesc.Replace(Chr(34), "") & Chr(34), True, True, False)
            If Not System.IO.File.Exists(sXmitFile) Then Exit Sub
            sData = pelritoUtils.ReadCompleteFile(sXmitFile)
            If sData = "ABORT" Then Exit Sub
            txtText.Text = sData
        End If
    End Sub
    ''' <summary>
    ''' On PC, later checks override earlier ones: multi-photo beats WiFi, which beats the
    ''' Yuma/G-Camera app, which beats the tablet app. Devices always use pelritoCameraApp.exe.
    ''' </summary>
    Private Sub StartCameraProcess()
        Dim sApp As String = "pelritoCameraApp.exe"

        If pelritoUtils.isPC() Then
            sApp = "pelritoTabletCameraApp.exe"
            If System.IO.File.Exists("c:\program files\Trimble\Camera\Yuma2Camera.exe") Then
                sApp = "pelritoYumaCameraApp.exe"
            End If
            If System.IO.File.Exists("C:\Program Files\GTC\G-Camera\G-Camera.exe") Then
                sApp = "pelritoYumaCameraApp.exe"
            End If
            If lblDesc.Text.ToLower.Contains("wifi") Then
                sApp = "pelritoWifiCameraApp.exe"
            End If
            If _bMultiYumaPhoto Then
                sApp = "pelritoMultiCameraApp.exe"
            End If
        End If

        sApp = pelritoUtils.getAppPath() & "\" & sApp
        If Not System.IO.File.Exists(sApp) Then
            MessageBox.Show("Camera App Not Found:" & Environment.NewLine & sApp)
            Exit Sub
        End If

        ' The timer starts with _bWatchForFileUpdate off, so it waits for the preview file, not
        ' for the edit marker.
        lblCameraStart.Text = "Activating..."
        lblCameraStart.Refresh()
        TimerNewPhoto.Enabled = True
        _bWatchForFileUpdate = False

        ' When a demo photo was copied in, the camera program is not started.
        If DemoPhotoAvailable() Then Exit Sub

        pelritoUtils.StartNewApp(sApp, "", True, False, False)
    End Sub
    ''' <summary>
    ''' Opens the sketch program. When the target exists, or a temp "&lt;field&gt;.JPG" can be
    ''' copied into it, the program opens that file for editing and the timer waits for the update
    ''' marker. Otherwise a blank sketch is opened and the timer waits for the sketch preview file.
    ''' </summary>
    Private Sub StartScratchPadProcess()
        Dim bExisting As Boolean
        Dim sApp As String, sTempSketch As String

        ' Raised first so that the host can write out current values before the external program
        ' runs.
        RaiseEvent eDumpRequest()

        lblCameraStart.Text = "Loading..."
        lblCameraStart.Refresh()
        sApp = pelritoUtils.getAppPath() & "\pelritoSketch.exe"
        _bWatchForFileUpdate = False
        bExisting = False

        If System.IO.File.Exists(_sTargetFileName) Then
            bExisting = True
        Else
            sTempSketch = pelritoUtils.GetTempFolder() & "\" & _sField & ".JPG"
            If System.IO.File.Exists(sTempSketch) Then
                pelritoUtils.CopyFile(sTempSketch, _sTargetFileName)
                txtText.Text = System.IO.Path.GetFileName(_sTargetFileName)
                picPreview.Tag = _sTargetFileName
                bExisting = True
            End If
        End If

        If Not bExisting Then
            _iSketchCount += 1
            pelritoUtils.StartNewApp(sApp, "", True, False, False)
        Else
            ' The stale marker is removed before launch so the timer reacts only to this edit.
            System.IO.File.Delete(GetUpdatedFileMarkerFileName())
            _iSketchCount += 1
            _bWatchForFileUpdate = True
            pelritoUtils.StartNewApp(sApp, Chr(34) & _sTargetFileName & Chr(34), True, False, False)
        End If

        TimerNewPhoto.Enabled = True
    End Sub
    ''' <summary>
    ''' True when the file is absent afterwards. A delete that throws or leaves the file behind
    ''' returns False.
    ''' </summary>
    Private Function EnsureFileDeleted(ByVal sFile As String) As Boolean
        Try
            If System.IO.File.Exists(sFile) Then
                System.IO.File.Delete(sFile)
                If System.IO.File.Exists(sFile) Then Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the preview name and starts the camera or sketch program. On the first relaunch after
    ''' a blank sketch (count 1), the finished preview is copied into the target first. Example: the
    ''' first tap draws into pelritoSketch.jpg; the next tap copies it to the target, and
    ''' StartScratchPadProcess then opens the target for editing.
    ''' </summary>
    Private Sub PrepareStartCamera(ByVal bClearOriginal As Boolean)
        Dim sPreviewFile As String = GetPreviewFileName()

        If _bIsSketch And _iSketchCount = 1 AndAlso System.IO.File.Exists(sPreviewFile) Then
            pelritoUtils.CopyFile(sPreviewFile, _sTargetFileName)
            picPreview.Tag = _sTargetFileName
            txtText.Text = System.IO.Path.GetFileName(_sTargetFileName)
        End If

        ' A preview that cannot be deleted would make the timer report the old photo as new, so
        ' nothing starts.
        If Not EnsureFileDeleted(sPreviewFile) Then
            MessageBox.Show("Unable To Clear Preview Photo")
            Exit Sub
        End If

        If Not _bIsSketch Then
            ' bClearOriginal False, used by "another", keeps the current value and preview while
            ' the next photo is taken.
            If bClearOriginal Then
                txtText.Text = ""
                picPreview.Image = Nothing
            End If
            StartCameraProcess()
        Else
            StartScratchPadProcess()
        End If
    End Sub
    Private Sub panelCamera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelCamera.Click
        PrepareStartCamera(True)
    End Sub
    ''' <summary>
    ''' Copy-then-delete move. It returns False when the source is missing, the destination cannot
    ''' be cleared, or the copy fails (which shows a message). The result of deleting the source is
    ''' not checked.
    ''' </summary>
    Private Function NiceFileMove(ByVal sFile As String, ByVal sNewFile As String) As Boolean
        If Not System.IO.File.Exists(sFile) Then Return False
        If Not EnsureFileDeleted(sNewFile) Then Return False

        Try
            System.IO.File.Copy(sFile, sNewFile)
        Catch ex As Exception
            MessageBox.Show("File Move Failed" & Environment.NewLine & sNewFile & Environment.NewLine & ex.Message)
        End Try

        If Not System.IO.File.Exists(sNewFile) Then Return False

        EnsureFileDeleted(sFile)
        Return True
    End Function
    ''' <summary>
    ''' Tag keeps the loaded path for markup and reload. On devices the box keeps its height and its
    ''' width follows the image's aspect, centred. Example: 640x480 in a box 300 high gives a width
    ''' of 400. Any failure returns False.
    ''' </summary>
    Private Function LoadImage(ByVal pic As PictureBox, ByVal sPreviewFile As String) As Boolean
        Try
            If pelritoUtils.isPC() Then
                Using sr As New System.IO.StreamReader(sPreviewFile)
                    pic.Image = New Bitmap(sr.BaseStream)
                End Using
            Else
                Dim dRatio As Double
                Using sr As New System.IO.StreamReader(sPreviewFile)
                    pic.Image = New Bitmap(sr.BaseStream)
                End Using
                dRatio = pic.Image.Width / pic.Image.Height
                pic.Width = pic.Height * dRatio
                pic.Left = (Me.Width - pic.Width) / 2
            End If
            pic.Tag = sPreviewFile
        Catch
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' EXTERNALPHOTOFOLDER holds a folder and a file pattern together. Otherwise devices watch
    ''' "20*.jpg" in the documents folder and PC watches "picture*.jpg" in the camera roll. The last
    ''' listed match is copied to the preview name and every match is deleted, so each photo is
    ''' taken once.
    ''' </summary>
    Private Function CheckForNewPhoto(ByVal sPreviewPhoto As String) As Boolean
        Dim bResult As Boolean
        Dim sExternalFolder As String = pelritoUtils.GetConfigSetting("EXTERNALPHOTOFOLDER")
        Dim sFiles() As String
        Dim sFolder As String, sPattern As String

        If sExternalFolder <> "" Then
            sFolder = System.IO.Path.GetDirectoryName(sExternalFolder)
            sPattern = System.IO.Path.GetFileName(sExternalFolder)
        ElseIf Not pelritoUtils.isPC() Then
            sFolder = "\my documents"
            sPattern = "20*.jpg"
        Else
            sFolder = pelritoUtils.GetMyDocsFolder().Replace("\Documents", "") & "\Pictures\Camera Roll"
            sPattern = "picture*.jpg"
        End If

        If Not System.IO.Directory.Exists(sFolder) Then Return False
        sFiles = System.IO.Directory.GetFiles(sFolder, sPattern)
        If sFiles.Count <= 0 Then Return False

        ' Polling pauses while the copy runs and resumes afterwards, so the preview check in the
        ' same tick can pick up the new file.
        TimerNewPhoto.Enabled = False
        pelritoUtils.PlaySoundFile("CameraClick.WAV")
        lblCameraStart.Text = "Loading..."
        lblCameraStart.Refresh()
        picPreview.Image = Nothing
        pelritoUtils.pauseForSecs(1)
        System.IO.File.Copy(sFiles(sFiles.Count - 1), sPreviewPhoto, True)
        pelritoUtils.DeleteFiles(sFolder, sPattern)
        TimerNewPhoto.Enabled = True

        Return bResult
    End Function
    ''' <summary>
    ''' Applies only in pocket or simple multi modes. It swaps the single camera button for a delete
    ''' button and an add-another button, placed side by side.
    ''' </summary>
    Private Sub ShowAddOption()
        If Not _bMultiPocketPhotos And Not _bSimpleMulti Then Exit Sub

        panelCamera.Left = mButtonCancel.Width / 4
        panelDel.Left = panelCamera.Left
        panelDel.Top = panelCamera.Top
        panelAnother.Left = panelDel.Left + panelDel.Width + 2
        panelAnother.Top = panelCamera.Top
        panelCamera.Visible = False
        panelAnother.Visible = True
        panelDel.Visible = True
    End Sub
    ''' <summary>
    ''' Covers three watches. External cameras feed the preview from their folder. A sketch abort
    ''' marker resets the button. Then the preview watch and the edit-marker watch exclude each
    ''' other through the ElseIf: one reloads an edited image, the other loads a new capture.
    ''' </summary>
    Private Sub TimerNewPhoto_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerNewPhoto.Tick
        Dim sPreviewFile As String = GetPreviewFileName()

        If _bExternalCamera Then
            CheckForNewPhoto(sPreviewFile)
        End If

        If _bIsSketch Then
            If System.IO.File.Exists(pelritoUtils.GetTempFolder() & "\SketchAbortMarker.txt") Then
                lblCameraStart.Text = "Open Sketchpad"
                lblCameraStart.Refresh()
                pelritoUtils.DeleteFile(pelritoUtils.GetTempFolder() & "\SketchAbortMarker.txt")
                TimerNewPhoto.Enabled = False
            End If
        End If

        If _bWatchForFileUpdate Then
            If System.IO.File.Exists(GetUpdatedFileMarkerFileName()) Then
                TimerNewPhoto.Enabled = False
                System.IO.File.Delete(GetUpdatedFileMarkerFileName())
                LoadImage(picPreview, CStr(picPreview.Tag))
                If _bIsSketch Then
                    lblCameraStart.Text = "Open Sketchpad"
                Else
                    lblCameraStart.Text = "Activate Camera"
                End If
            End If
        ElseIf System.IO.File.Exists(sPreviewFile) Then
            Try
                ' Polling stops first so that the load, sound and pause cannot run again on the
                ' next tick. A later capture needs another launch to start the timer again.
                TimerNewPhoto.Enabled = False
                pelritoUtils.PlaySoundFile("CameraClick.WAV")
                lblCameraStart.Text = "Loading..."
                lblCameraStart.Refresh()
                picPreview.Image = Nothing
                pelritoUtils.pauseForSecs(1)

                ' In Yuma multi mode the preview file only holds the photo count. The first photo
                ' is the preview name plus "1", e.g. pelritoPreview1.JPG.
                If _bMultiYumaPhoto Then
                    sPreviewFile = System.IO.Path.GetDirectoryName(sPreviewFile) & "\" & System.IO.Path.GetFileNameWithoutExtension(sPreviewFile) & "1.JPG"
                End If

                Dim bLoaded As Boolean = LoadImage(picPreview, sPreviewFile)

                If _bIsSketch Then
                    lblCameraStart.Text = "Open Sketchpad"
                Else
                    lblCameraStart.Text = "Activate Camera"
                    lnkMarkup.Visible = True
                End If

                If Not bLoaded Then
                    lblCameraStart.Text = "To big to preview"
                    lblCameraStart.Refresh()
                End If

                ' Multi-camera captures and Quick Photo fields accept without advancing as soon as
                ' the preview is loaded.
                If _bMultiYumaPhoto Then
                    DoAcceptProcess(False)
                End If

                If lblDesc.Text.Contains("Quick Photo") Then
                    DoAcceptProcess(False)
                End If

                ' Moving the capture out of the preview name lets the next "another" reuse that
                ' name.
                If _bSimpleMulti Then
                    AddToListOfPhoto()
                End If

                ShowAddOption()
            Catch
            End Try
        End If
    End Sub
    Private Sub Add1Day_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddDayToCurrent(1)
    End Sub
    Private Sub Sub1Day_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddDayToCurrent(-1)
    End Sub

    ''' <summary>
    ''' On PC the keyboard image is doubled, and the labels on the camera, add, remove and day-step
    ''' panels get the panel click handlers, so taps on the labels act like taps on the panels.
    ''' Lanvivan workflows write "DEFAULT" to CameraRes.txt at start-up.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        If pelritoUtils.isPC() Then
            picKeyboard.Size = New Size(picKeyboard.Width * 2, picKeyboard.Height * 2)
            txtText.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
            gridList.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
            AddHandler lblCameraStart.Click, AddressOf panelCamera_Click
            AddHandler lblAdd.Click, AddressOf panelAnother_Click
            AddHandler lblRemove.Click, AddressOf panelDel_Click
            AddHandler Label1.Click, AddressOf Sub1Day_Click
            AddHandler Label2.Click, AddressOf Add1Day_Click
        End If

        If pelritoUtils.GetConfigSetting("WORKFLOW") = "Lanvivan" Then
            _bLanviVan = True
            pelritoUtils.WriteCompleteFile("\CameraRes.txt", "DEFAULT")
        End If

        ' BRIRERA configurations drop the Enter/Select/Take prefixes and the number format checks.
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("BRIRERA") Then
            _bUseTypeDescriptors = False
            _bFullNumericValidate = False
        End If
    End Sub

    Private Sub mButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButtonCancel.Click

    End Sub
    ''' <summary>
    ''' Stops every timer, closes any serial port and hides the panel before it raises the
    ''' not-accepted event with an empty value.
    ''' </summary>
    Private Sub mButtonCancel_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonCancel.eClicked
        TimerNewPhoto.Enabled = False
        TimerBarcode.Enabled = False
        TimerReecentPhotoRefresh.Enabled = False
        picKeyboard.Image = Nothing
        _sOtherStartText = ""

        If Not _Port Is Nothing Then
            DestroyPort()
        End If

        Me.Hide()
        RaiseEvent eSIPcomplete(False, _sField, "", False)
    End Sub
    Private Sub mButtonAccept_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonAccept.eClicked
        DoAcceptProcess(False)
    End Sub
    Private Sub mButtonNext_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonNext.eClicked
        DoAcceptProcess(True)
    End Sub
    Private Sub picKeyboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picKeyboard.Click

    End Sub
    ''' <summary>
    ''' Mode 0 loads the letter image. Any other mode loads the digit image when shift is off and
    ''' the symbol image when it is on. Letter-page shift is shown only by the dot in
    ''' picKeyboard_Paint.
    ''' </summary>
    Private Sub SetKeyboardImage(ByVal iMode As Integer)

        If iMode = 0 Then
            picKeyboard.Image = Nothing

            picKeyboard.Image = New Bitmap(pelritoUtils.GetMyMobileResourcesFile("ABC.png").Replace("\", "/"))
        Else
            If _iShift = 0 Then
                picKeyboard.Image = Nothing

                picKeyboard.Image = New Bitmap(pelritoUtils.GetMyMobileResourcesFile("123.png").Replace("\", "/"))
            Else
                picKeyboard.Image = Nothing
                picKeyboard.Image = New Bitmap(pelritoUtils.GetMyMobileResourcesFile("SYM.png").Replace("\", "/"))
            End If
        End If
        picKeyboard.Refresh()

    End Sub
    Dim _bShowExtactMatchOption As Boolean = False
    Dim _iReadOnlyClickCnt As Integer = 0
    ''' <summary>
    ''' Digits, "-", "." and "+" are the keys allowed on the keyboard in numeric-only mode.
    ''' </summary>
    Private Function ValidDigit(ByVal k As String)
        Dim sValid As String = "0123456789" & _
                               "-" & _
                               "." & _
                               "+"

        If sValid.IndexOf(k) > -1 Then Return True

        Return False
    End Function
    Dim _bAlwaysWildSearch As Boolean = False
    ''' <summary>
    ''' Symbol mapping used on the numeric page when shift is on. Example: "+" gives "@" and "."
    ''' gives "/". Digits and unlisted keys pass through unchanged.
    ''' </summary>
    Private Function ToSymbol(ByVal k As String) As String
        If k = "+" Then Return "@"
        If k = "*" Then Return "$"
        If k = "!" Then Return "£"
        If k = "=" Then Return "%"
        If k = "(" Then Return "&"
        If k = ")" Then Return ";"
        If k = "#" Then Return "~"
        If k = "-" Then Return "\"
        If k = "." Then Return "/"


        Return k
    End Function
    ''' <summary>
    ''' Decodes a tap on a 4-row by 10-column image. The row is Y divided by a quarter of the
    ''' height. x first holds the key width and is then reused as the column index. Rows with an
    ''' offset shift by half a key. Example: width 480 gives 48-pixel keys; a tap at X 100 on the
    ''' letter page's second row gives floor((100 - 24) / 48) = 1, which is "s".
    ''' </summary>
    Private Sub picKeyboard_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picKeyboard.MouseUp

        Try
            Dim x, y As Integer
            Dim iRowHeight As Integer

            Dim sLine As String
            ' Taps are ignored entirely while read-only.
            iRowHeight = picKeyboard.Height / 4
            x = picKeyboard.Width / 10
            If _bReadOnly Then Exit Sub

            If _isABC Then

                Dim r1 As String = "qwertyuiop"
                Dim r2 As String = "asdfghjkll"
                Dim r3 As String = "^zxcvbnm##"
                Dim r4 As String = "1; .<<<<<<"
                sLine = ""

                ' A tap on the very bottom edge can give row 4, leaving sLine empty. Substring
                ' then throws and the Catch drops the tap.
                y = Math.Floor(e.Y / iRowHeight)

                If y = 0 Then
                    x = Math.Floor(e.X / x)
                    sLine = r1
                ElseIf y = 1 Then
                    x = Math.Floor((e.X - (x / 2)) / x)
                    sLine = r2
                ElseIf y = 2 Then
                    x = Math.Floor((e.X - (x / 2)) / x)

                    sLine = r3
                ElseIf y = 3 Then
                    ' The bottom row has keys of unequal width, so it uses ranges. Example: X 100
                    ' over 48 gives 2.08, which picks column 1, ";". The ranges up to 3.5 and 6.5
                    ' cover the wide space key.
                    Dim xx As Single = CSng(e.X) / x
                    If xx <= 2 Then
                        x = 0
                    ElseIf xx <= 3.5 Then
                        x = 1
                    ElseIf xx <= 6.5 Then
                        x = 2
                    ElseIf xx <= 8 Then
                        x = 3
                    Else
                        x = 4
                    End If

                    sLine = r4
                End If

                ' Clamping keeps taps past either edge on the outermost key.
                If x > 9 Then x = 9
                If x < 0 Then x = 0

                Dim s As String

                s = sLine.Substring(x, 1)

                If s = "<" Then
                    RemoveKey()
                    Exit Sub
                End If


                ' Shift cycles 0, 1, 2 and back to 0. Caps-only fields cannot leave the locked
                ' state.
                If s = "^" Then
                    If _bCAPSonly Then Exit Sub

                    _iShift = _iShift + 1
                    If _iShift > 2 Then
                        _iShift = 0
                    End If
                    picKeyboard.Refresh()

                    Exit Sub
                End If
                ' A "No" to the clear prompt falls through without changing the text.
                If s = "#" Then
                    If MessageBox.Show("Please confirm, fully reset text", "Text Entry", _
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                        txtText.Text = ""
                        Exit Sub
                    End If
                ElseIf s = "1" Then
                    _isABC = False
                    SetKeyboardImage(1)
                    Exit Sub
                Else
                    ' One-shot shift drops back to 0 after one character.
                    If _iShift = 1 Or _iShift = 2 Then
                        s = s.ToUpper
                    End If

                    If _iShift = 1 Then
                        _iShift = 0
                        picKeyboard.Refresh()
                    End If

                    InsertKey(s)
                    Exit Sub

                End If

            Else

                ' Repeated characters mark keys two columns wide. Every row, including the top
                ' one, is offset by half a key.
                Dim r1 As String = "+112233*!!"
                Dim r2 As String = "=445566())"
                Dim r3 As String = "^778899#\\"
                Dim r4 As String = "A-0.<<<<<<"
                sLine = ""

                y = Math.Floor(e.Y / iRowHeight)

                If y = 0 Then
                    x = Math.Floor((e.X - (x / 2)) / x)
                    sLine = r1
                ElseIf y = 1 Then
                    x = Math.Floor((e.X - (x / 2)) / x)
                    sLine = r2
                ElseIf y = 2 Then
                    x = Math.Floor((e.X - (x / 2)) / x)

                    sLine = r3
                ElseIf y = 3 Then
                    Dim xx As Single = CSng(e.X) / x
                    If xx <= 2 Then
                        x = 0
                    ElseIf xx <= 3.5 Then
                        x = 1
                    ElseIf xx <= 6.5 Then
                        x = 2
                    ElseIf xx <= 8 Then
                        x = 3
                    Else
                        x = 4
                    End If

                    sLine = r4
                End If

                If x > 9 Then x = 9
                If x < 0 Then x = 0

                Dim s As String

                s = sLine.Substring(x, 1)

                If s = "<" Then
                    RemoveKey()
                    Exit Sub
                End If

                If s = "^" Then
                    If _bCAPSonly Then Exit Sub
                    _iShift = _iShift + 1
                    If _iShift > 2 Then
                        _iShift = 0
                    End If
                    SetKeyboardImage(1)
                    Exit Sub
                End If
                ' "\" clears the text without asking. "A" returns to letters, except in
                ' numeric-only mode.
                If s = "\" Then
                    txtText.Text = ""
                    Exit Sub
                ElseIf s = "A" Then

                    If _bNumericOnly Then Exit Sub
                    _isABC = True
                    SetKeyboardImage(0)
                    Exit Sub
                Else
                    ' The digit check runs before the symbol mapping, so numeric-only fields
                    ' cannot receive symbols.
                    If _bNumericOnly And Not ValidDigit(s) Then
                        Exit Sub
                    End If

                    If _iShift = 1 Or _iShift = 2 Then
                        s = ToSymbol(s)
                    End If

                    If _iShift = 1 Then
                        _iShift = 0
                        SetKeyboardImage(1)
                    End If

                    InsertKey(s)

                    ' Example: typing 1 then 2 in a time field gives "12", and ":" is added. Date
                    ' fields get "/" after the 2nd and 5th characters.
                    If _bIsTime = True Then
                        If txtText.Text.Length = 2 Then
                            InsertKey(":")
                        End If

                    End If

                    If _bIsDate = True Then
                        If txtText.Text.Length = 2 Or _
                            txtText.Text.Length = 5 Then
                            InsertKey("/")
                        End If
                    End If

                End If


            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Draws no dot when shift is off. The dot is blue for one-shot and yellow for locked, at a
    ''' fixed spot near the lower left of the image.
    ''' </summary>
    Private Sub picKeyboard_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picKeyboard.Paint
        Dim uColor As Color = Color.Red
        If _iShift = 0 Then
            Return
        End If
        If _iShift = 1 Then
            uColor = Color.Blue
        End If
        If _iShift = 2 Then
            uColor = Color.Yellow
        End If
        Dim uSz, ux, uy As Integer
        uSz = pelritoUtils.pixels(16 * 0.8)
        ux = pelritoUtils.pixels(5 * 1.2)
        uy = pelritoUtils.pixels(186)
        e.Graphics.FillEllipse(New SolidBrush(uColor), ux, uy, uSz, uSz)

    End Sub


    Private Sub lblCameraStart_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCameraStart.ParentChanged

    End Sub

    Private Sub panelCamera_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelCamera.GotFocus

    End Sub
    ''' <summary>
    ''' ShowSIP does not clear this, so it applies to every later show until it is set again or
    ''' lifted by three clicks on the panel.
    ''' </summary>
    Public Sub SetReadOnly(ByVal bReadOnly As Boolean)
        _bReadOnly = bReadOnly
    End Sub

    Private Sub lblDesc_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDesc.ParentChanged

    End Sub

    ''' <summary>
    ''' Opens the sketch program on an existing photo and sets the timer to wait for the update
    ''' marker. It then reloads the file named in picPreview.Tag. Nothing happens unless both the
    ''' program and the photo exist.
    ''' </summary>
    Private Sub MarkupJPG(ByVal sJPG As String)

        Dim sApp As String

        RaiseEvent eDumpRequest()

        sApp = pelritoUtils.getAppPath & "\pelritoSketch.exe"
        If System.IO.File.Exists(sApp) And System.IO.File.Exists(sJPG) Then
            System.IO.File.Delete(GetUpdatedFileMarkerFileName)
            pelritoUtils.StartNewApp(sApp, Chr(34) & sJPG & Chr(34), True, False, False)
            TimerNewPhoto.Enabled = True
            _bWatchForFileUpdate = True
        End If

    End Sub

    Private Sub lnkMarkup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkMarkup.Click

        MarkupJPG(CStr(picPreview.Tag))

    End Sub
    Private Sub FilterList()

    End Sub
    ''' <summary>
    ''' Switches to a 10-character text entry. The next accept filters rows by prefix, or by
    ''' substring when the text starts with "*".
    ''' </summary>
    Private Sub lnkFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkFilter.Click
        FilterList()
        ShowText(_sField, "", "", 10)
        _bFilterKeyboardOn = True
    End Sub

    Private Sub mButtonAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButtonAccept.Click

    End Sub
    ''' <summary>
    ''' Checks keys typed on a hardware keyboard. Control characters such as backspace pass; unlike
    ''' ValidDigit, "+" does not.
    ''' </summary>
    Private Function ValidNumeric(ByVal c As Char) As Boolean
        If Char.IsDigit(c) Then Return True
        If c.ToString = "-" Then Return True
        If c.ToString = "." Then Return True
        If Char.IsControl(c) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Both checks can fire for the same key. Handled stops the character from reaching the box.
    ''' </summary>
    Private Sub txtText_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtText.KeyPress
        If _bReadOnly Then
            MessageBox.Show("Text entry is Readonly", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            e.Handled = True
        End If

        If _bNumericOnly And Not ValidNumeric(e.KeyChar) Then
            MessageBox.Show("Numeric entry only", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter accepts with advance. In RFID mode each "|" from the reader restarts a short timer,
    ''' and when that timer fires the pipes become line breaks.
    ''' </summary>
    Private Sub txtText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtText.KeyUp
        If e.KeyValue = Keys.Enter Then
            DoAcceptProcess(True)
        Else
            If _bIsRFID And e.KeyValue = Keys.OemPipe Then
                TimerRFIDClean.Enabled = False
                pelritoUtils.PlaySoundFile("Laser.WAV")
                TimerRFIDClean.Enabled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Example: "A|B|" becomes "A", "B" and an empty last line, and accept later joins them as
    ''' "A+B".
    ''' </summary>
    Private Sub TimerRFIDClean_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRFIDClean.Tick
        TimerRFIDClean.Enabled = False
        txtText.Text = txtText.Text.Replace("|", Environment.NewLine)

    End Sub
    ''' <summary>
    ''' Opens the port at 9600 baud, 8 data bits, no parity and one stop bit, reusing any existing
    ''' port object. The text box shows the outcome; "Waiting..." means the port is open.
    ''' </summary>
    Private Sub OpenPort(ByVal sPort As String)

        _sComBuffer = ""

        If _Port Is Nothing Then
            Try
                _Port = New System.IO.Ports.SerialPort(sPort, 9600, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
            Catch
                _Port = Nothing
            End Try

        End If
        If _Port Is Nothing Then

            txtText.Text = "Port Creation Failure"

            Exit Sub
        End If

        Try
            _Port.Open()
        Catch
            If _Port.IsOpen = False Then
                txtText.Text = "Port Open Failed"
                Exit Sub
            End If
        End Try


        If _Port.IsOpen = False Then
            txtText.Text = "Port Not Open"

            Exit Sub
        End If
        txtText.Text = "Waiting..."

    End Sub
    Private _sComBuffer As String = ""
    ''' <summary>
    ''' Shows the whole buffer with commas turned into ";", cut at the first "*" when that is not
    ''' the first character. Example: "12,34*X" becomes "12;34". Only OpenPort clears the buffer, so
    ''' readings add up.
    ''' </summary>
    Private Sub UpdateMainTextBox()
        txtText.Text = _sComBuffer.Replace(",", ";")
        Dim ip As Integer

        ip = txtText.Text.IndexOf("*")
        If ip > 0 Then
            txtText.Text = txtText.Text.Substring(0, ip)
        End If
        pelritoUtils.PlaySoundFile("Laser.WAV")

    End Sub
    Private WithEvents _Port As System.IO.Ports.SerialPort = Nothing
    ''' <summary>
    ''' Runs on a worker thread. Carriage returns and line feeds are dropped, and the text box
    ''' update is posted to the UI thread.
    ''' </summary>
    Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _Port.DataReceived
        If e.EventType = IO.Ports.SerialData.Chars Then
            Try
                While _Port.BytesToRead > 0
                    Dim c As Integer = _Port.ReadByte()
                    If c <> 10 And c <> 13 Then
                        _sComBuffer = _sComBuffer & Convert.ToChar(c)
                    End If
                End While

            Catch
            End Try
            If txtText.InvokeRequired Then
                txtText.BeginInvoke(New MethodInvoker(AddressOf UpdateMainTextBox))
            Else
                UpdateMainTextBox()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes an open port and waits a second before dropping the object, so the next OpenPort
    ''' builds a new port.
    ''' </summary>
    Private Sub DestroyPort()
        If _Port Is Nothing Then Exit Sub

        If _Port.IsOpen Then

            _Port.Close()
            pelritoUtils.pauseForSecs(1)
        End If

        _Port = Nothing

    End Sub
    Public Sub OpenComPort(ByVal sPort As String)
        OpenPort(sPort)
    End Sub

    Private Sub panelEasyDate_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelEasyDate.GotFocus
    End Sub
    ''' <summary>
    ''' Reads the current text as a date, moves it by the given number of days and writes it back in
    ''' the standard format.
    ''' </summary>
    Private Sub AddDayToCurrent(ByVal dInc As Double)
        Dim dCurrent As Date

        dCurrent = pelritoUtils.ToDate(txtText.Text)
        dCurrent = dCurrent.AddDays(dInc)

        txtText.Text = pelritoUtils.StandardDate(dCurrent, False)
    End Sub
    ''' <summary>
    ''' Read-only mode ignores taps on the strip.
    ''' </summary>
    Private Sub panelEasyDate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panelEasyDate.MouseUp

        If _bReadOnly Then Exit Sub


        If e.X < (panelEasyDate.Width / 2) Then
            AddDayToCurrent(-1)
        Else
            AddDayToCurrent(1)
        End If

    End Sub


    Private Sub Label1_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.ParentChanged

    End Sub
    ''' <summary>
    ''' Full paths of the photos in a multi-photo value: job-folder files loaded from the existing
    ''' value, or stored temp captures.
    ''' </summary>
    Private _sListOfAddtionalPhotos As New List(Of String)

    ''' <summary>
    ''' Entries without a "." are skipped. The rest are resolved against the current job's folder.
    ''' </summary>
    Private Sub LoadAdditionalArray(ByVal sExisitngPhotoName As String)
        Dim sList() As String
        Dim sJobPath As String
        sList = sExisitngPhotoName.Split(";"c)

        sJobPath = System.IO.Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob)
        _sListOfAddtionalPhotos.Clear()
        For Each s As String In sList
            s = s.Trim
            If s.Contains(".") Then
                _sListOfAddtionalPhotos.Add(sJobPath & "\" & s)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Moves the fresh capture out of the preview name to a name from MkUnique in the same folder,
    ''' and adds it to the list whether or not the move succeeded.
    ''' </summary>
    Private Sub AddToListOfPhoto()
        Dim sTmpFile As String = GetPreviewFileName()
        Dim sTmpFile2 As String
        Dim dLastDate As Date = Nothing

        sTmpFile2 = pelritoUtils.MkUnique(System.IO.Path.GetDirectoryName(sTmpFile) & "\storedjpg.jpg")

        NiceFileMove(sTmpFile, sTmpFile2)

        _sListOfAddtionalPhotos.Add(sTmpFile2)


    End Sub
    ''' <summary>
    ''' Passes False so that the current value and preview stay on screen while the next photo is
    ''' taken.
    ''' </summary>
    Private Sub panelAnother_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelAnother.Click

        Dim sTempPreview As String = GetPreviewFileName()

        PrepareStartCamera(False)

    End Sub

    Private Sub panelAnother_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelAnother.GotFocus

    End Sub

    Private Sub Label3_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAdd.ParentChanged

    End Sub

    Private Sub chkReview_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkReview.CheckStateChanged

    End Sub

    ''' <summary>
    ''' Raises "Review" with the box state even when the box is labelled "Exact".
    ''' </summary>
    Private Sub chkReview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReview.Click
        Dim sNewValue As String = "False"
        If chkReview.CheckState = CheckState.Checked Then
            sNewValue = "True"
        End If
        RaiseEvent eSIPAuxEvent("Review", sNewValue)
    End Sub

    ''' <summary>
    ''' Must be set before the "other" row is tapped, because accept and cancel clear it.
    ''' </summary>
    Public Sub SetOtherTextDefaultValue(ByVal s As String)
        _sOtherStartText = s
    End Sub

    Private Sub lblRemove_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRemove.ParentChanged

    End Sub
    ''' <summary>
    ''' Removes only the last entry from the list; its file stays on disk. The new last photo is
    ''' previewed, or the value and preview are cleared when the list is empty.
    ''' </summary>
    Private Sub DeleteAPhoto()
        If _sListOfAddtionalPhotos.Count <= 0 Then Exit Sub

        _sListOfAddtionalPhotos.RemoveAt(_sListOfAddtionalPhotos.Count - 1)
        If _sListOfAddtionalPhotos.Count > 0 Then
            Dim sFile As String = _sListOfAddtionalPhotos(_sListOfAddtionalPhotos.Count - 1)
            If System.IO.File.Exists(sFile) Then
                Try
                    LoadImage(picPreview, sFile)
                Catch

                End Try
            End If

        Else
            picPreview.Image = Nothing
            picPreview.Tag = ""
            txtText.Text = ""
        End If


    End Sub
    Private Sub panelDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelDel.Click

        DeleteAPhoto()

    End Sub

    Private Sub panelDel_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelDel.GotFocus

    End Sub

    Private Sub txtText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText.TextChanged

    End Sub

    Private Sub mButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButtonNext.Click

    End Sub

    ''' <summary>
    ''' Each tick plays the click sound and copies the scanner's transmit file into the text box
    ''' whenever the file exists.
    ''' </summary>
    Private Sub TimerBarcode_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerBarcode.Tick
        Dim sXmitFile As String
        Dim sData As String

        pelritoUtils.PlaySoundFile("CameraClick.WAV")


        sXmitFile = pelritoUtils.GetTempFolder() & "\BarCodeScanner.TXT"
        If Not System.IO.File.Exists(sXmitFile) Then Exit Sub

        sData = pelritoUtils.ReadCompleteFile(sXmitFile)

        txtText.Text = sData

    End Sub

    ''' <summary>
    ''' Starts the AirCam program and polls for its marker so the list can be refreshed.
    ''' </summary>
    Private Sub lnkAirCam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAirCam.Click

        Dim sExe As String = pelritoUtils.getAppPath & "\AirCam\pelritoAirPhoto.exe"
        pelritoUtils.StartNewApp(sExe, "", True, False, False)
        TimerReecentPhotoRefresh.Enabled = True

    End Sub
    Dim _biSRecentPhotoListField As Boolean = False

    Private Sub lnkClosePreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClosePreview.Click
        lnkClosePreview.Visible = False
        picPreview.Visible = False

    End Sub

    ''' <summary>
    ''' A marker file means new recent photos are available. It is deleted, and the host is asked
    ''' through eSIPAuxEvent to refresh, for example with ReloadList.
    ''' </summary>
    Private Sub TimerReecentPhotoRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerReecentPhotoRefresh.Tick
        Dim sFile As String = pelritoUtils.getAppPath & "\AirCam\pelritoAirPhoto.mrk"
        If Not System.IO.File.Exists(sFile) Then Exit Sub
        pelritoUtils.DeleteFile(sFile)
        RaiseEvent eSIPAuxEvent(_sField, "!RECENTPHOTOUPDATE")


    End Sub
    ''' <summary>
    ''' Replaces the rows only: no lookups, learnt entries, current-value marks or font changes are
    ''' applied.
    ''' </summary>
    Public Sub ReloadList(ByVal sList As String)
        Dim iPtr As Integer
        Dim sParameters() As String
        sParameters = sList.Split(","c)
        iPtr = sParameters.GetLength(0)
        gridList.Rows.Clear()
        For i As Integer = 0 To iPtr - 1
            Dim sLine As String = sParameters(i)
            If sLine <> "" Then
                AddGridListRow(sLine)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every multi-select mark, the active row, the value and the preview.
    ''' </summary>
    Private Sub lnkClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClear.Click
        gridList.ActiveRowIndex = -1

        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows

            If row.Item(0).ToString.StartsWith("+") Then
                row.Item(0) = " " & row.Item(0).ToString.Substring(1)

            End If
        Next
        gridList.Refresh()

        picPreview.Image = Nothing
        txtText.Text = ""

    End Sub
End Class
