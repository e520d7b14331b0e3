''' <summary>
''' Shows a job's features in a Resco SmartGrid, one row per feature, and filters, colours and
''' navigates them. LoadDataGrid adds lightweight rows that hold only an index into the shared
''' _jobFeatures list. timerGridLoad then calls LoadPage, which fills in text and colour only for
''' the rows currently on screen. ApplyFilter hides rows by setting their height to 0 and remembers
''' the filter code, so a rebuild can reapply it on the next timer tick. Row column 2 must stay in
''' step with _jobFeatures, so any reordering of that list must go through QuickGridUpdate or a full
''' rebuild.
''' </summary>
Public Class mDataView
    ''' <summary>
    ''' Raised by the Search button with the current search term, so the host can open its search
    ''' prompt prefilled.
    ''' </summary>
    Public Event eSearchRequest(ByVal sDefault As String)
    ''' <summary>
    ''' Raised by btnExpand_Click: False when the list widens to fill its parent, True when it
    ''' returns to its stored width.
    ''' </summary>
    Public Event eShowMap(ByVal bON As Boolean)
    ''' <summary>
    ''' Set through SetJobFeatureList; each grid row stores an index into this list in column 2, so
    ''' every lookup assumes those indexes still line up with the list.
    ''' </summary>
    Dim _jobFeatures As List(Of pelritoDataEngine.pelritoFeature)
    ''' <summary>
    ''' Height of a visible row; hidden rows use 0. New replaces it with a scaled 56, 60 on PC or 30
    ''' for Plotbox, and Plotbox rows grow by one ROWHEIGHT per occupant line.
    ''' </summary>
    Dim ROWHEIGHT As Integer = 56


    ''' <summary>
    ''' Only columns added with bCustom True raise CustomizeCell, which is how just the Type column
    ''' gets per-feature colours.
    ''' </summary>
    Private Sub AddColoum(ByVal sName As String, ByVal iWidth As Integer, ByVal bCustom As Boolean)
        Dim c As New Resco.Controls.SmartGrid.Column
        c.HeaderText = sName
        c.Width = iWidth
        c.CustomizeCells = bCustom
        lstDataView.Columns.Add(c)

    End Sub

    ''' <summary>
    ''' Creates a grid style with white text on colour c, or black text on yellow. The style is
    ''' named with c.ToArgb so FindStyleINX can later find it by colour.
    ''' </summary>
    Private Sub AddFeatureColStyle(ByVal c As Color)

        Dim s As New Resco.Controls.SmartGrid.Style
        s.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(9), FontStyle.Regular)
        s.BackColor = c
        s.ForeColor = Color.White
        If c = Color.Yellow Then s.ForeColor = Color.Black
        s.TextAlignment = Resco.Controls.SmartGrid.Alignment.TopLeft
        s.Name = c.ToArgb
        lstDataView.Styles.Add(s)
    End Sub
    ''' <summary>
    ''' Returns the position of the style whose name matches c.ToArgb, creating it on first use. A
    ''' new style is appended, so its index is Styles.Count - 1; the index is stored in row column 3
    ''' and read back in CustomizeCell. Example: if the grid starts with no styles, SetupCols makes
    ''' yellow 0 and gray 1, and the first red feature then creates and returns style 2.
    ''' </summary>
    Private Function FindStyleINX(ByVal c As Color) As Integer
        Dim iInx As Integer = 0
        For Each s As Resco.Controls.SmartGrid.Style In lstDataView.Styles
            If s.Name = c.ToArgb Then Return iInx
            iInx = iInx + 1
        Next
        'Color not found
        AddFeatureColStyle(c)
        Return lstDataView.Styles.Count - 1
    End Function

    ''' <summary>
    ''' Builds styles, columns and header panels once; the Columns.Count guard makes later calls
    ''' return at once. Column layout used throughout: 0 short class code, 1 preview text, 2 feature
    ''' index into _jobFeatures, 3 style index, 4 extra text (Plotbox summary or distance). Columns
    ''' 2 to 4 are 1 pixel wide, so they hold data without showing it.
    ''' </summary>
    Private Sub SetupCols()
        If lstDataView.Columns.Count > 1 Then Return
        ' Yellow is added first so it takes style index 0: new rows carry "0" in column 3 and show
        ' yellow until LoadPage sets their real colour.
        AddFeatureColStyle(Color.Yellow)
        AddFeatureColStyle(Color.Gray)
        AddColoum("Type", pelritoUtils.pixels(54), True)
        AddColoum("Data", lstDataView.Width - pelritoUtils.pixels(80), False)
        AddColoum("FeatureINX", 1, False)
        AddColoum("StyleINX", 1, False)
        AddColoum("Extra", 1, False)
        ' In Plotbox mode the Extra column is made very wide to hold the attribute summary from
        ' GetPlotboxAttributSummary.
        If _bIsPlotbox = True Then lstDataView.Columns.Item(4).Width = pelritoUtils.pixels(2000)

        ' The relocate tool panel sits above the grid, and the grid is moved down and shrunk by
        ' the panel's height. On non-PC devices the panel is halved first, so the grid offset uses
        ' the reduced height. Tag "1" means advance downwards in AdvanceSelectedRow.
        If pelritoUtils.GetConfigSetting("WORKFLOW") = "Relocation" Or _bIsPlotbox = True Then
            PanelRelocateTools.Visible = True
            If pelritoUtils.isPC = False Then MakeSerachPanelSmaller()
            lstDataView.Top = PanelRelocateTools.Height
            lstDataView.Height = Me.Height - PanelRelocateTools.Height
            lstDataView.Width = Me.Width
            btnAdvance.Tag = "1"
        End If


        ' One fixed COMPANY prefix gets a fixed tree feature list and does not auto-run the parent
        ' filter. Otherwise TOPLEVELFEATURE lists class names joined by "+", which become the
        ' comma list that filter code "6," expects: "POLE+SPAN" becomes "POLE,SPAN". A non-empty
        ' list sets _bRunParentFilter, so the first timer tick applies it.
        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("BRIRERA") Then
            _sTreeNavigateFeatures = "OCR SPUR"
        Else
            _sTreeNavigateFeatures = pelritoUtils.GetConfigSetting("TOPLEVELFEATURE")
            _sTreeNavigateFeatures = _sTreeNavigateFeatures.Replace("+", ",")
            If _sTreeNavigateFeatures <> "" Then _bRunParentFilter = True
        End If
        ' With tree features, the navigation panel is placed at the top and the grid is moved
        ' below it, overriding the offset set for the relocate panel above.
        If _sTreeNavigateFeatures <> "" Then
            panelTreeNavigation.Visible = True
            panelTreeNavigation.Top = 0
            If pelritoUtils.isPC = False Then MakeNavigatePanelSmaller()
            lstDataView.Top = panelTreeNavigation.Height
            lstDataView.Height = Me.Height - panelTreeNavigation.Height
            lstDataView.Width = Me.Width
        End If
    End Sub

    ''' <summary>
    ''' Adds an unrendered row. Column 0 is empty, which LoadPage takes as not yet filled; column 2
    ''' holds the feature index and column 3 starts at style 0.
    ''' </summary>
    Private Sub AddDataViewRow(ByVal sKey As String, ByVal sClass As String, ByVal sPreview As String, ByVal FeatureINX As Integer)
        Dim r As New Resco.Controls.SmartGrid.Row(5)
        r.Height = ROWHEIGHT
        r(0) = sClass
        r(1) = sPreview
        r(2) = FeatureINX
        r(3) = "0"
        lstDataView.Rows.Add(r)
    End Sub

    Private Sub lstDataView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDataView.Click
    End Sub

    ''' <summary>
    ''' Colours cells of customised columns (only Type) with the style index stored in column 3.
    ''' Header cells are skipped, and an empty index leaves the default style.
    ''' </summary>
    Private Sub lstDataView_CustomizeCell(ByVal sender As Object, ByVal e As Resco.Controls.SmartGrid.CustomizeCellEventArgs) Handles lstDataView.CustomizeCell
        If e.Cell.Header = True Then Return
        Dim sInx As String = e.Cell.Row(3).ToString
        If sInx <> "" Then e.Cell.Style = lstDataView.Styles(pelritoUtils.ToInt(sInx))
    End Sub

    ''' <summary>
    ''' Fills sPreviewFields from the comma list in the "Preview" field of the class's form file,
    ''' and sets sClassShortname from "FeatureShortName" or else the first letter of the class.
    ''' Reading stops at the first empty entry, so "A,,B" yields only A. With no preview list,
    ''' _CLASS, _FOID and _EDITTED are used. Always returns True; callers use only the ByRef and
    ''' list outputs.
    ''' </summary>
    Private Function LoadPreviewfields(ByVal sClass As String, ByRef sClassShortname As String, ByVal sPreviewFields As List(Of String)) As Boolean
        sPreviewFields.Clear()
        ' Needs a non-empty class name, or Substring throws.
        sClassShortname = sClass.Substring(0, 1)

        'Retreive preview settings
        Dim iInx As Integer
        Dim sMyFormFile As String = pelritoUtils.GetFormFilePath(sClass)
        Dim sAllDoet As String = pelritoUtils.ReadCompleteFile(sMyFormFile)
        Dim sPreview As String = pelritoUtils.ExtractJSONfield("Preview", sAllDoet)
        iInx = 0
        Do
            Dim sField As String = pelritoUtils.getCSVField(iInx, sPreview, ",")
            If sField = "" Then Exit Do
            sPreviewFields.Add(sField)
            iInx = iInx + 1
        Loop
        If sPreviewFields.Count = 0 Then
            sPreviewFields.Add("_CLASS")
            sPreviewFields.Add("_FOID")
            sPreviewFields.Add("_EDITTED")
        End If

        'Get singlechar Code
        sClassShortname = pelritoUtils.ExtractJSONfield("FeatureShortName", sAllDoet)
        If sClassShortname = "" Then sClassShortname = sClass.Substring(0, 1)

        Return True
    End Function

