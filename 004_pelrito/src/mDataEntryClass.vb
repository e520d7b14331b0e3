' Shows a feature's attributes in a grid with two rows per field and opens an input panel (mySIP)
' suited to whichever field is clicked. A click goes through lstDataEntry_Click. That either
' toggles a section, when paging is on and a section header is clicked, or calls
' ShowAppropiateSIP, which reads the field's JSON definition, resolves "!"-prefixed default
' directives and list sources, and opens the matching panel. Sections are shown and hidden only by
' setting row heights to zero, so HideAllHiddenFields and ReCalcScrollBar must run after every
' height change. _iCurrentSubSection, _iPreExpandScrollLocation and _OriginalControlHeight carry
' view state between calls. Helpers read cached values from files in the Daldarix folder's Cache
' directory.
Imports pelrito.Utils
Imports Resco.Controls.SmartGrid
Imports System.Drawing
Imports pelrito.RendererNative
Imports pelrito.DataEdit
Imports System.IO
Imports pelrito.MyObjects

Imports pelrito.MapServices

Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Raised with a show flag, a button slot, a caption and a command name, e.g. (True, 2, "Back",
    ''' "DataEntryReturnToMain") when a section opens and (False, 2, "", "") when the main view
    ''' returns.
    ''' </summary>
    Public Event eAddAddtionalDataEntryButton As eAddAddtionalDataEntryButtonEventHandler
    ''' <summary>
    ''' Raised with a command name for the host to run, e.g. "DataEntryLocateNow" when a field
    ''' defaults to !GPSNOW.
    ''' </summary>
    Public Event eDoMenuMenuCommand As eDoMenuMenuCommandEventHandler

    ''' <summary>
    ''' Scroll position saved when a section is expanded; ToggleExpansion restores it after
    ''' collapsing, because ReCalcScrollBar resets the scroll bar to zero.
    ''' </summary>
    Dim _iPreExpandScrollLocation As Integer

    ''' <summary>
    ''' Splits a multi-selected parent value and returns the "&lt;part&gt; List" JSON entry for the
    ''' first part that has one. For example, "A+B" tries "A List" and then "B List". Returns ""
    ''' when no part has a list.
    ''' </summary>
    Private Function ExtractFirstChildListFromMultiSelect(ByVal sParentValue As String, ByVal sMultiSeparator As String, ByVal sJSN As String) As String
        Dim sSplitParents() As String
        Dim sSplitParent As String
        Dim sChildList As String

        sSplitParents = sParentValue.Split(sMultiSeparator)
        For Each sSplitParent In sSplitParents
            sChildList = pelritoUtils.ExtractJSONfield(sSplitParent & " List", sJSN)
            If sChildList <> "" Then Return sChildList
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds a default from the job's cached JSN file, whose name comes from grid field XSP. A
    ''' default containing "Feature" returns the cached Feature value unchanged. Otherwise the
    ''' Inventory and Surface prefixes pick a description, e.g. Inventory "CW..." with Surface
    ''' "BITM..." gives "Bituminous Carriageway". Any unmatched combination returns "".
    ''' </summary>
    Private Function ReadLastInventoryValue(ByVal sDefault As String) As String
        Dim sFieldLimit As String

        Dim sOutput As String
        Dim sJSNContext As String
        Dim sJob As String
        Dim sInventory As String
        Dim sSurface As String

        sFieldLimit = pelritoUtils.getCSVField(1, sDefault, ",")

        sJob = GetGridField("XSP")
        sJSNContext = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\" & sJob & ".JSN")

        sOutput = ""
        If sDefault.Contains("Feature") Then
            sOutput = pelritoUtils.ExtractJSONfield("Feature", sJSNContext)
            Return sOutput
        End If

        sInventory = pelritoUtils.ExtractJSONfield("Inventory", sJSNContext)
        sSurface = pelritoUtils.ExtractJSONfield("Surface", sJSNContext)

        If sInventory.StartsWith("CW") Then
            If sSurface.StartsWith("BITM") Then sOutput = "Bituminous Carriageway"
            If sSurface.StartsWith("CONC") Then sOutput = "Concrete Carriageway"
            If sSurface.StartsWith("BLCK") Then sOutput = "Blocked Carriageway"
            If sSurface.StartsWith("SRFD") Then sOutput = "Concrete Carriageway"
        ElseIf sInventory.StartsWith("FW") Or sInventory.StartsWith("VG") Or sInventory.StartsWith("CT") Then
            If sSurface.StartsWith("BITM") Then sOutput = "Bituminous Footway/Cycletrack/verge"
            If sSurface.StartsWith("CONC") Then sOutput = "Concrete Footway/Cycleway/Verge"
            If sSurface.StartsWith("BLCK") Then sOutput = "Blocked Footway/Cycletrack/Verge"
            If sSurface.StartsWith("CNFL") Then sOutput = "Flagged Footway/Cycleway/Verge"
            If sSurface.StartsWith("NAST") Then sOutput = "Flagged Footway/Cycleway/Verge"
        ElseIf sInventory.StartsWith("KB") Then
            sOutput = "Kerb"
        End If
        Return sOutput
    End Function

    ''' <summary>
    ''' Turns a .ILU file in the forms folder into the comma-separated list format. Commas inside
    ''' lines become semicolons first, so that only line breaks become list separators, e.g. lines
    ''' "a,b" and "c" give "a;b,c". Returns "" when the file is missing.
    ''' </summary>
    Private Function CompileExternalList(ByVal sILUName As String) As String
        Dim sFullPath As String
        Dim sList As String
        sFullPath = pelritoUtils.GetMyDaldarixFormsFolder() & "\" & sILUName
        If Not System.IO.File.Exists(sFullPath) Then Return ""
        sList = pelritoUtils.ReadCompleteFile(sFullPath)
        sList = sList.Replace(",", ";")
        sList = sList.Replace(System.Environment.NewLine, ",")
        Return sList
    End Function

    ''' <summary>
    ''' GeomStart is written only while empty and GeomEnd on every call, so together they span from
    ''' the first to the latest geometry capture.
    ''' </summary>
    Public Sub UpdateGeomCollectionTimes(ByVal dtNow As Date)
        Dim sDate As String
        Dim sGeomStart As String
        sDate = pelritoUtils.StandardDate(dtNow, True)
        sGeomStart = GetGridField("GeomStart")
        If sGeomStart = "" Then SetGridField("GeomStart", sDate)
        SetGridField("GeomEnd", sDate)
    End Sub

    ''' <summary>
    ''' Raises the same digitise event, with feature type, class and FOID, that clicking a GEOM
    ''' field raises.
    ''' </summary>
    Public Sub StartDigitiseProcess()
        RaiseEvent eDigitizeNow(_sFeatureType, _sClass, _sFOID)
    End Sub

    ''' <summary>
    ''' Opens the input panel for one field. It sizes the control to the panel area, applies
    ''' ReadOnly from the field JSON, and resolves Default directives. It then branches on FieldType
    ''' (List, Photo, Sketch, Numeric, Date/Time, anything else as text) to fill in the value and
    ''' call the matching mySIP Show method. Last come the COM port and Next button layout. Exit
    ''' paths that show no panel restore _OriginalControlHeight.
    ''' </summary>
    Private Sub ShowAppropiateSIP(ByVal sFieldName As String, ByVal sFieldDesc As String, ByVal sFieldValue As String, ByVal sJSN As String)
        Dim bDefaultPictureInsert As Boolean = False
        Dim sFieldType As String
        Dim sDefault As String
        Dim sPath As String
        Dim sOtherComboName As String
        Dim sSketchFile As String

        Dim iFieldLength As Integer
        Dim iFieldDecimals As Integer
        Dim sFieldMin As String
        Dim sFieldMax As String
        Dim sNestedCurrentValue As String
        Dim sAvailableList As String
        Dim sMultiSelect As String
        Dim sJSNNestedField As String

        ' Cleared on every open, so only a !GPSNOW field opened by this call can be waiting for a
        ' position fix.
        _sDelayedCaptureField = ""

        ' A GEOM field is not edited in a panel; it hands over to digitising before the control is
        ' resized.
        If sFieldName = "GEOM" Then
            RaiseEvent eDigitizeNow(_sFeatureType, _sClass, _sFOID)
            Exit Sub
        End If

        ' A negative value means the height has not been recorded yet, so it is captured once and
        ' every early exit can restore it.
        If _OriginalControlHeight < 0 Then _OriginalControlHeight = Me.Height
        If _iSIPHeight > 0 Then
            Me.Height = _iSIPHeight
        Else
            Me.Height = pelritoUtils.GetAppArea(True)
        End If

        mySIP.Top = 0
        mySIP.Left = 0
        mySIP.Width = Me.Width
        mySIP.Height = Me.Height - mySIP.Top
        mySIP.BringToFront()

        If pelritoUtils.ExtractJSONfield("ReadOnly", sJSN) = "True" Then
            mySIP.SetReadOnly(True)
        Else
            mySIP.SetReadOnly(False)
        End If

        sFieldType = pelritoUtils.ExtractJSONfield("FieldType", sJSN)

        sDefault = pelritoUtils.ExtractJSONfield("Default", sJSN)
        ' !PC fills an empty value with the postcode area containing the stored geometry. The
        ' value stays empty when there is no index or no polygon matches.
        If sDefault = "!PC" And sFieldValue = "" And _sGEOM <> "" Then
            sFieldValue = FindPostCode(_sGEOM)
        End If

        ' !PIXEL forces the photo panel whatever FieldType says, and a default picture is copied
        ' to the photo path before the camera opens.
        If sDefault = "!PIXEL" Then
            bDefaultPictureInsert = True
            sFieldType = "Photo"
        End If

        ' !GPSNOW asks the host for a position and records the field name in _sDelayedCaptureField
        ' so the fix can be written there; a placeholder text is shown meanwhile.
        If sDefault = "!GPSNOW" Then
            RaiseEvent eDoMenuMenuCommand("DataEntryLocateNow")
            sFieldValue = "Capturing.."
            _sDelayedCaptureField = sFieldName
        End If

        ' The program path starts at character 7, after "!SHELL" and one separator character, e.g.
        ' "!SHELL C:\a.exe" gives "C:\a.exe". The default must be at least seven characters long.
        ' No panel is shown.
        If sDefault.StartsWith("!SHELL") Then
            sPath = sDefault.Substring(7)
            pelritoUtils.StartNewApp(sPath, "", False, False, False)
            Me.Height = _OriginalControlHeight
            mySIP.Visible = False
            Exit Sub
        End If

        Select Case sFieldType
            ' The list source is resolved in a fixed order: nested list, then ListEntries, then
            ' directive substitutions. Each later check sees the output of the earlier ones, so a
            ' compiled list can still have date tokens replaced.
            Case "List"
                Dim sAvailableListField As String
                Dim sReselectPhotosString As String

                sAvailableList = ""
                sReselectPhotosString = ""
                sMultiSelect = pelritoUtils.ExtractJSONfield("MultiSelect", sJSN)

                sJSNNestedField = pelritoUtils.ExtractJSONfield("NestedField", sJSN)

                ' NestedField names another grid field whose current value selects "<value> List"
                ' from this JSON, e.g. value "Road" selects "Road List"; a "+" joined
                ' multi-selection falls back to its first part that has a list.
                If sJSNNestedField <> "" Then
                    sNestedCurrentValue = GetGridField(sJSNNestedField)
                    If sNestedCurrentValue <> "" Then
                        sAvailableList = pelritoUtils.ExtractJSONfield(sNestedCurrentValue & " List", sJSN)
                        If sAvailableList = "" And sNestedCurrentValue.Contains("+") Then
                            sAvailableList = ExtractFirstChildListFromMultiSelect(sNestedCurrentValue, "+", sJSN)
                        End If
                    End If
                End If

                If sAvailableList = "" Then
                    sAvailableList = pelritoUtils.ExtractJSONfield("ListEntries", sJSN)
                End If

                If sAvailableList = "!FEATURES" Then
                    sAvailableList = CompileAvailablefeatureList(sMultiSelect, sFieldName)
                End If

                ' The current value is kept so the previously chosen photos can be reselected
                ' after the list opens, while the value passed to the panel becomes the FOID
                ' followed by "????".
                If sAvailableList = "!RECENTPHOTOS" Then
                    sAvailableList = CompileAvailableRecentPhotos()
                    sReselectPhotosString = sFieldValue
                    sFieldValue = _sFOID & "????"
                End If

                ' "!DISTINCT,<field>" takes the CSV field at index 1 as the grid field whose
                ' distinct values form the list.
                If sAvailableList.StartsWith("!DISTINCT") Then
                    sAvailableListField = pelritoUtils.getCSVField(1, sAvailableList, ",")
                    sAvailableList = CompileDistinctList(sAvailableListField)
                End If


                If sAvailableList.StartsWith("!STATIONS") Then
                    sAvailableList = CompileAvailableStationList()
                End If

                If sAvailableList.StartsWith("!PLATFORMS") Then
                    sAvailableList = CompileAvailablePlatformList(sAvailableList)
                End If

                ' Because "!CALCFUNC" also starts with "!CALC", CalcEntry runs here for both; the
                ' !CALCFUNC check below then turns that result into the list.
                If sDefault.StartsWith("!CALC") Then
                    sFieldValue = CalcEntry(sDefault, sAvailableList)
                End If


                ' Any list text containing ".ILU" is used whole as a file name in the forms
                ' folder.
                If sAvailableList.Contains(".ILU") Then
                    sAvailableList = CompileExternalList(sAvailableList)
                End If

                If sDefault = "!FILTER" Then
                    sFieldValue = sDefault
                End If

                If sDefault.StartsWith("!CALCFUNC") Then
                    sAvailableList = sFieldValue
                End If


                ' The first list item is written to the grid at once, so the field holds a value
                ' even if the panel is dismissed without a choice.
                If sDefault.StartsWith("!FIRSTITEM") Then
                    If sFieldValue = "" Then
                        sFieldValue = pelritoUtils.getCSVField(0, sAvailableList, ",")
                    End If
                    SetGridField(sFieldName, sFieldValue)
                End If

                If sAvailableList.StartsWith("!FOID") Then
                    sAvailableList = _sFOID
                End If

                ' The same variable is passed as both target and file name, so the cached file's
                ' content replaces the name. A "WRITE-" name is left as it is, because
                ' ReadRememberField returns without reading.
                If sAvailableList.EndsWith(".TXT") Then
                    ReadRememberField(sAvailableList, sAvailableList)
                End If

                ' A lone !TS timestamps the field only once: an existing value closes the panel,
                ' otherwise the only choice offered is the current time.
                If sAvailableList = "!TS" Then
                    If sFieldValue <> "" Then
                        Me.Height = _OriginalControlHeight
                        mySIP.Visible = False
                        Exit Sub
                    End If
                    sAvailableList = pelritoUtils.StandardDate(Date.Now(), True)
                End If

                If sAvailableList.Contains("!TS") Then
                    sAvailableList = sAvailableList.Replace("!TS", pelritoUtils.StandardDate(Date.Now(), True))
                End If

                If sAvailableList.Contains("!D") Then
                    sAvailableList = sAvailableList.Replace("!D", pelritoUtils.StandardDate(Date.Now(), False))
                End If

                ' Offers the date one day before the same calendar day four years ahead; !5Y-1D
                ' does the same for five years.
                If sAvailableList.Contains("!4Y-1D") Then
                    sAvailableList = sAvailableList.Replace("!4Y-1D", pelritoUtils.StandardDate(Date.Now.AddYears(4).AddDays(-1), False))
                End If

                If sAvailableList.Contains("!5Y-1D") Then
                    sAvailableList = sAvailableList.Replace("!5Y-1D", pelritoUtils.StandardDate(Date.Now.AddYears(5).AddDays(-1), False))
                End If


                ' When the default names a .TXT cache file and the list offers "<Change Other>",
                ' the file's stored value seeds the panel's free-text entry.
                If sDefault.Contains(".TXT") And sAvailableList.Contains("<Change Other>") Then
                    sOtherComboName = ""
                    ReadFromWriteOnlyField(sOtherComboName, sDefault)
                    mySIP.SetOtherTextDefaultValue(sOtherComboName)
                End If

                ' An empty list leaves nothing to pick, so the panel is closed and the height
                ' restored instead of showing an empty list.
                If sAvailableList = "" Then
                    Me.Height = _OriginalControlHeight
                    mySIP.Visible = False
                    Exit Sub
                Else
                    mySIP.ShowList(sFieldName, sFieldValue, sFieldDesc, sAvailableList, sMultiSelect, 99)
                    If sReselectPhotosString <> "" Then
                        mySIP.ReselectPhotoSelection(sReselectPhotosString)
                    End If
                End If

            Case "Photo"
                Dim sPhotoPath As String

                ' The photo path is the current job folder plus a name generated from the field
                ' name and its current value.
                sPhotoPath = GetCurrentJobFolder() & "\" & GenerateNicePhotoName(sFieldName, sFieldValue)
                If bDefaultPictureInsert Then
                    CopyDeafultPicture(sPhotoPath)
                End If
                mySIP.ShowCamera(sFieldName, sFieldValue, sPhotoPath, sFieldDesc)
            Case "Sketch"
                ' For example, class "MH", FOID "12" and field "Plan" give "MH-12-Plan.JPG" in the
                ' job folder.
                sSketchFile = GetCurrentJobFolder() & "\" & _sClass & "-" & _sFOID & "-" & sFieldName & ".JPG"
                mySIP.ShowSketch(sFieldName, sSketchFile, sFieldDesc)

            Case "Numeric"
                iFieldLength = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldLength", sJSN))
                iFieldDecimals = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldDecimals", sJSN))
                sFieldMin = pelritoUtils.ExtractJSONfield("Min", sJSN)
                sFieldMax = pelritoUtils.ExtractJSONfield("Max", sJSN)

                ' A negative calculated CrossFall offers to swap the manhole references and
                ' recalculate. The result is then formatted to three decimals, e.g. "2.34567"
                ' becomes "2.346", or to a whole number when FieldDecimals is "0".
                If sDefault.StartsWith("!CALC") Then
                    sFieldValue = CalcEntry(sDefault, "")
                    If sFieldName = pelritoUtils.GetSpecialFieldName("CrossFall") Then
                        If pelritoUtils.ToDouble(sFieldValue) < 0 Then
                            If MessageBox.Show("Negative CrossFall (" & pelritoUtils.ToDouble(sFieldValue).ToString("0.000") & "m). Swap Upstream and DownStream references", "Pipe Exception", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                                SwapManholeRefs()
                                sFieldValue = CalcEntry(sDefault, "")
                            End If
                        End If
                    End If
                    sFieldValue = pelritoUtils.ToDouble(sFieldValue).ToString("0.000")
                    If pelritoUtils.ExtractJSONfield("FieldDecimals", sJSN) = "0" Then
                        sFieldValue = pelritoUtils.ToDouble(sFieldValue).ToString("0")
                    End If
                End If

                ' These summaries run after !CALC, so their result is the one shown.
                If sDefault.StartsWith("!SUM") Or sDefault.StartsWith("!AVE") Or sDefault.StartsWith("!SDV") Then
                    sFieldValue = CalcSummaryEntry(sDefault)
                End If

                mySIP.ShowNumeric(sFieldName, sFieldValue, sFieldDesc, iFieldLength, iFieldDecimals, sFieldMin, sFieldMax)

            Case "Date/Time"
                iFieldLength = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldLength", sJSN))
                ' Date/Time reuses the numeric panel with zero decimals and no minimum or maximum.
                mySIP.ShowNumeric(sFieldName, sFieldValue, sFieldDesc, iFieldLength, 0, "", "")

            Case Else
                Dim ifield As Integer

                ifield = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("FieldLength", sJSN))

                ' !JOIN recomputes the joined value on every open, while !NEWJOIN only fills an
                ' empty value and so keeps later edits.
                If sDefault.StartsWith("!JOIN") Then
                    sFieldValue = JoinFields(sDefault)
                End If

                If sDefault.StartsWith("!NEWJOIN") And sFieldValue = "" Then
                    sFieldValue = JoinFields(sDefault)
                End If

                If sDefault.StartsWith("!INV") Then
                    sFieldValue = ReadLastInventoryValue(sDefault)
                End If

                If sDefault.StartsWith("!CALC") Then
                    sFieldValue = CalcEntry(sDefault, "")
                End If

                mySIP.ShowText(sFieldName, sFieldValue, sFieldDesc, ifield)
        End Select

        ' A default of exactly four characters starting with "COM", e.g. "COM3", opens that port
        ' for input whatever the field type.
        If sDefault.StartsWith("COM") And sDefault.Length = 4 Then
            mySIP.OpenComPort(sDefault)
        End If

        ' With Next visible, Accept moves to half of Next's left offset; otherwise Accept takes
        ' Next's position.
        If _bShowNextOnSIP Then
            mySIP.mButtonNext.Visible = True
            mySIP.mButtonAccept.Left = mySIP.mButtonNext.Left / 2
        Else
            mySIP.mButtonNext.Visible = False
            mySIP.mButtonAccept.Left = mySIP.mButtonNext.Left
        End If
    End Sub

    ''' <summary>
    ''' Shows one section starting at header row iStartRow and hides every row before it. Rows are
    ''' walked in header/value pairs: header rows get 26 px, value rows 44 px, or 88 px for
    ''' multi-boxes (a plot box header containing "Multiple" or a value longer than 25 characters).
    ''' Once a following header ends with " Section", bSkipRow hides it and every remaining row. The
    ''' loop stops when no full pair remains. Back and Complete buttons are added, without Complete
    ''' for the Settings class.
    ''' </summary>
    Private Sub ShowSectionHideAllOthers(ByVal iStartRow As Integer)
        Dim bNextIsSectionHeader As Boolean = False
        Dim bSkipRow As Boolean = False

        Dim row As Integer
        Dim irow As Row

        Dim sHeader As String
        Dim sKey As String
        Dim bMultiBox As Boolean

        bMultiBox = False
        row = 0

        Do
            If row < iStartRow Then
                irow = lstDataEntry.Rows(row)
                irow.Height = 0
                row = row + 1
            Else
                irow = lstDataEntry.Rows(row)
                irow.Height = pelritoUtils.pixels(26)
                If bSkipRow Then irow.Height = 0

                bMultiBox = False
                If _bIsPlotBox Then
                    If irow(0).ToString.Contains("Multiple") Then
                        bMultiBox = True
                    Else
                        bMultiBox = False
                    End If
                End If

                row = row + 1

                irow = lstDataEntry.Rows(row)
                sKey = irow(0).ToString.Trim
                If sKey.Length > 25 Then bMultiBox = True

                irow.Height = pelritoUtils.pixels(44)
                If bMultiBox Then
                    irow.Height = pelritoUtils.pixels(88)
                End If

                If bSkipRow Then irow.Height = 0

                row = row + 1
                If row >= lstDataEntry.Rows.Count - 1 Then Exit Do

                irow = lstDataEntry.Rows(row)
                sHeader = irow(0).ToString.Trim

                If sHeader.EndsWith(" Section") Then
                    bSkipRow = True
                End If
            End If
        Loop While row < lstDataEntry.Rows.Count

        RaiseEvent eAddAddtionalDataEntryButton(True, 2, "Back", "DataEntryReturnToMain")
        If _sClass.ToUpper() <> "SETTINGS" Then
            RaiseEvent eAddAddtionalDataEntryButton(True, 3, "Complete", "FillEmptyDataEntry")
        End If
    End Sub

    ''' <summary>
    ''' Main view: rows before the first " Section" header stay visible. After that, only section
    ''' header pairs are shown and the fields between them are hidden. The loop stops once fewer
    ''' than two rows remain. FSA mode also hides the first pair, and the extra buttons in slots 2
    ''' and 3 are removed.
    ''' </summary>
    Private Sub ShowMainHideSubSections()
        Dim bShowRow As Boolean = True
        Dim irow As Row
        Dim sHeader As String
        Dim row As Integer

        Dim bFirstSub As Boolean

        row = 0
        Do
            irow = lstDataEntry.Rows(row)
            sHeader = irow(0).ToString.Trim

            If sHeader.EndsWith(" Section") Then
                bShowRow = True
                bFirstSub = True
            Else
                If bFirstSub Then bShowRow = False
            End If

            irow.Height = pelritoUtils.pixels(26)
            If Not bShowRow Then irow.Height = 0
            row = row + 1

            irow = lstDataEntry.Rows(row)
            irow.Height = pelritoUtils.pixels(44)
            If Not bShowRow Then irow.Height = 0
            row = row + 1
        Loop Until (row >= lstDataEntry.Rows.Count - 1) Or (row >= lstDataEntry.Rows.Count)

        If _bIsFSA Then
            lstDataEntry.Rows(0).Height = 0
            lstDataEntry.Rows(1).Height = 0
        End If

        RaiseEvent eAddAddtionalDataEntryButton(False, 2, "", "")
        RaiseEvent eAddAddtionalDataEntryButton(False, 3, "", "")

    End Sub

    ''' <summary>
    ''' Runs on header rows only. A key starting with "-" hides its pair when the value row's
    ''' displayed text is empty or the key is "-HIDE". With wide photo fields, a photo value
    ''' containing n semicolons, with n above 1, gets 44*n px, e.g. "a;b;c" gives 88 px. Returns
    ''' True when any height was changed.
    ''' </summary>
    Private Function HideAllHiddenFields() As Boolean

        Dim irow As Row
        Dim sKey As String
        Dim row As Integer

        Dim sValue As String
        Dim sFieldType As String
        Dim sValueNext As String
        Dim iMultiBoxes As Integer

        row = 0
        HideAllHiddenFields = False
        Do
            irow = lstDataEntry.Rows(row)

            If Not isFieldValueRow(row) Then
                sKey = irow(0).ToString.Trim
                If sKey.StartsWith("-") Then
                    sValueNext = lstDataEntry.Rows(row + 1)(0).ToString.Trim
                    If sValueNext = "" Or sKey = "-HIDE" Then

                        irow.Height = 0
                        lstDataEntry.Rows(row + 1).Height = 0
                        HideAllHiddenFields = True
                    End If
                End If

                If _bAllowWidePhotoFields Then
                    ' Column 1 of a header row holds the field's JSON definition, the same cell
                    ' lstDataEntry_Click reads as sJSN.
                    sValue = irow(1)
                    sFieldType = pelritoUtils.ExtractJSONfield("FieldType", sValue)
                    If sFieldType = "Photo" Then
                        sValueNext = lstDataEntry.Rows(row + 1)(0).ToString.Trim
                        iMultiBoxes = pelritoUtils.getCharCount(sValueNext, ";")
                        If iMultiBoxes > 1 Then
                            lstDataEntry.Rows(row + 1).Height = pelritoUtils.pixels(44 * (iMultiBoxes))
                            HideAllHiddenFields = True
                        End If
                    End If
                End If

            End If

            row = row + 1
        Loop Until row >= lstDataEntry.Rows.Count

    End Function

    ''' <summary>
    ''' Resets the grid and scroll bar to the top, then sizes the scroll range from visible rows.
    ''' Rows come two per field, so 20 visible rows give a maximum of 20/2+5 = 15.
    ''' </summary>
    Private Sub ReCalcScrollBar()
        Dim row As Row
        Dim iCount As Integer

        iCount = 0

        lstDataEntry.TopmostRowIndex = 0
        lstDataEntry.ScrollWidth = 0
        myVScroll.Value = 0

        For Each row In lstDataEntry.Rows
            If row.Height > 0 Then iCount = iCount + 1
        Next

        If iCount < 0 Then iCount = 0

        myVScroll.Maximum = (iCount / 2) + 5
        myVScroll.LargeChange = 5

        lstDataEntry.Refresh()

        myVScroll.BringToFront()
        myVScroll.Visible = True
    End Sub

    ''' <summary>
    ''' Visibility of the row after the clicked value row tells the state. A visible row means the
    ''' section is open and it collapses back to the main view; a hidden one means it opens.
    ''' _iCurrentSubSection stores that following row's index, so the section header sits two rows
    ''' above it.
    ''' </summary>
    Private Sub ToggleExpansion(ByVal iRow As Integer)
        Dim bShowRow As Boolean = False
        Dim bFirstSub As Boolean = False
        Dim oRow As Row

        Dim iLastSubSection As Integer
        Dim bIsCollapsing As Boolean

        iLastSubSection = _iCurrentSubSection
        bIsCollapsing = False

        iRow = iRow + 1
        oRow = lstDataEntry.Rows(iRow)

        If oRow.Height > 0 Then
            _iCurrentSubSection = -1
            ShowMainHideSubSections()
            bIsCollapsing = True
        Else
            _iPreExpandScrollLocation = myVScroll.Value
            _iCurrentSubSection = iRow
            ShowSectionHideAllOthers(iRow - 2)
        End If

        HideAllHiddenFields()
        ReCalcScrollBar()
        ' Restored only after ReCalcScrollBar, which would otherwise leave the scroll bar at zero.
        If bIsCollapsing Then
            myVScroll.Value = _iPreExpandScrollLocation
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the currently open section after grid content changes; in the main view (index -1)
    ''' it does nothing.
    ''' </summary>
    Private Sub refreshSubSectionView()
        If _iCurrentSubSection < 0 Then Exit Sub

        ShowSectionHideAllOthers(_iCurrentSubSection - 2)
        HideAllHiddenFields()
        ReCalcScrollBar()
    End Sub

    ''' <summary>
    ''' A click on a header row moves to the value row below it. The header row supplies the JSON
    ''' definition (column 1) and description (column 0). The value row supplies the displayed value
    ''' (column 0) and the field name (column 1). In paged mode a section header toggles instead of
    ''' opening a panel.
    ''' </summary>
    Private Sub lstDataEntry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lstDataEntry.Click

        Dim oRow As Row
        Dim sValue As String
        Dim sKey As String
        Dim sHeader As String
        Dim sJSN As String

        Dim iRow As Integer

        If lstDataEntry.ActiveRowIndex < 0 Then Exit Sub

        iRow = lstDataEntry.ActiveRowIndex
        If Not isFieldValueRow(iRow) Then
            iRow = iRow + 1
            lstDataEntry.ActiveRowIndex = iRow
        End If

        oRow = lstDataEntry.Rows(iRow - 1)
        sJSN = oRow(1)

        sHeader = oRow(0).ToString.Trim()

        oRow = lstDataEntry.Rows(iRow)

        sKey = oRow(0).ToString.Trim()
        sValue = oRow(1).ToString.Trim()

        If _bPaged Then
            If sHeader.EndsWith(" Section") Then
                ToggleExpansion(iRow)
                Exit Sub
            End If
        End If

        ShowAppropiateSIP(sValue, sHeader, sKey, sJSN)

    End Sub

    ''' <summary>
    ''' Even rows are field headers and odd rows their values, so field n has its header at row 2n
    ''' and its value at row 2n+1.
    ''' </summary>
    Private Function isFieldValueRow(ByVal inumber As Integer) As Boolean
        Return pelritoUtils.isOdd(inumber)
    End Function

    ''' <summary>
    ''' Value cells use style 1, or style 2 when longer than 25 characters, and header cells style
    ''' 0. In paged mode a section's value cell shows the open icon when the next row is visible.
    ''' Otherwise it shows the plain separator when the value contains "/" and the complete icon
    ''' when it does not. Backslashes become forward slashes before the image path is loaded.
    ''' </summary>
    Private Sub lstDataEntry_CustomizeCell(ByVal sender As Object, ByVal e As Resco.Controls.SmartGrid.CustomizeCellEventArgs) Handles lstDataEntry.CustomizeCell
        Dim iRowCounter As Integer
        Dim irow As Integer
        Dim sText As String

        If e Is Nothing Then Exit Sub
        If e.Cell Is Nothing Then Exit Sub
        iRowCounter = e.Cell.RowIndex

        irow = e.Cell.RowIndex

        If isFieldValueRow(irow) Then
            e.Cell.Style = lstDataEntry.Styles(1)
            sText = e.Cell.Text

            If sText Is Nothing Then sText = ""
            If sText.Length > 25 Then
                e.Cell.Style = lstDataEntry.Styles(2)
            End If

            If Not _bmpSeparator Is Nothing And e.Cell.Height > 0 Then
                e.Cell.Image = _bmpSeparator
            End If

            If _bPaged Then
                If lstDataEntry.Rows(iRowCounter - 1)(0).ToString.EndsWith(" Section") Then
                    If lstDataEntry.Rows(iRowCounter + 1).Height > 0 Then
                        e.Cell.Image = New Bitmap((pelritoUtils.getAppPath() & "\Resources\SectionSeparatorOpen.PNG").Replace("\", "/"))
                    Else
                        If lstDataEntry.Rows(e.Cell.RowIndex)(0).ToString.Contains("/") Then
                            e.Cell.Image = New Bitmap((pelritoUtils.getAppPath() & "\Resources\SectionSeparator.PNG").Replace("\", "/"))
                        Else
                            e.Cell.Image = New Bitmap((pelritoUtils.getAppPath() & "\Resources\SectionSeparatorComplete.PNG").Replace("\", "/"))
                        End If
                    End If
                End If
            End If

            If _bIsPlotBox Then
                Dim sLine As String
                sLine = sText
                ' In plot boxes any value naming a .JPG also uses the wide style.
                If sLine.Contains(".JPG") Then e.Cell.Style = Me.lstDataEntry.Styles(2)
            End If
        Else
            e.Cell.Style = lstDataEntry.Styles(0)
        End If
    End Sub

    ''' <summary>
    ''' An empty geometry reports what is required for the feature type. A stored non-point geometry
    ''' counts commas plus one as nodes, e.g. two commas give "3 Nodes Stored".
    ''' </summary>
    Private Function GetGeomStatus() As String
        Dim iGEOMcount As Integer
        'count number of commas
        If _sGEOM = "" Then

            If _sFeatureType = "Point" Then
                Return "Point Required"
            Else
                Return "Feature Required"
            End If

        Else
            If _sFeatureType = "Point" Then
                Return "Point Stored"
            Else
                iGEOMcount = pelritoUtils.getCharCount(_sGEOM, ",") + 1
                Return iGEOMcount.ToString & " Nodes Stored"
            End If
        End If

    End Function


    ''' <summary>
    ''' Looks for the postcode index under "OS Data" in the documents folder, else under the
    ''' ALTERNATIVEFOLDER setting from K-Overlay.txt. Returns the index path, or "" when the file is
    ''' absent.
    ''' </summary>
    Private Function FindPostCodeData() As String
        Dim sIndexFolder As String
        Dim sAlternativeFolder As String

        sIndexFolder = pelritoUtils.GetMyDocsFolder() & "\OS Data"
        If Directory.Exists(sIndexFolder) Then
        Else
            sAlternativeFolder = pelritoUtils.GetSetting("ALTERNATIVEFOLDER", pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt", -1)
            sIndexFolder = sAlternativeFolder

        End If
        sIndexFolder = sIndexFolder & "\PostCode\index.inx"
        If Not File.Exists(sIndexFolder) Then Return ""
        Return sIndexFolder
    End Function

    ''' <summary>
    ''' Converts the geometry to a point, finds the postcode polygon containing it, and returns that
    ''' record's _FOID field. Returns "" when there is no index, no geometry or no match.
    ''' </summary>
    Private Function FindPostCode(ByVal sGEOM As String) As String
        Dim sIndexFile As String
        Dim sFoid As String
        Dim ptPOINT As pelritoMaths.dPT3d

        sFoid = ""

        sIndexFile = FindPostCodeData()
        If sIndexFile = "" Then Return ""
        If sGEOM = "" Then Return ""
        ptPOINT = pelritoMaths.WKTtoPT(sGEOM)
        sFoid = pelritoMaths.PointInPolygonGroup(sIndexFile, ptPOINT)

        If sFoid = "" Then Return ""
        sFoid = pelritoUtils.ExtractJSONfield("_FOID", sFoid)
        Return sFoid
    End Function


    ''' <summary>
    ''' Returns the LEVEL1 overlay setting with commas changed to "+", the same joiner used for
    ''' multi-selected values.
    ''' </summary>
    Private Function GetTopMostOverlay()
        Dim sThisLevel As String
        sThisLevel = pelritoUtils.GetSetting("LEVEL1", pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt", -1)
        Return sThisLevel.Replace(",", "+")
    End Function

    ''' <summary>
    ''' True only when the file exists and was last written more than 30 minutes ago; a missing file
    ''' gives False.
    ''' </summary>
    Private Function TimeExpireded(ByVal sFile As String) As Boolean
        Dim dtElapsed As Date
        Dim dtNow As Date
        Dim dblResult As Double
        Dim fInfo As IO.FileInfo

        If Not File.Exists(sFile) Then Return False

        fInfo = New FileInfo(sFile)
        dtElapsed = fInfo.LastWriteTime()
        dtNow = Date.Now()

        dblResult = dtNow.Subtract(dtElapsed).TotalMinutes

        If dblResult > 30 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Reads the current job file line by line as JSON records and keeps the largest numeric
    ''' sFieldName among records of class sClass, then returns it plus one. For example, values 3, 7
    ''' and 5 give 8. Returns 1 when no record matches and 0 when there is no job file.
    ''' </summary>
    Private Function GetNextFeatureNumber(ByVal sClass As String, ByVal sFieldName As String) As Integer
        Dim sCurrentJob As String
        Dim sr As StreamReader
        Dim sLine As String

        Dim sThisClass As String
        Dim iThisFeatureNumber As Integer
        Dim iLastNumber As Integer

        iLastNumber = 0

        sCurrentJob = pelritoUtils.GetConfigSetting("CURRENTJOB")
        If Not File.Exists(sCurrentJob) Then Return 0

        sr = New StreamReader((sCurrentJob))

        While True
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit While

            sThisClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)

            If sThisClass = sClass Then

                iThisFeatureNumber = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield(sFieldName, sLine))
                If iThisFeatureNumber > iLastNumber Then
                    iLastNumber = iThisFeatureNumber
                End If
            End If
        End While
        sr.Close()

        Return iLastNumber + 1

    End Function


    ''' <summary>
    ''' Returns "X&lt;class&gt;-1", e.g. "XMH-1", when the class's cached counter file is empty;
    ''' otherwise returns the stored value passed through IncrementValue.
    ''' </summary>
    Private Function GetJobBasedDefaultFeatureID() As String
        Dim sNextCount As String

        sNextCount = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\" & _sClass & "MissingFeatCount.TXT")
        If sNextCount = "" Then
            sNextCount = "X" & _sClass & "-1"
            Return sNextCount
        End If

        sNextCount = IncrementValue(sNextCount, "", False)
        Return sNextCount

    End Function

    ''' <summary>
    ''' A "name|file" default keeps the part at index 1 after "|". A "WRITE-" name leaves r
    ''' unchanged. ALWAYSREAD- and READ- are stripped, but TIMED- stays in the file name. A TIMED-
    ''' file older than 30 minutes is deleted before the read, so its stale value is not returned.
    ''' </summary>
    Private Sub ReadRememberField(ByRef r As String, ByVal sDefault As String)
        Dim sFullFile As String

        If sDefault.Contains("|") Then
            sDefault = pelritoUtils.getCSVField(1, sDefault, "|")
        End If

        'only read if not a write command
        If sDefault.StartsWith("WRITE-") Then

            Exit Sub
        End If

        If sDefault.StartsWith("ALWAYSREAD-") Then
            sDefault = sDefault.Replace("ALWAYSREAD-", "")
        End If

        If sDefault.StartsWith("READ-") Then
            sDefault = sDefault.Replace("READ-", "")
        End If
        sFullFile = pelritoUtils.GetMyDaldarixFolder() & "\Cache\" & sDefault
        If sDefault.StartsWith("TIMED-") Then
            If TimeExpireded(sFullFile) Then
                File.Delete(sFullFile)
            End If
        End If
        r = pelritoUtils.ReadCompleteFile(sFullFile)
    End Sub


    ''' <summary>
    ''' Unlike ReadRememberField, this reads even WRITE- names: both prefixes are removed, e.g.
    ''' "WRITE-Other.TXT" reads Cache\Other.TXT.
    ''' </summary>
    Private Sub ReadFromWriteOnlyField(ByRef r As String, ByVal sDefault As String)
        Dim sFullFile As String

        sDefault = sDefault.Replace("WRITE-", "")
        sDefault = sDefault.Replace("READ-", "")
        sFullFile = pelritoUtils.GetMyDaldarixFolder() & "\Cache\" & sDefault
        r = pelritoUtils.ReadCompleteFile(sFullFile)
    End Sub

    ''' <summary>
    ''' Takes the current job's file name without extension and keeps only the text before any "~",
    ''' e.g. "Job12~B" gives "Job12".
    ''' </summary>
    Private Function GetNiceJobName() As String
        Dim sJob As String
        sJob = Path.GetFileNameWithoutExtension(pelritoUtils.GetConfigSetting("CURRENTJOB"))
        If sJob.Contains("~") Then
            sJob = pelritoUtils.getCSVField(0, sJob, "~")
        End If
        Return sJob
    End Function

End Class