#Region "Plotbox"
    ''' <summary>
    ''' Builds the Plotbox Extra-column text from a feature's JSON. Field names starting with "_" or
    ''' a digit are skipped, and the first seven of the rest are skipped too (iC 0 to 6). Values
    ''' from the eighth remaining field onward are joined with spaces.
    ''' </summary>
    Private Function GetPlotboxAttributSummary(ByVal sJSON As String) As String
        Dim iC As Integer, sSummary As String = ""
        Dim sFIeldsSummary As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        For Each sOne As String In sFIeldsSummary
            If sOne.StartsWith("_") = True Or Char.IsNumber(sOne.Substring(0, 1)) Then
                Continue For
            End If

            Dim sValue As String = pelritoUtils.ExtractJSONfield(sOne, sJSON)
            If iC > 6 Then
                sSummary = sSummary & sValue & " "
            End If
            iC = iC + 1
        Next
        Return sSummary
    End Function
    ''' <summary>
    ''' Turns an extra-occupant number into the ordinal used as a field prefix: 1 gives "2nd", 2
    ''' gives "3rd", 3 gives "4th". The first occupant uses the plot's own unprefixed fields.
    ''' </summary>
    Private Function mkPrefixString(ByVal iExtras As Integer) As String
        If iExtras = 1 Then Return "2nd"
        If iExtras = 2 Then Return "3rd"
        Return (iExtras + 1).ToString & "th"
    End Function

    ''' <summary>
    ''' Reads occupant i's copy of each preview field, named with the ordinal prefix: preview field
    ''' "Name" with i = 1 reads "2nd Name". Returns "" when all values are empty, which LoadPage
    ''' takes as no more occupants.
    ''' </summary>
    Private Function GetPlotboxExtraOccupantSummary(ByVal i As Integer, ByVal sJSON As String, ByVal sPreviewFields As List(Of String)) As String
        Dim sSummary As String = ""
        For Each sPreviewFIeld As String In sPreviewFields
            sPreviewFIeld = mkPrefixString(i) & " " & sPreviewFIeld
            sSummary = sSummary & pelritoUtils.ExtractJSONfield(sPreviewFIeld, sJSON) & " "
        Next
        Return sSummary.Trim
    End Function
    ''' <summary>
    ''' Set in New when the WORKFLOW setting is "PLOTBOX" in any case. Changes row height, column
    ''' layout, the rendering of PLOT rows, and filter handling in QuickGridUpdate and
    ''' AdvanceSelectedRow.
    ''' </summary>
    Private _bIsPlotbox As Boolean = False
#End Region
    ''' <summary>
    ''' Formats a distance labelled in metres: 7.345 gives "7.3m", 523.6 gives "524m", 4321 gives
    ''' "4.3km", and 100000 or more gives "---".
    ''' </summary>
    Private Function DistDesc(ByVal d As Double) As String
        If d < 10 Then Return d.ToString("0.0") & "m" 'digit with a meter
        If d < 1000 Then Return d.ToString("0") & "m" 'digit with a meter
        If d < 100000 Then Return (d / 1000).ToString("0.0") & "km"
        Return "---"
    End Function

    ''' <summary>
    ''' Renders rows on demand from iTopRow, skipping hidden rows and stopping after 32 visible rows
    ''' (64 on PC) or at the grid's end. Only rows whose column 0 is still empty are filled, so each
    ''' feature's JSON is formatted once; already rendered rows only get their Plotbox height and
    ''' distance refreshed. Preview settings are reloaded only when the class differs from the last
    ''' rendered row, so runs of one class share a single file read.
    ''' </summary>
    Private Sub LoadPage(ByVal iTopRow As Integer)
        Dim sClass As String = "",
        sShort As String = ""
        Dim sPreviewFields As New List(Of String)
        Dim iEndRow As Integer = iTopRow + 32
        If iEndRow >= lstDataView.Rows.Count Then iEndRow = lstDataView.Rows.Count - 1
        Dim iR As Integer = iTopRow, iCount As Integer = 0
        Dim iVisibleCount As Integer = 32
        If pelritoUtils.isPC() = True Then iVisibleCount = 64
        Do Until iR >= lstDataView.Rows.Count Or iCount >= iVisibleCount
            With lstDataView.Rows(iR)
                If .Height > 0 Then
                    If (.Item(0)).ToString = "" Then
                        Dim iFeatureINX As Integer = pelritoUtils.ToInt((.Item(2)).ToString)
                        Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
                        ' sClass remembers which class's preview settings are loaded; a row of
                        ' another class reloads them.
                        If sClass <> f.sCLASS Then LoadPreviewfields(f.sCLASS, sShort, sPreviewFields) : sClass = f.sCLASS
                        Dim sAllDoet As String = f.GetFullSourceData
                        Dim sOut As String = ""

                        ' For PLOT features in Plotbox mode, the first preview field shows only
                        ' the part before its first "-", and the other fields follow. Each extra
                        ' occupant adds a new line and one ROWHEIGHT: a plot with two extra
                        ' occupants ends with three lines and 3 * ROWHEIGHT.
                        If _bIsPlotbox = True AndAlso f.sCLASS.ToUpper = "PLOT" Then
                            'Render Plot on 1st line
                            For Each sPreviewField As String In sPreviewFields
                                If sOut = "" Then
                                    sOut = sOut & pelritoUtils.getCSVField(0, pelritoUtils.ExtractJSONfield(sPreviewField, sAllDoet), "-") & " "
                                Else
                                    sOut = sOut & pelritoUtils.ExtractJSONfield(sPreviewField, sAllDoet) & " "
                                End If
                            Next

                            ' Checks occupants 2 to 4 at most; the first occupant whose fields are
                            ' all empty ends the loop.
                            For i = 1 To 3 'Max 3 occupants
                                Dim sOccupant As String = GetPlotboxExtraOccupantSummary(i, sAllDoet, sPreviewFields)
                                If sOccupant = "" Then Exit For
                                sOut = sOut & System.Environment.NewLine & sOccupant
                                .Height = .Height + ROWHEIGHT
                            Next
                        Else
                            'normal implementation
                            For Each sPreviewField As String In sPreviewFields
                                ' Each entry renders as "Field:value ". btnNavigateBranch later
                                ' reads the text before the first ":" back as a field name.
                                Dim sCode As String = sPreviewField & ":"
                                'Truncate code if it is longer than the character width of the listbox
                                If sCode.Length > 16 Then sCode = ""
                                sOut = sOut & sCode & pelritoUtils.ExtractJSONfield(sPreviewField, sAllDoet) & " "
                            Next

                        End If
                        'place text
                        .Item(0) = sShort
                        .Item(1) = sOut
                        'Set colour
                        .Item(3) = FindStyleINX(f.FeatureColor)
                        'Plotbox summary
                        If _bIsPlotbox = True Then .Item(4) = GetPlotboxAttributSummary(sAllDoet)
                    End If
                    ' Filters reset row heights, so Plotbox rows get their occupant lines back here.
                    If _bIsPlotbox = True AndAlso (.Item(1)).ToString.Split(ChrW(10)).Length > 1 Then .Height = ROWHEIGHT * (.Item(1)).ToString.Split(ChrW(10)).Length
                    ' The distance is recomputed on every pass, even for rendered rows, so a new
                    ' SetCurrentLocation shows on the next LoadPage. It is measured from _dGPSpt
                    ' to the feature's first node, so NodeList must not be empty.
                    If _bShowDistanceText = True Then
                        Dim iFeatureINX As Integer = pelritoUtils.ToInt((.Item(2)).ToString)
                        Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
                        Dim dDist As Double = pelritoMaths.GetDist(_dGPSpt.X, _dGPSpt.Y, f.NodeList.First.X, f.NodeList.First.Y)
                        .Item(4) = DistDesc(dDist)
                    End If

                    'fail safe.  If a period tick has arrused then drop out to redraw
                    If timerGridLoad.Enabled = True Then Exit Sub
                    ' Only visible rows count toward the page limit.
                    iCount = iCount + 1
                End If
            End With
            iR = iR + 1
        Loop

        lstDataView.Refresh()
    End Sub

    ''' <summary>
    ''' When the grid is empty (first load or after SetOutOfDateFlag), adds one empty row per
    ''' feature and then starts timerGridLoad, whose tick renders the visible page. Rows are added
    ''' from the last feature to the first, so the last entry of _jobFeatures appears at the top;
    ''' column 2 still holds each feature's true index.
    ''' </summary>
    Public Sub LoadDataGrid()
        SetupCols()
        'Quick build of feature data (used when launched)
        If lstDataView.Rows.Count = 0 Then
            Dim iC As Integer
            For iC = _jobFeatures.Count - 1 To 0 Step -1
                Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iC)
                AddDataViewRow(f.sFOID, "", "", iC)
            Next
            '3. Ensure if refilter takes place all records are shown
            _bFilterReapplyNeeded = True
        End If

        timerGridLoad.Enabled = True
    End Sub

    ''' <summary>
    ''' Adjusts row indexes on the basis that the feature at iOldInx has left _jobFeatures and its
    ''' replacement is the last entry. Outside Plotbox mode, small lists (under 300) or an empty
    ''' grid are cleared for a full rebuild instead. Otherwise each index above iOldInx drops by
    ''' one, the old row is removed, and a new unrendered row points at the last index. Example:
    ''' with 400 features and iOldInx 5, rows for 6 to 399 become 5 to 398 and the new row points at
    ''' 399.
    ''' </summary>
    Public Sub QuickGridUpdate(ByVal sFOID As String, ByVal iOldInx As Integer)
        If (_jobFeatures.Count < 300 Or lstDataView.Rows.Count = 0) And Not _bIsPlotbox Then
            SetOutOfDateFlag()
            Return
        End If

        Dim i As Integer = 0, iRemovalInx As Integer = -1
        For Each r As Resco.Controls.SmartGrid.Row In lstDataView.Rows
            Dim x As Integer = pelritoUtils.ToInt(r.Item(2).ToString)
            If x = iOldInx Then
                iRemovalInx = i
            ElseIf x > iOldInx Then
                r.Item(2) = x - 1
            End If
            i = i + 1
        Next
        If iRemovalInx > -1 Then lstDataView.Rows.RemoveAt(iRemovalInx)

        'add as last record (assume it will be removed and resorted by datetime after a database reload
        AddDataViewRow(sFOID, "", "", _jobFeatures.Count - 1)
    End Sub

    ''' <summary>
    ''' An empty grid serves as the out-of-date marker, because LoadDataGrid rebuilds only when
    ''' there are no rows.
    ''' </summary>
    Public Sub SetOutOfDateFlag()
        lstDataView.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Must be called before LoadDataGrid. The same list object is kept, so later changes to it
    ''' must be followed by QuickGridUpdate or SetOutOfDateFlag.
    ''' </summary>
    Public Sub SetJobFeatureList(ByVal flist As List(Of pelritoDataEngine.pelritoFeature))
        _jobFeatures = flist
    End Sub

    ''' <summary>
    ''' Returns the feature for the active row, or Nothing when nothing is selected. Records that
    ''' row in _inxBeingEdited for AdvanceSelectedRow.
    ''' </summary>
    Public Function GetSelectedFeature() As pelritoDataEngine.pelritoFeature
        If lstDataView.ActiveRowIndex < 0 Then Return Nothing
        Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(lstDataView.ActiveRowIndex)
        Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
        Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
        _inxBeingEdited = lstDataView.ActiveRowIndex
        Return f
    End Function

    Private Sub lstDataView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstDataView.MouseDown
    End Sub

    ''' <summary>
    ''' Scrolling only restarts the timer. The tick renders the new top page, and a scroll during a
    ''' render makes LoadPage stop early.
    ''' </summary>
    Private Sub lstDataView_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDataView.Scroll
        timerGridLoad.Enabled = True
    End Sub

    ''' <summary>
    ''' The timer is switched off first, since LoadPage treats an enabled timer as a request to
    ''' abandon its pass. A pending reapply after a rebuild runs ApplyFilter, which renders its own
    ''' page; otherwise only the top page is rendered. The tree-feature filter runs once, on the
    ''' first tick after SetupCols set _bRunParentFilter, and it resets the breadcrumb.
    ''' </summary>
    Private Sub timerGridLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerGridLoad.Tick
        Dim bReapplyFilter As Boolean = False
        timerGridLoad.Enabled = False
        If _sCurrentFiltertype <> "" AndAlso _bFilterReapplyNeeded Then bReapplyFilter = True
        If Not bReapplyFilter Then
            LoadPage(lstDataView.TopmostRowIndex)
        Else
            ApplyFilter(_sCurrentFiltertype)
        End If
        _bFilterReapplyNeeded = False
        If _bRunParentFilter Then
            _bRunParentFilter = False
            _TreeBreadcrumb = ""
            ApplyFilter("6," & _sTreeNavigateFeatures)
        End If
    End Sub

    ''' <summary>
    ''' Grid row of the last feature returned by GetSelectedFeature. It is -1 until then, which
    ''' makes AdvanceSelectedRow return False.
    ''' </summary>
    Dim _inxBeingEdited As Integer = -1
    ''' <summary>
    ''' Set by LoadDataGrid after a rebuild so the next tick reapplies _sCurrentFiltertype to the
    ''' new rows; the tick then clears it.
    ''' </summary>
    Private _bFilterReapplyNeeded As Boolean = False


#Region "Tree break through"
    ''' <summary>
    ''' Comma list of "field:value" pairs, newest first, such as "Pole:17,Line:4". The first pair,
    ''' and a second if present, feed filter code "7,".
    ''' </summary>
    Private _TreeBreadcrumb As String = ""
    ''' <summary>
    ''' Comma list of class names used with filter code "6," for the top level of the tree.
    ''' </summary>
    Private _sTreeNavigateFeatures As String

    ''' <summary>
    ''' Steps back up the tree. With more than one pair, only the second pair is kept and filtered
    ''' on, so "B:2,A:1" becomes "A:1". With one pair or none, the breadcrumb is cleared and the
    ''' top-level class list is shown again.
    ''' </summary>
    Private Sub btnResetTreeFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnResetTreeFilter.Click
        If _TreeBreadcrumb.Contains(",") Then
            _TreeBreadcrumb = pelritoUtils.getCSVField(1, _TreeBreadcrumb, ",")
            ApplyFilter("7," & _TreeBreadcrumb)
        Else
            _TreeBreadcrumb = ""
            ApplyFilter("6," & _sTreeNavigateFeatures)
        End If
    End Sub

    ''' <summary>
    ''' Steps down from the selected row. The field name is the label before the first ":" in the
    ''' row's preview text, i.e. its first preview field; its value is read from the feature's JSON
    ''' and the pair is prepended to the breadcrumb. Example: text "Pole:17 Span:3" with breadcrumb
    ''' "Line:4" gives "Pole:17,Line:4". Trim removes the trailing comma left when the breadcrumb
    ''' was empty.
    ''' </summary>
    Private Sub btnNavigateBranch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNavigateBranch.Click
        Dim iRow As Integer = lstDataView.ActiveRowIndex
        If iRow < 0 Then Exit Sub
        Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(iRow)
        'Read current features.
        Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
        Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
        Dim sData As String = f.GetFullSourceData
        Dim sSingleDesciptorField As String = pelritoUtils.getCSVField(0, (r.Item(1)).ToString, ":")
        Dim sRootFOID As String = pelritoUtils.ExtractJSONfield(sSingleDesciptorField, sData)
        _TreeBreadcrumb = sSingleDesciptorField & ":" & sRootFOID & "," & _TreeBreadcrumb
        _TreeBreadcrumb = _TreeBreadcrumb.Trim(",")
        'apply filter
        ApplyFilter("7," & _TreeBreadcrumb)

    End Sub
#End Region

    ''' <summary>
    ''' Stored by ApplyFilter, with "1" kept as ""; a non-empty value is reapplied by the timer tick
    ''' after a rebuild.
    ''' </summary>
    Private _sCurrentFiltertype As String = "" '2 for hide, '3 for no filter, 4 inventry, '5 for attribute search, '6 master tree filter, '7;tree filter with attribute

    ''' <summary>
    ''' Restores every row to ROWHEIGHT, clears the search term kept in btnSearch.Tag and hides the
    ''' custom scrollbar. Plotbox rows regain their occupant heights when LoadPage next reaches
    ''' them.
    ''' </summary>
    Private Sub FilterShowAll()
        btnSearch.Text = "Search"
        btnSearch.Tag = ""
        For Each r As Resco.Controls.SmartGrid.Row In lstDataView.Rows
            r.Height = ROWHEIGHT
        Next
        myVscrollBar.Visible = False
    End Sub

    ''' <summary>
    ''' Overlays myVscrollBar on the grid's right edge, sized over the grid's scroll area plus 2
    ''' pixels, with a range based on the visible row count. With LargeChange 5 and Maximum iVisCnt
    ''' + 5, the highest value a user can reach is iVisCnt + 1. FindVisibleRow maps each value to a
    ''' row.
    ''' </summary>
    Private Sub ShowVScrollBar(ByVal iVisCnt As Integer)
        myVscrollBar.Maximum = iVisCnt + 5
        myVscrollBar.LargeChange = 5
        myVscrollBar.Top = lstDataView.Top
        myVscrollBar.Height = lstDataView.Height
        myVscrollBar.Width = lstDataView.ScrollWidth + pelritoUtils.pixels(2)
        myVscrollBar.Left = lstDataView.Left + lstDataView.Width - myVscrollBar.Width
        myVscrollBar.Visible = True
    End Sub

    ''' <summary>
    ''' Hides features whose colour equals the named colour "Gray" and shows all others at
    ''' ROWHEIGHT.
    ''' </summary>
    Private Sub FilterHideEdited()
        'Hide all edited records.  For Updator/Inspector workflow
        Dim iFeatureColour As Color = pelritoUtils.GetColorFromName("Gray")
        Dim iVisCnt As Integer
        For Each r As Resco.Controls.SmartGrid.Row In lstDataView.Rows
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            If f.FeatureColor = iFeatureColour Then
                r.Height = 0
            Else
                r.Height = ROWHEIGHT
                iVisCnt = iVisCnt + 1
            End If
        Next
        ShowVScrollBar(iVisCnt)
    End Sub

    ''' <summary>
    ''' Here bHide True means the row stays visible. A row is shown when its source contains
    ''' Complete:"No" or has no _EDITTED field, and hidden otherwise. Used for filter code "8"
    ''' through ShowToDo.
    ''' </summary>
    Private Sub FilterHideAnyEdited()
        'Show all records that HAVE NOT yet been edited.
        Dim iVisCnt As Integer
        For Each r As Resco.Controls.SmartGrid.Row In lstDataView.Rows
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)

            Dim sFullData = f.GetFullSourceData
            Dim bHide As Boolean = False

            If sFullData.Contains("Complete:""No""") Then bHide = True
            If sFullData.Contains("_EDITTED") = False Then bHide = True

            If bHide = True Then
                iVisCnt = iVisCnt + 1
                r.Height = ROWHEIGHT
            Else
                r.Height = 0
            End If
        Next
        ShowVScrollBar(iVisCnt)

    End Sub

#Region "Find the biggest girth"
    ''' <summary>
    ''' Holds, per species or species-plus-thin group, the largest girths found so far in descending
    ''' order. The matching feature indexes sit at the same positions in dLargestInxList.
    ''' </summary>
    Private Class InventorySummary
        Public sSpecies As String
        Public dLargestList As List(Of Double)
        Public dLargestInxList As List(Of Integer)
        Public Sub New(ByVal Species As String)
            sSpecies = Species
            dLargestList = New List(Of Double)
            dLargestInxList = New List(Of Integer)
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Inserts dGirth into the group's descending list before the first smaller value, then trims
    ''' the list to iMaxRecordsPerSpecies. A value no larger than any entry, ties included, is
    ''' appended only while there is room. A non-empty sThin makes a separate "species+thin" group
    ''' limited to one record. Example with a limit of 2: [50, 40] plus 45 gives [50, 45, 40],
    ''' trimmed to [50, 45]; adding 30 then changes nothing.
    ''' </summary>
    Private Sub AddToSummary(ByVal mySummary As List(Of InventorySummary), ByVal iMaxRecordsPerSpecies As Integer, ByVal sSpecies As String, ByVal dGirth As Double, ByVal sThin As String, ByVal inx As Integer)
        'Find the list of largest girth for each species
        Dim bFound As Boolean, iC As Integer = 0, iSpeciesInx As Integer = -1

        If sThin <> "" Then
            sSpecies = sSpecies & "+" & sThin
            iMaxRecordsPerSpecies = 1
        End If

        For Each i As InventorySummary In mySummary
            If i.sSpecies = sSpecies Then iSpeciesInx = iC
            iC = iC + 1
        Next
        If iSpeciesInx = -1 Then
            mySummary.Add(New InventorySummary(sSpecies))
            iSpeciesInx = mySummary.Count - 1
        End If
        bFound = False
        For i = 0 To mySummary(iSpeciesInx).dLargestList.Count - 1
            If dGirth > mySummary(iSpeciesInx).dLargestList.Item(i) Then
                mySummary(iSpeciesInx).dLargestList.Insert(i, dGirth)
                mySummary(iSpeciesInx).dLargestInxList.Insert(i, inx)
                If mySummary(iSpeciesInx).dLargestList.Count > iMaxRecordsPerSpecies Then
                    mySummary(iSpeciesInx).dLargestList.RemoveAt(iMaxRecordsPerSpecies)
                    mySummary(iSpeciesInx).dLargestInxList.RemoveAt(iMaxRecordsPerSpecies)
                End If
                bFound = True
                Exit For
            End If
        Next
        If bFound = False And mySummary(iSpeciesInx).dLargestList.Count < iMaxRecordsPerSpecies Then
            mySummary(iSpeciesInx).dLargestList.Add(dGirth)
            mySummary(iSpeciesInx).dLargestInxList.Add(inx)

        End If
    End Sub

    ''' <summary>
    ''' Shows every row whose column 2 equals the given feature index; each call scans the whole
    ''' grid.
    ''' </summary>
    Private Sub mkInxVisible(ByVal iLargeGirthInx As Integer)
        For Each r As Resco.Controls.SmartGrid.Row In lstDataView.Rows
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            If iFeatureINX = iLargeGirthInx Then r.Height = ROWHEIGHT
        Next
    End Sub

    ''' <summary>
    ''' Scans features from last to first and returns the first 10 characters of the first _EDITTED
    ''' value longer than 10 characters, or "" if there is none. Values of exactly 10 characters are
    ''' skipped here.
    ''' </summary>
    Private Function FindLastInspectionDate() As String
        For iC As Integer = _jobFeatures.Count - 1 To 0 Step -1
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iC)
            Dim sFullData = f.GetFullSourceData
            Dim sInspectionEdittedDate As String = pelritoUtils.ExtractJSONfield("_EDITTED", sFullData)
            If sInspectionEdittedDate.Length > 10 Then
                sInspectionEdittedDate = sInspectionEdittedDate.Substring(0, 10)
                Return sInspectionEdittedDate
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' For the current plot, shows up to 4 trees per species (2 when the plot size is under 0.03):
    ''' those with the largest DBH among the trees edited on the last inspection date. Plot number
    ''' and size are read from cache files. Every row is hidden first, and only the chosen feature
    ''' indexes are shown again. With no inspection date, a message is shown and row heights stay as
    ''' they were.
    ''' </summary>
    Private Sub FilterInventry()
        'Is a listbox with only x records ever shown for each species.  x=2 for riparian zones
        '2. need to find highest inspection#
        'Show only those records for a particular inspection#.  Positive=live trees.  negative=deadwood
        'For each entry greater than the inspection# record highest girth.  addup to 2 records per species.
        Dim calcSummary As New List(Of InventorySummary)

        Dim iMaxRecordsPerSpecies As Integer = 4
        Dim sPlotNo As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\PlotNo.txt")
        Dim sStrPlotSize As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\PlotSize.txt")
        If pelritoUtils.ToDouble(sStrPlotSize) < 0.03 Then iMaxRecordsPerSpecies = 2

        'Find last inspection period ( probably should be * maybe we are doing a supplemental inspection.... but thats for the spatial database to work out)
        Dim sLastInspectionDate As String = FindLastInspectionDate()
        If sLastInspectionDate = "" Then
            MessageBox.Show("No Inventory Date found")
            Exit Sub
        End If
        'hide all
        'For each record
        ' (1) Jump to bottom of list (so only need to clac once per species
        ' (2) logic=1.series plotNo=<current plot> 2. Edittedfield=<last inspeciton>  
        For i = 0 To lstDataView.Rows.Count - 1
            Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(i)
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            Dim sFullData = f.GetFullSourceData
            If pelritoUtils.ExtractJSONfield("PlotNo", sFullData) = sPlotNo Then
                Dim sSpecies As String, dGirth As Double, sThin As String, sInspectionDate As String
                sSpecies = pelritoUtils.ExtractJSONfield("Species", sFullData)
                dGirth = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("DBH", sFullData))
                sThin = pelritoUtils.ExtractJSONfield("Thin", sFullData)
                sInspectionDate = pelritoUtils.ExtractJSONfield("_EDITTED", sFullData)
                'only use the first 10 digits for a date
                If sInspectionDate.Length > 10 Then sInspectionDate = sInspectionDate.Substring(0, 10)
                ' Dates are compared on their first 10 characters. Rows with no species or a DBH
                ' of 0 or less are left out.
                If sInspectionDate = sLastInspectionDate And sSpecies <> "" And dGirth > 0 Then
                    ' Add to species list
                    AddToSummary(calcSummary, iMaxRecordsPerSpecies, sSpecies, dGirth, sThin, iFeatureINX)
                End If
            End If
            r.Height = 0
        Next

        'It is line item manipulation.  Work through the calc summary and make lineitem visible.
        For Each i As InventorySummary In calcSummary
            For Each iVisibleFeature As Integer In i.dLargestInxList
                mkInxVisible(iVisibleFeature)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Shows only rows whose class equals sFeature exactly, case included.
    ''' </summary>
    Private Sub FilterFeature(ByVal sFeature As String)
        For i = 0 To lstDataView.Rows.Count - 1
            Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(i)
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            If f.sCLASS = sFeature Then
                r.Height = ROWHEIGHT
            Else
                r.Height = 0
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows rows whose class is in the comma list, ignoring case. Entries are not trimmed, so
    ''' "POLE, SPAN" does not match SPAN.
    ''' </summary>
    Private Sub FilterListOfFeatures(ByVal sFeatures As String)
        Dim sFeaturesAsList As List(Of String) = sFeatures.ToUpper.Split(",").ToList
        For i = 0 To lstDataView.Rows.Count - 1
            Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(i)
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            If sFeaturesAsList.IndexOf(CType(f.sCLASS.ToUpper, String)) > -1 Then
                r.Height = ROWHEIGHT
            Else
                r.Height = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches each feature's full source for the lowercased term. An empty term shows all rows; a
    ''' term starting with "=" is wrapped in quotes to match a whole JSON value, so "=Oak" searches
    ''' for "oak" with its quotes. The first match becomes the active row. With bDisplayEdited
    ''' False, rows whose source contains _EDITTED are hidden even when matched. The raw term is
    ''' kept in btnSearch.Tag for btnSearch_Click and btnShowEdited_Click.
    ''' </summary>
    Private Sub FilterAttribute(ByVal sSearchTerm As String, ByVal bDisplayEdited As Boolean)
        Dim bFirstMatch As Boolean = True
        Dim sSearchtitle As String = "Search:"
        Dim iVisCnt As Integer = 0
        ' On non-PC devices the button drops the "Search:" prefix once a term is set.
        If pelritoUtils.isPC = False And sSearchTerm <> "" Then sSearchtitle = ""
        btnSearch.Text = sSearchtitle & sSearchTerm
        btnSearch.Tag = sSearchTerm
        Cursor.Current = Cursors.WaitCursor
        sSearchTerm = sSearchTerm.ToLower
        If sSearchTerm.StartsWith("=") Then
            ' Replace removes every "=", not only the leading one.
            sSearchTerm = """" & sSearchTerm.Replace("=", "") & """"
        End If
        ' GetOtmisedFullSourceData is called with 1 before the loop, with 0 and each feature's
        ' fpos inside it, and with -1 after it. FilterPreviewAttribute uses the same bracket.
        pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(1, -1)

        'Longesttime ever taken to load 400 full sources = 1 sec
        For i = 0 To lstDataView.Rows.Count - 1
            Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(i)
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            Dim sFullSource As String = pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(0, f.fpos)
            If sSearchTerm = "" Or sFullSource.ToLower.Contains(sSearchTerm) = True Then
                r.Height = ROWHEIGHT
                iVisCnt = iVisCnt + 1
                If bFirstMatch Then lstDataView.ActiveRowIndex = i : bFirstMatch = False
            Else
                r.Height = 0
            End If
            If (bDisplayEdited = False) Then
                If sFullSource.Contains("_EDITTED") = True Then r.Height = 0
            End If
        Next
        pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(-1, -1) 'reset 

        Cursor.Current = Cursors.Default
        ShowVScrollBar(iVisCnt)
    End Sub

    Private Sub FilterPreviewAttribute(ByVal sSearchTerm As String)
        Dim bFirstMatch As Boolean = True

        Dim sSearchAttr As String = pelritoUtils.getCSVField(0, sSearchTerm, ",")
        Dim sSearchField As String = pelritoUtils.getCSVField(0, sSearchAttr, ":")
        Dim sSearchValue As String = pelritoUtils.getCSVField(1, sSearchAttr, ":")

        Dim iVisCnt As Integer = 0

        pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(1, -1)

        'Longesttime ever taken to load 400 full sources = 1 sec
        For i = 0 To lstDataView.Rows.Count - 1
            Dim r As Resco.Controls.SmartGrid.Row = lstDataView.Rows(i)
            Dim iFeatureINX As Integer = pelritoUtils.ToInt((r.Item(2)).ToString)
            Dim f As pelritoDataEngine.pelritoFeature = _jobFeatures(iFeatureINX)
            Dim sShort As String = ""
            Dim sPreviewFields As New List(Of String)
            LoadPreviewfields(f.sCLASS, sShort, sPreviewFields)
            ' Each row starts hidden and is shown only on a full match.
            r.Height = 0
            If sPreviewFields.IndexOf(sSearchField) > -1 Then

                Dim sFullSource As String = pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(0, f.fpos)
                Dim bMatch = False
                If pelritoUtils.ExtractJSONfield(sSearchField, sFullSource) = sSearchValue Then
                    bMatch = True
                    'if there is a second term slect it
                    If sSearchTerm.Contains(",") Then
                        Dim sSecondPart As String = pelritoUtils.getCSVField(1, sSearchTerm, ",")
                        Dim sSecondAttr As String = pelritoUtils.getCSVField(0, sSecondPart, ":")
                        Dim sSecondValue As String = pelritoUtils.getCSVField(1, sSecondPart, ":")
                        If pelritoUtils.ExtractJSONfield(sSecondAttr, sFullSource) <> sSecondValue Then bMatch = False
                    End If

                    If bMatch = True Then
                        'visible
                        r.Height = ROWHEIGHT
                        iVisCnt = iVisCnt + 1
                        If bFirstMatch Then lstDataView.ActiveRowIndex = i : bFirstMatch = False
                    End If
                End If
            End If
        Next
        pelritoDataEngine.pelritoFeature.GetOtmisedFullSourceData(-1, -1) 'reset
        Cursor.Current = Cursors.Default
        ShowVScrollBar(iVisCnt)
    End Sub

    ''' <summary>
    ''' Dispatches a filter code: "1" all, "2" hide gray, "3,&lt;class&gt;", "4" inventory,
    ''' "5,&lt;term&gt;", "6,&lt;class list&gt;", "7,&lt;field:value[,field:value]&gt;", "8" not yet
    ''' done. Unknown codes change no heights. Afterwards the grid scrolls to the top, the first
    ''' page is rendered, and the code is stored ("1" as empty) so it can be reapplied after a
    ''' rebuild.
    ''' </summary>
    Public Sub ApplyFilter(ByVal sFiltertype As String)
        If sFiltertype = "1" Then 'show all
            FilterShowAll()
        ElseIf sFiltertype = "2" Then 'hide edite
            FilterHideEdited()
        ElseIf sFiltertype.StartsWith("3,") Then
            'if no feature/record does not exist.
            If sFiltertype.Length <= 2 Then
                FilterShowAll()
            Else
                FilterFeature(sFiltertype.Substring(2))
            End If
        ElseIf sFiltertype = "4" Then
            FilterInventry()
        ElseIf sFiltertype.StartsWith("5,") Then
            Dim bDisplayEdittedRecord As Boolean = True
            ' The edited-records toggle text decides whether edited rows stay visible in the
            ' search.
            If btnShowEdited.Text.Contains("Hidden") Then bDisplayEdittedRecord = False
            FilterAttribute(sFiltertype.Substring(2), bDisplayEdittedRecord)
        ElseIf sFiltertype.StartsWith("6,") Then
            'filter for having a feature from a list
            Cursor.Current = Cursors.WaitCursor
            FilterListOfFeatures(sFiltertype.Substring(2))
            Cursor.Current = Cursors.Default
        ElseIf sFiltertype.StartsWith("7,") Then
            Cursor.Current = Cursors.WaitCursor
            FilterPreviewAttribute((sFiltertype.Substring(2)))
            Cursor.Current = Cursors.Default
        ElseIf sFiltertype = "8" Then
            FilterHideAnyEdited()
        End If

        lstDataView.TopmostRowIndex = 0
        LoadPage(lstDataView.TopmostRowIndex)

        _sCurrentFiltertype = sFiltertype
        If _sCurrentFiltertype = "1" Then _sCurrentFiltertype = ""
    End Sub

    ''' <summary>
    ''' Last position from SetCurrentLocation, used only for the distance column; Z stays 0.
    ''' </summary>
    Dim _dGPSpt As New pelritoMaths.dPT3d(0, 0, 0)
    Public Sub SetCurrentLocation(ByVal dGPSX As Double, ByVal dGPSY As Double)
        _dGPSpt.X = dGPSX
        _dGPSpt.Y = dGPSY
    End Sub
    ''' <summary>
    ''' When True, LoadPage writes DistDesc into column 4 of every page row.
    ''' </summary>
    Dim _bShowDistanceText As Boolean = False
    ''' <summary>
    ''' Turning distances on moves 90 scaled pixels from the Data column to the Extra column;
    ''' turning them off moves them back and shrinks Extra to 1. The width checks against 10 stop
    ''' repeated calls from shifting the columns twice. The page is then rerendered.
    ''' </summary>
    Public Sub AddDistanceText(ByVal bON As Boolean)
        If bON = True Then
            _bShowDistanceText = bON
            If lstDataView.Columns.Item(4).Width < 10 Then
                lstDataView.Columns.Item(1).Width -= pelritoUtils.pixels(90)
                lstDataView.Columns.Item(4).Width = pelritoUtils.pixels(90)
            End If
        Else
            _bShowDistanceText = False
            If lstDataView.Columns.Item(4).Width > 10 Then
                lstDataView.Columns.Item(1).Width += pelritoUtils.pixels(90)
                lstDataView.Columns.Item(4).Width = 1
            End If
        End If

        LoadPage(lstDataView.TopmostRowIndex)
    End Sub
    ''' <summary>
    ''' Shows all rows, but only when a filter is active.
    ''' </summary>
    Private Sub EnsureFilterCleared()
        If _sCurrentFiltertype = "" Then Exit Sub
        ApplyFilter("1")

    End Sub

    ''' <summary>
    ''' Picks a top row that keeps iRow on screen. A row more than 10 from the end, or within the
    ''' first 10, becomes the top itself. Near the end, heights are summed upward until they exceed
    ''' the grid height, so the last page stays full. Example: grid height 300, rows of 56, iRow 95
    ''' of 100: rows 95 to 90 sum to 336, the loop stops at iRow 89 and returns 91, so rows 91 to 95
    ''' (280 pixels) fit.
    ''' </summary>
    Private Function FindTopShowableRow(ByVal iRow) As Integer
        If iRow < lstDataView.Rows.Count - 10 Or iRow <= 10 Then Return CInt(iRow)
        Dim iHeight As Integer = 0
        While iRow > 0
            iHeight = iHeight + lstDataView.Rows(iRow).Height
            iRow -= 1
            If iHeight > lstDataView.Height Then
                Return iRow + 2
            End If
        End While
        Return 0
    End Function

    ''' <summary>
    ''' Unhides the row if a filter hid it, selects it and scrolls so it is visible.
    ''' </summary>
    Private Sub HighlihgtAndEnsureVisible(ByVal iRow As Integer)
        If lstDataView.Rows.Item(iRow).Height = 0 Then lstDataView.Rows.Item(iRow).Height = ROWHEIGHT
        lstDataView.ActiveRowIndex = iRow
        lstDataView.TopmostRowIndex = FindTopShowableRow(iRow)
    End Sub
    ''' <summary>
    ''' Moves the selection after an edit according to btnAdvance.Tag: 1 down, -1 up, anything else
    ''' off. Down reselects _inxBeingEdited itself, which holds the next row once QuickGridUpdate
    ''' has removed the edited row and shifted later rows up; up selects the row before. Returns
    ''' False with no prior selection, at the list edge, or when off. In Plotbox mode any filter is
    ''' cleared first.
    ''' </summary>
    Public Function AdvanceSelectedRow() As Boolean
        If _inxBeingEdited < 0 Then Return False

        Dim iAdvanceDirection As Integer = pelritoUtils.ToInt(btnAdvance.Tag)
        If _bIsPlotbox Then EnsureFilterCleared()
        If iAdvanceDirection = 1 Then
            If _inxBeingEdited >= lstDataView.Rows.Count - 1 Then Return False
            HighlihgtAndEnsureVisible(_inxBeingEdited)
        ElseIf iAdvanceDirection = -1 Then
            If _inxBeingEdited < 1 Then Return False
            HighlihgtAndEnsureVisible(_inxBeingEdited - 1)
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compact layout for non-PC screens: halves the relocate panel and its buttons, lines the
    ''' buttons up left to right, hides btnExpand and widens the scroll area. Button texts are set
    ''' without the "Edited:" and "Advance:" prefixes, matching what the click handlers write on
    ''' non-PC devices.
    ''' </summary>
    Private Sub MakeSerachPanelSmaller()
        PanelRelocateTools.Height = PanelRelocateTools.Height / 2
        PanelRelocateTools.Width = Me.Width
        btnSearch.Height = btnSearch.Height / 2
        btnSearch.Width = pelritoUtils.pixels(120)
        btnClr.Height = btnClr.Height / 2
        btnClr.Left = btnSearch.Left + btnSearch.Width + 3
        btnShowEdited.Height = btnShowEdited.Height / 2
        btnShowEdited.Width = pelritoUtils.pixels(120)
        btnShowEdited.Left = btnClr.Left + btnClr.Width + 10
        btnAdvance.Height = btnAdvance.Height / 2
        btnAdvance.Left = btnShowEdited.Left + btnShowEdited.Width + 3
        btnAdvance.Width = btnShowEdited.Width
        btnExpand.Visible = False  'no need as there is no funtionality requried in for the map.
        lstDataView.ScrollWidth += pelritoUtils.pixels(8)
        btnShowEdited.Text = "Shown"
        btnAdvance.Text = "Down"
    End Sub

    ''' <summary>
    ''' Compact layout for the tree panel: halves heights, fixes widths and right-aligns
    ''' btnNavigateBranch with a 10-pixel margin.
    ''' </summary>
    Private Sub MakeNavigatePanelSmaller()
        panelTreeNavigation.Height = panelTreeNavigation.Height / 2
        panelTreeNavigation.Width = Me.Width
        btnResetTreeFilter.Height = btnResetTreeFilter.Height / 2
        btnResetTreeFilter.Width = pelritoUtils.pixels(120)
        btnNavigateBranch.Height = btnNavigateBranch.Height / 2
        btnNavigateBranch.Width = pelritoUtils.pixels(120)
        btnNavigateBranch.Left = Me.Width - btnNavigateBranch.Width - pelritoUtils.pixels(10)
    End Sub

    ''' <summary>
    ''' Gives the tree buttons and the selection highlight a fixed accent colour when
    ''' pelritoUtils.isELTARELMobile returns True.
    ''' </summary>
    Private Sub PersonaliseMe()
        If (pelritoUtils.isELTARELMobile()) Then
            Dim appBarColor = Color.FromArgb(0, 178, 92)
            btnResetTreeFilter.BackColor = appBarColor
            btnNavigateBranch.BackColor = appBarColor
            lstDataView.SelectionBackColor = appBarColor
        End If
    End Sub

    ''' <summary>
    ''' Set by SetupCols from the TOPLEVELFEATURE setting and consumed once by the first timer tick.
    ''' </summary>
    Dim _bRunParentFilter As Boolean = False
    ''' <summary>
    ''' Sets fonts and ROWHEIGHT before any rows exist, because AddDataViewRow and the filters copy
    ''' ROWHEIGHT into rows. Plotbox mode is detected here from WORKFLOW, so SetupCols and LoadPage
    ''' both see it. The Plotbox height of 30 is applied last and overrides the PC value.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        If pelritoUtils.isPC = True Then lstDataView.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular)

        ROWHEIGHT = pelritoUtils.pixels(56)
        If pelritoUtils.isPC = True Then ROWHEIGHT = pelritoUtils.pixels(60) 'Increased on PC because need to click exactly right on habdhelid tablet??

        If pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper = "PLOTBOX" Then _bIsPlotbox = True
        If _bIsPlotbox = True Then
            ROWHEIGHT = pelritoUtils.pixels(30)
        End If
        lstDataView.ScrollWidth = pelritoUtils.pixels(32)
        btnSearch.Tag = ""
        PersonaliseMe()
    End Sub
    Private _bShowOnlyNoEdittedField As Boolean = False
    ''' <summary>
    ''' Cycles Down, Up, Off, then Down again; the Tag (1, -1, 0) is what AdvanceSelectedRow reads.
    ''' The Contains checks work with or without the PC "Advance: " prefix. Focus then returns to
    ''' the grid.
    ''' </summary>
    Private Sub btnAdvance_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdvance.Click
        Dim sOffset As String = "Advance: "
        If pelritoUtils.isPC = False Then sOffset = ""
        If btnAdvance.Text.Contains("Down") Then
            btnAdvance.Text = sOffset & "Up"
            btnAdvance.Tag = "-1"
        ElseIf btnAdvance.Text.Contains("Up") Then
            btnAdvance.Text = sOffset & "Off"
            btnAdvance.Tag = "0"
        ElseIf btnAdvance.Text.Contains("Off") Then
            btnAdvance.Text = sOffset & "Down"
            btnAdvance.Tag = "1"
        End If
        lstDataView.Focus()
    End Sub

    ''' <summary>
    ''' Passes the current search term, kept in btnSearch.Tag and "" when none, to the host.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim sCurrentFilter As String = btnSearch.Tag
        RaiseEvent eSearchRequest(sCurrentFilter)
    End Sub

    Private Sub PanelRelocateTools_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles PanelRelocateTools.GotFocus

    End Sub

    ''' <summary>
    ''' Toggles Shown and Hidden, reruns the current text search with the new setting, and rerenders
    ''' from the top. _sCurrentFiltertype is left unchanged.
    ''' </summary>
    Private Sub btnShowEdited_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShowEdited.Click
        Dim sOffset As String = "Edited:"
        If pelritoUtils.isPC = False Then sOffset = ""
        Dim bShowEditted As Boolean = True
        If btnShowEdited.Text.Contains("Shown") Then
            btnShowEdited.Text = sOffset & "Hidden"
            bShowEditted = False
        Else
            btnShowEdited.Text = sOffset & "Shown"
            bShowEditted = True
        End If
        FilterAttribute(btnSearch.Tag, bShowEditted)
        lstDataView.TopmostRowIndex = 0
        LoadPage(lstDataView.TopmostRowIndex)

    End Sub

    ''' <summary>
    ''' Moves the selection by iDirection, skipping hidden rows; at either end of the grid the
    ''' selection stays where it is.
    ''' </summary>
    Public Sub RowMove(ByVal iDirection As Integer)
        Dim iNewRow As Integer = lstDataView.ActiveRowIndex
        Do
            iNewRow = iNewRow + iDirection
            If iNewRow < 0 Or iNewRow >= lstDataView.Rows.Count Then
                Exit Sub
            End If
            If lstDataView.Rows(iNewRow).Height <> 0 Then
                lstDataView.ActiveRowIndex = iNewRow
                lstDataView.Focus()
                Exit Sub
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Clears the text search, respecting the edited toggle, while keeping the previously selected
    ''' row at the top of the view. Storing "5," means a rebuild reapplies an empty search rather
    ''' than no filter.
    ''' </summary>
    Private Sub btnClr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClr.Click
        Dim bShowEditted As Boolean = True
        Dim iSelectedRowSoNotLost As Integer = lstDataView.ActiveRowIndex
        If btnShowEdited.Text.Contains("Hidden") Then bShowEditted = False
        FilterAttribute("", bShowEditted)
        _sCurrentFiltertype = "5,"
        lstDataView.TopmostRowIndex = iSelectedRowSoNotLost
        LoadPage(lstDataView.TopmostRowIndex)
    End Sub

    ''' <summary>
    ''' Toggles between the parent's full width and the stored width kept in btnExpand.Tag, and
    ''' tells the host to hide or show the map.
    ''' </summary>
    Private Sub btnExpand_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExpand.Click
        If btnExpand.Text = ">>" Then
            btnExpand.Tag = Me.Width
            Me.Width = Me.Parent.Width
            RaiseEvent eShowMap(False)
            btnExpand.Text = "<<"
        Else
            Me.Width = pelritoUtils.ToInt(btnExpand.Tag)
            RaiseEvent eShowMap(True)
            btnExpand.Text = ">>"
        End If
    End Sub

#Region "Scroll As you move down the lisst"
    ''' <summary>
    ''' Fixed page length, in visible rows, used by FindVisibleRow.
    ''' </summary>
    Private Function CalcPageLength() As Integer
        Return 14
    End Function

    ''' <summary>
    ''' Maps a custom scrollbar value, counted in visible rows, to a grid row index. Each try finds
    ''' the row where iScrollPos visible rows have been passed and counts the visible rows from
    ''' there. If fewer than CalcPageLength (14) remain, iScrollPos drops by one and it tries again,
    ''' so the last page stays full. Example: 20 rows, all visible, value 10: tries 10 to 7 leave 10
    ''' to 13 rows, try 6 leaves 14, so row 6 is returned.
    ''' </summary>
    Private Function FindVisibleRow(ByVal iScrollPos As Integer) As Integer
        'Problem: small records have a cost of 2 for a scroolbar length of 1.
        'So if we want a selection of 12 it could be both.
        Dim iVisRecords As Integer = 0
        Dim iInxTypeRec As Integer = 0
        Dim iFirstvisibleRow As Integer = 0
        Dim iReturnVal As Integer = -1

        Dim iMaxlen As Integer = CalcPageLength()
        Dim r As Resco.Controls.SmartGrid.Row
        Do
            iVisRecords = 0
            iInxTypeRec = 0
            iFirstvisibleRow = 0
            iReturnVal = -1
            'If scroll to first then return
            If iScrollPos = 0 Then Return 0
            For Each r In lstDataView.Rows
                ' The start row is taken before the height check, so it can be a hidden row just
                ' before the next visible one.
                If iVisRecords = iScrollPos And iReturnVal = -1 Then iReturnVal = iInxTypeRec
                If r.Height > 0 Then
                    If iReturnVal <> -1 Then iFirstvisibleRow = iFirstvisibleRow + 1
                    iVisRecords = iVisRecords + 1
                End If
                iInxTypeRec = iInxTypeRec + 1
            Next
            iScrollPos -= 1
        Loop While iFirstvisibleRow < iMaxlen
        ' Values beyond the visible count never set iReturnVal, so the loop keeps stepping back; 0
        ' is the fallback.
        If iReturnVal = -1 Then Return 0
        Return iReturnVal


    End Function

    ''' <summary>
    ''' The scrollbar drives TopmostRowIndex directly; hidden rows are accounted for in
    ''' FindVisibleRow.
    ''' </summary>
    Private Sub myVscrollBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles myVscrollBar.ValueChanged
        lstDataView.TopmostRowIndex = FindVisibleRow(myVscrollBar.Value)
        lstDataView.Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Switches between the not-yet-done filter ("8") and showing all rows, and records the choice.
    ''' </summary>
    Public Sub ShowToDo(ByVal bShowOnlyNotDone As Boolean)
        _bShowOnlyNoEdittedField = bShowOnlyNotDone
        If bShowOnlyNotDone = True Then
            ApplyFilter("8")

        Else
            ApplyFilter("1")
        End If
    End Sub

    Private Sub lstDataView_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDataView.SelectionChanged

    End Sub
End Class
