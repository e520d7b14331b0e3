' Builds and animates a grid of tile buttons that serves as the app's touch menu, and also shows
' feature-picking lists and a list of running codes. LoadMenu picks a layout from a menu id:
' built-in layouts for fixed screens, a per-mode text file for configurable menus, or a default
' home layout. Most layouts end with DoFunction(">"), which starts TimerClear to slide the buttons
' in. A click either acts at once or starts the slide-out animation; when the animation finishes,
' PerformMenuAction runs the command. Commands leave through eMenuSelect, except "DoRecord"
' commands for features that have a sub-list, which reload the feature list here instead.
' _iGPSbutton, _sFeatureListType and the timer fields are shared state between LoadMenu, the click
' handler and the timer, so each of them must be kept in step with the others.
Imports System.IO

Public Class mMenu
    ''' <summary>
    ''' Carries the command string of the chosen button or list item to the host, once any animation
    ''' has finished.
    ''' </summary>
    Public Event eMenuSelect(ByVal s As String)
    ''' <summary>
    ''' Forwarded unchanged from the buttons' eRequestSymbolPreview so the host can draw a feature
    ''' symbol into the supplied picture box.
    ''' </summary>
    Public Event eMenuRequestFeaturePreview(ByRef pic As PictureBox, ByVal sFeature As String)
    ''' <summary>
    ''' Picks the unit and precision for the accuracy text: above 3 gives whole metres (4.26 -&gt;
    ''' "4m"), above 0.5 up to 3 gives one decimal (1.24 -&gt; "1.2m"), and 0.5 or less gives
    ''' centimetres (0.25 -&gt; "25cm", 0.5 -&gt; "50cm").
    ''' </summary>
    Private Function BestAccDescription(ByVal dAcc As Double) As String
        If dAcc > 3 Then
            Return dAcc.ToString("0") & "m"
        ElseIf dAcc > 0.5 Then
            Return dAcc.ToString("0.0") & "m"
        Else
            Return (dAcc * 100).ToString("0") & "cm"
        End If
    End Function

    ''' <summary>
    ''' Updates the GPS tile only when the current layout has recorded one in _iGPSbutton. The
    ''' caption becomes the fix description, with the accuracy appended only when there is a fix and
    ''' a positive accuracy.
    ''' </summary>
    Public Sub SetGPSlabel(ByVal sCaption As String, ByVal iFixType As Integer, ByVal dAcc As Double)
        ' -1 means the current layout has no GPS tile. LoadMenu resets it, and a click or
        ' animation end clears it before the action runs.
        If _iGPSbutton = -1 Then Exit Sub
        Dim b As mButton = FindButton(_iGPSbutton)
        If b Is Nothing Then Exit Sub
        b.lblExtraText.Text = sCaption
        b.lblCaption.Text = pelritoUtils.FixTypeDesc(iFixType)
        If iFixType > 0 AndAlso dAcc > 0 Then b.lblCaption.Text &= " " & BestAccDescription(dAcc)
    End Sub
    Private Sub Panel5_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub
    ''' <summary>
    ''' Finds a tile by its control name, "mButton" followed by the number, among this control's
    ''' direct children. It returns Nothing when no such tile exists, which callers use as a signal
    ''' to stop or skip.
    ''' </summary>
    Private Function FindButton(ByVal iNum As Integer) As mButton
        For Each c As Control In Me.Controls
            If c.Name = "mButton" & iNum Then Return c
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Moves the last recorded feature to the front of a '+' separated schema. For "Tree" in
    ''' "POI+FootPath+Tree+Bench", the padded schema "+POI+FootPath+Tree+Bench+" has "+Tree+" at 13
    ''' and the next '+' at 18, so the result is "+Tree+" + "POI+FootPath" + "+Bench+", trimmed to
    ''' "Tree+POI+FootPath+Bench".
    ''' </summary>
    Private Function ShuffleToInsert(ByVal sLastFeature As String, ByVal sSchema As String) As String
        Dim sReturn As String = sSchema
        If sLastFeature = "" Then Return sReturn
        ' When the managed group form file exists, the schema keeps its given order.
        If File.Exists(pelritoUtils.GetFormFilePath("ManagedGroup")) Then Return sReturn

        ' Padding both strings with '+' makes the search match whole names only, so "Path" cannot
        ' match inside "FootPath".
        sLastFeature = "+" & sLastFeature & "+" : sSchema = "+" & sSchema & "+"
        Dim iPos As Integer = sSchema.IndexOf(sLastFeature)
        ' A match at position 0 means the feature is already first, so the schema is returned
        ' unchanged.
        If iPos > 1 Then
            Dim iEndPos As Integer = sSchema.IndexOf("+", iPos + 1)
            If iEndPos = -1 Then Return sReturn
            sReturn = sLastFeature & sSchema.Substring(1, iPos - 1) & sSchema.Substring(iEndPos)
            Return sReturn.Trim(CChar("+"))
        End If
        Return sReturn
    End Function
    ''' <summary>
    ''' Lays out a configurable menu from the file K-&lt;mode&gt;.TXT. Each line whose "Page" field
    ''' equals the menu name is given to the next tile, in file order starting at mButton1. The
    ''' method returns True whenever the file exists, even if no line matched, so LoadMenu then
    ''' skips the built-in home layout.
    ''' </summary>
    Private Function LoadUserMenu(ByVal sAppMode As String, ByVal sMenuName As String) As Boolean
        Dim sMenuFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-" & sAppMode & ".TXT"
        If File.Exists(sMenuFile) = False Then Return False
        Dim asMenu As List(Of String) = pelritoUtils.ReadAllLines(sMenuFile)

        Dim iButton As Integer = 1
        For Each sPage As String In asMenu
            If pelritoUtils.ExtractJSONfield("Page", sPage) = sMenuName Then
                Dim pX As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("X", sPage))
                Dim pY As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("Y", sPage))
                Dim iWidth As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("W", sPage))
                Dim iHeight As Integer = pelritoUtils.ToInt(pelritoUtils.ExtractJSONfield("H", sPage))
                Dim sText As String = pelritoUtils.ExtractJSONfield("Text", sPage)
                Dim bSlide As Boolean = True
                Dim sCmd As String = pelritoUtils.ExtractJSONfield("Cmd", sPage)
                Dim b As mButton = FindButton(iButton)
                ' The lines left over stop here once the file lists more tiles than this control
                ' has.
                If b Is Nothing Then Exit For
                ' Job manager buttons show the current job name instead of the file's text, except
                ' when isELTARELMobile is true.
                If sCmd.StartsWith("JobManager") And pelritoUtils.isELTARELMobile() = False Then sText = pelritoUtils.FormatedJobName(pelritoDataEngine.GetCurrentJob())
                ' "Windows" commands run without the slide-out animation, because a click with
                ' bSlide False goes straight to PerformMenuAction.
                If sCmd.StartsWith("Windows") Then bSlide = False
                ' Records which tile SetGPSlabel should update later.
                If sCmd.StartsWith("GPS") Then _iGPSbutton = iButton
                b.ConfigureButton(pY, pX, iWidth, iHeight, "Black", sText, bSlide, sCmd)
                iButton += 1
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' When the menu sits more than 100 pixels from the left, the four buttons stack in column 1 on
    ''' rows 1 to 4. Otherwise they sit in row 99, the bottom row that the other layouts use, across
    ''' columns 1 to 4. Get4btnRow supplies the matching row.
    ''' </summary>
    Private Function Get4btnCol(ByVal iPos As Integer) As Integer
        If Me.Left > 100 Then Return 1
        Return iPos
    End Function
    Private Function Get4btnRow(ByVal iPos As Integer) As Integer
        If Me.Left > 100 Then Return iPos
        Return 99
    End Function
    ''' <summary>
    ''' Shows the codes in the current job's ".run" file as "name value" lines in a list box, and
    ''' places the quick-close button at the list's bottom-right corner. Nothing is shown if the
    ''' file does not exist.
    ''' </summary>
    Private Sub DisplayDVIRunningCodes()

        Dim sRunningJobFile As String = IO.Path.ChangeExtension(pelritoDataEngine.GetCurrentJob(), ".run")
        If File.Exists(sRunningJobFile) = False Then Exit Sub
        ' The file's lines are joined and edge commas trimmed so the text can be read as one field
        ' list by ExtractJSONFieldNames and ExtractJSONfield.
        Dim sRunning As String = pelritoUtils.ReadCompleteFile(sRunningJobFile).Replace(Environment.NewLine, "")
        sRunning = sRunning.Trim(CChar(","))
        Dim asFeatures As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sRunning)
        lstRunningFeatures.Top = 120
        lstRunningFeatures.Left = 10
        lstRunningFeatures.Width = 450
        lstRunningFeatures.Height = 420
        lstRunningFeatures.Visible = True
        lstRunningFeatures.BringToFront()
        lstRunningFeatures.Items.Clear()
        For Each s As String In asFeatures
            Dim sCodeValue As String = pelritoUtils.ExtractJSONfield(s, sRunning)
            ' Fields with an empty value are left out of the list.
            If sCodeValue <> "" Then lstRunningFeatures.Items.Add(s & " " & sCodeValue)
        Next
        btnQuickClose.Visible = True
        btnQuickClose.Top = lstRunningFeatures.Top + lstRunningFeatures.Height - btnQuickClose.Height
        btnQuickClose.Left = lstRunningFeatures.Left + lstRunningFeatures.Width - btnQuickClose.Width
        btnQuickClose.BringToFront()

    End Sub
    ''' <summary>
    ''' Shows every schema entry in one scrolling list instead of pages of tiles, with only a Cancel
    ''' tile. Choosing an item goes through lstFeatures_SelectedIndexChanged.
    ''' </summary>
    Private Sub LoadSimpleFeatureList(ByVal sSchema As String)
        Dim asFeatureList() As String = sSchema.Split(CChar("+"))
        lstFeatures.Items.Clear()
        For Each s As String In asFeatureList
            lstFeatures.Items.Add(s)
        Next
        mButton2.ConfigureButton(99, 4, 1, 1, "Blue", "Cancel", True, "CancelRecord")
        lstFeatures.Top = pelritoUtils.pixels(10)
        lstFeatures.Left = pelritoUtils.pixels(10)
        lstFeatures.Width = Me.Width - pelritoUtils.pixels(20)
        ' The list ends 60 scaled pixels above row 5's position, which leaves room for the bottom
        ' tile row.
        lstFeatures.Height = GetRowPos(5) - pelritoUtils.pixels(60)
        lstFeatures.Visible = True
        ' PerformMenuAction reads this later so a feature's sub-list is shown in the same style.
        _sFeatureListType = "SIMPLE"
        DoFunction(">")
    End Sub
    ''' <summary>
    ''' Shows one page of the schema as two-column tiles starting at mButton3, with Next, Prev and
    ''' Cancel tiles. The id "FeatureList+1" or "FeatureList-1" steps the page, and any other id,
    ''' including "", returns to page 0.
    ''' </summary>
    Private Sub LoadNormalFeatureListPage(ByVal sSchema As String, ByVal sID As String)

        'DIMENSION BUTTONS
        If sID = "FeatureList+1" Then
            _iFeaturePage += 1
        ElseIf sID = "FeatureList-1" Then
            _iFeaturePage -= 1
        Else
            _iFeaturePage = 0
        End If
        Dim iButtons As Integer = 8
        ' Larger app areas get 10 feature tiles per page (mButton3 to mButton12) instead of 8.
        If pelritoUtils.GetAppArea(True) > 640 Then iButtons = 10

        'SETUP TAIL BUTTONS
        If sSchema = "" Then sSchema = "POI+FootPath"
        sSchema = ShuffleToInsert(pelritoUtils.GetConfigSetting("LASTFEATURE"), sSchema)

        mButton1.ConfigureButton(99, 1, 1, 1, "Blue", "Next Page", True, "MenuRecord+1")
        mButton2.ConfigureButton(99, 4, 1, 1, "Blue", "Cancel", True, "CancelRecord")
        ' Prev Page uses mButton15 so it never collides with the feature tiles.
        If _iFeaturePage > 0 Then mButton15.ConfigureButton(99, 2, 1, 1, "Blue", "Prev Page", True, "MenuRecord-1")

        Dim iFeatureCount As Integer = pelritoUtils.getCharCount(sSchema, "+") + 1
        ' Next Page shows only while features remain beyond this page. With 19 features and 8 per
        ' page, it shows on page 0 (19 > 8) and page 1 (19 > 16) but not on page 2 (19 > 24
        ' fails).
        If iFeatureCount > ((_iFeaturePage + 1) * iButtons) Then
            mButton1.Visible = True
        Else
            mButton1.Visible = False
        End If


        'Fill Screen with a page of feature
        For iPos As Integer = 0 To iButtons - 1
            Dim b As mButton = FindButton(iPos + 3)
            ' The feature index is page * tiles per page + position, so with 8 per page, position
            ' 5 on page 1 shows feature 13.
            Dim sFeature As String = pelritoUtils.getCSVField(_iFeaturePage * iButtons + iPos, sSchema, "+")
            If sFeature <> "" Then
                ' Tiles fill in pairs: even positions go in column 1, odd ones in column 3, each
                ' two columns wide, one row per pair. Position 5 lands at row 3, column 3.
                Dim iRow As Integer = Math.Floor(iPos / 2) + 1
                Dim iCol As Integer = 1
                If pelritoUtils.isOdd(iPos) Then iCol = 3
                If Not b Is Nothing Then
                    b.ConfigureButton(iRow, iCol, 2, 1, "Blue", sFeature, True, sFeatureSelectionFunction & " " & sFeature)
                End If
            Else
                ' Tiles past the end of the schema are hidden so tiles from an earlier layout do
                ' not stay on screen.
                If Not b Is Nothing Then b.Visible = False
            End If
        Next
        _sFeatureListType = "NORMAL"
        ' A schema that includes DVI features also opens the running-codes list over the tiles.
        If sSchema.Contains("DVI ") Then DisplayDVIRunningCodes()
        DoFunction(">")
    End Sub
    ''' <summary>
    ''' Prefix put before a feature name to form the command when a feature is chosen. A value of
    ''' "DoRecord" lets PerformMenuAction look up sub-lists.
    ''' </summary>
    Public sFeatureSelectionFunction As String
    ''' <summary>
    ''' When False, DoFunction sets the countdown to 1, so the next tick finishes the animation at
    ''' once.
    ''' </summary>
    Public bAnimated As Boolean = True
    ''' <summary>
    ''' Main entry point: hides every overlay, then builds the layout named by sID. Each branch
    ''' configures only the tiles it needs.
    ''' </summary>
    Public Sub LoadMenu(ByVal sID As String)

        _iGPSbutton = -1
        lstRunningFeatures.Visible = False
        btnQuickClose.Visible = False
        lstFeatures.Visible = False
        pictureBackground.Visible = False
        Dim bPortrait As Boolean = False
        ' bPortrait is set on non-PC devices reporting landscape. In that case the branches below
        ' use ManualConfigure, giving one stacked column of tiles.
        If pelritoUtils.isPC() = False And pelritoUtils.isLandscape() Then bPortrait = True
        ' Lets a caller reopen whichever settings layout was last shown.
        If sID = "ReShowSettingsMenu" Then sID = _sLastSettingsEdit
        '==========================================================================================
        '========================= Non-Configurable Sections =====================================

        If sID = "Job Manager" Then
            mButton1.ConfigureButton(99, 1, 1, 1, "Blue", "Toolbox", False, "JobManToolbox")
            mButton2.ConfigureButton(99, 2, 1, 1, "Blue", "Finish", True, "FinishJob")
            mButton3.ConfigureButton(99, 3, 1, 1, "Blue", "New Job", True, "NewJob")
            mButton4.ConfigureButton(99, 4, 1, 1, "Blue", "Open", True, "OpenJob")
            DoFunction(">")

        ElseIf sID = "Map View" Then
            ' This split or portrait branch never calls DoFunction(">"), so these tiles are not
            ' slid in.
            If pelritoUtils.isSplitView() Or bPortrait Then

                mButton2.ManualConfigure(2, 1, "Record", "MapRecord")
                mButton3.ManualConfigure(3, 1, "Edit", "MapViewEdit")
                mButton4.ManualConfigure(1, 1, "Home", "Home")
                mButton1.ManualConfigure(99, 1, "Toolbox", "MapToolbox")
                Dim iArea As Integer = pelritoUtils.GetAppArea(True)
                ' Extra map tiles are added only on a PC, with each larger app area adding more:
                ' above 600 gives the zoom and centring tiles, above 1000 gives Undo, and above
                ' 1100 gives Zoom Window.
                If pelritoUtils.isPC AndAlso iArea > 600 Then
                    mButton5.ManualConfigure(4, 1, "Zoom In", "MapZoomIn")
                    mButton6.ManualConfigure(5, 1, "Zoom Out", "MapZoomOut")
                    mButton7.ManualConfigure(6, 1, "GPS Centering", "MapZoomGPS")
                End If
                If pelritoUtils.isPC AndAlso iArea > 1000 Then
                    mButton8.ManualConfigure(7, 1, "Undo Last", "MapDeleteLast")
                End If
                If pelritoUtils.isPC AndAlso iArea > 1100 Then
                    mButton9.ManualConfigure(8, 1, "Zoom Window", "MapZoomWindow")
                End If
                ' This setting replaces the Edit tile at row 3 with Zoom Window.
                If pelritoUtils.GetConfigSetting("USEZOOMW") = "True" Then
                    mButton3.ManualConfigure(3, 1, "Zoom Window", "MapZoomWindow")
                End If

            Else
                mButton1.ConfigureButton(99, 1, 1, 1, "Blue", "Toolbox", False, "MapToolbox")
                mButton2.ConfigureButton(99, 2, 1, 1, "Blue", "Record", True, "MapRecord")
                mButton3.ConfigureButton(99, 3, 1, 1, "Blue", "Edit", True, "MapViewEdit")
                mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Home", True, "Home")

                DoFunction(">")

            End If

        ElseIf sID = "Data View" Then
            mButton1.ConfigureButton(99, 1, 1, 1, "Blue", "Toolbox", False, "DataViewToolbox")
            mButton2.ConfigureButton(99, 2, 1, 1, "Blue", "Map", True, "DataViewMap")
            ' When the Workflow setting contains this value, the second tile becomes Search
            ' instead of Map.
            If pelritoUtils.GetConfigSetting("Workflow").Contains("Trimble") Then
                mButton2.ConfigureButton(99, 2, 1, 1, "Blue", "Search", True, "DataViewSearch")
            End If

            mButton3.ConfigureButton(99, 3, 1, 1, "Blue", "Edit", True, "DataViewEdit")
            mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Home", True, "Home")

            DoFunction(">")

        ElseIf sID = "Data Entry" Then
            ' Every tile is hidden first, because this layout uses only a few of them.
            Me.RemoveAll()
            mButton1.ConfigureButton(99, 1, 1, 1, "Purple", "Cancel", False, "DataEntryCancel")
            mButton4.ConfigureButton(99, 99, 1, 1, "Purple", "Save", False, "DataEntrySave")
            ' All three settings configure mButton2, so when several are active the last one
            ' checked wins: AirCam, then Switch, then Repeat.
            If pelritoUtils.GetConfigSetting("MANUALREPEAT") = "Active" Then mButton2.ConfigureButton(99, 2, 1, 1, "Purple", "Repeat", False, "DataEntryRepeat")
            If pelritoUtils.GetConfigSetting("PDFVIEW") = "Active" Then mButton2.ConfigureButton(99, 2, 1, 1, "Purple", "Switch", False, "QuickSwitch")
            If pelritoUtils.GetConfigSetting("AIRCAM") = "Active" Then mButton2.ConfigureButton(99, 2, 1, 1, "Purple", "AirCam", False, "AirCamSync")
            DoFunction(">")

        ElseIf sID = "New Job" Then
            mButton1.ConfigureButton(99, 1, 1, 1, "Purple", "Cancel", False, "AbortNewJob")
            mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Save", False, "MakeNewJob")
            DoFunction(">")


        ElseIf sID = "EditSettings" Then
            mButton1.ConfigureButton(99, 1, 1, 1, "Purple", "Cancel", True, "AbortSettings")
            mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Save", True, "SaveSettings")
            ' Stored so that "ReShowSettingsMenu" can restore this layout.
            _sLastSettingsEdit = sID
            DoFunction(">")

        ElseIf sID = "FirstTimeSettings" Then
            mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Save", False, "SaveSettings")
            _sLastSettingsEdit = sID
            DoFunction(">")

        ElseIf sID = "AutoRecord" Then
            If bPortrait Then
                mButton1.ManualConfigure(1, 1, "Start", "AutoRecStart")
                mButton2.ManualConfigure(2, 1, "Toolbox", "LinearCaptureToolbox")
                mButton3.ManualConfigure(3, 1, "GPS Add", "DigitiseAddNode")
                mButton4.ManualConfigure(99, 1, "Accept", "DigitiseAccept")
            Else
                mButton1.ConfigureButton(99, 1, 1, 1, "Purple", "Start", False, "AutoRecStart")
                mButton2.ConfigureButton(99, 2, 1, 1, "Purple", "Toolbox", False, "LinearCaptureToolbox")
                mButton3.ConfigureButton(99, 3, 1, 1, "Purple", "GPS Add", False, "DigitiseAddNode")
                ' In ASBUILT mode, tile 3 sends a separate node command.
                If _sAppMode = "ASBUILT" Then mButton3.ConfigureButton(99, 3, 1, 1, "Purple", "GPS Add", False, "DigitiseAddNodeAsBuilt")
                mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Accept", True, "DigitiseAccept")
                DoFunction(">")

            End If
        ElseIf sID = "DigitisePoint" Then
            'GPS POINT FEATURE - ASSET MANAGER STYLE
            If bPortrait Then
                mButton1.ManualConfigure(1, 1, "Cancel", "DigitiseCancel")
                mButton2.ManualConfigure(2, 1, "Toolbox", "PointCaptureToolbox")
                mButton3.ManualConfigure(3, 1, "GPS Now", "DigitiseGPS")
                mButton4.ManualConfigure(99, 1, "Accept", "DigitiseAccept")
            Else
                ' Tile positions depend on where the menu sits, through Get4btnRow and Get4btnCol.
                mButton1.ConfigureButton(Get4btnRow(1), Get4btnCol(1), 1, 1, "Purple", "Cancel", True, "DigitiseCancel")
                mButton2.ConfigureButton(Get4btnRow(2), Get4btnCol(2), 1, 1, "Purple", "Toolbox", False, "PointCaptureToolbox")
                mButton3.ConfigureButton(Get4btnRow(3), Get4btnCol(3), 1, 1, "Purple", "GPS Now", False, "DigitiseGPS")
                If _sAppMode = "ASBUILT" Then mButton3.ConfigureButton(Get4btnRow(3), Get4btnCol(3), 1, 1, "Purple", "GPS Add", False, "DigitiseGPSAsBuilt")
                mButton4.ConfigureButton(Get4btnRow(4), Get4btnCol(4), 1, 1, "Purple", "Accept", True, "DigitiseAccept")
                DoFunction(">")

            End If
        ElseIf sID = "DigitiseLinear" Then
            'GPS LINE FEATURE

            If pelritoUtils.isPC() = False And pelritoUtils.isLandscape() Then
                mButton1.ManualConfigure(1, 1, "Cancel", "DigitiseCancel")
                mButton2.ManualConfigure(2, 1, "Toolbox", "LinearCaptureToolbox")
                mButton3.ManualConfigure(3, 1, "GPS Add", "DigitiseAddNode")
                mButton4.ManualConfigure(99, 1, "Accept", "DigitiseAccept")
            Else
                mButton1.ConfigureButton(99, 1, 1, 1, "Purple", "Cancel", True, "DigitiseCancel")
                mButton2.ConfigureButton(99, 2, 1, 1, "Purple", "Toolbox", False, "LinearCaptureToolbox")
                mButton3.ConfigureButton(99, 3, 1, 1, "Purple", "GPS Add", False, "DigitiseAddNode")
                If _sAppMode = "ASBUILT" Then mButton3.ConfigureButton(99, 3, 1, 1, "Purple", "GPS Add", False, "DigitiseAddNodeAsBuilt")
                mButton4.ConfigureButton(99, 4, 1, 1, "Purple", "Accept", True, "DigitiseAccept")
                DoFunction(">")

            End If
        ElseIf sID.StartsWith("SimpleFeatureList") Then

            'DISPLAY FULL LIST
            Dim sSchema As String = pelritoUtils.GetConfigSetting("SCHEMA")
            LoadSimpleFeatureList(sSchema)

        ElseIf sID.StartsWith("FeatureList") Then
            Dim sSchema As String = pelritoUtils.GetConfigSetting("SCHEMA")
            LoadNormalFeatureListPage(sSchema, sID)

        Else
            ' The mode's menu file, when it exists, replaces the built-in home layouts below.
            If LoadUserMenu(_sAppMode, sID) Then
                '==========================================================================================
                '========================= Configurable Menus ========================================

            Else
                If _sAppMode = "SIMPLIFIED" Then
                    Dim sQuickFeature As String = pelritoUtils.GetConfigSetting("LASTFEATURE")
                    mButton1.ConfigureButton(1, 1, 4, 1, "Blue", pelritoUtils.FormatedJobName(pelritoDataEngine.GetCurrentJob()), True, "JobManager")
                    mButton2.ConfigureButton(2, 1, 3, 1, "Blue", "Map View", True, "MapView")
                    ' The GPS tile index is recorded so that SetGPSlabel can update it later.
                    mButton5.ConfigureButton(2, 4, 1, 1, "Blue", "Off", True, "GPS") : _iGPSbutton = 5
                    mButton4.ConfigureButton(3, 1, 3, 1, "Blue", "Record a " & sQuickFeature, True, "DoRecord " & sQuickFeature)
                    mButton10.ConfigureButton(3, 4, 1, 1, "Blue", "Library", True, "MenuRecord")
                    mButton3.ConfigureButton(4, 1, 3, 1, "Blue", "Data View", True, "DataView")
                    mButton7.ConfigureButton(4, 4, 1, 1, "Green", "Settings", True, "Settings")
                    mButton6.ConfigureButton(5, 1, 2, 1, "Blue", "Sync", True, "Sync")
                    mButton9.ConfigureButton(5, 3, 1, 1, "Green", "About", True, "About")
                    mButton8.ConfigureButton(5, 4, 1, 1, "Purple", "Windows", False, "Windows")
                Else
                    mButton1.ConfigureButton(1, 1, 4, 1, "Blue", pelritoUtils.FormatedJobName(pelritoDataEngine.GetCurrentJob()), True, "JobManager")
                    mButton2.ConfigureButton(2, 1, 2, 2, "Blue", "Map View", True, "MapView")
                    mButton4.ConfigureButton(2, 3, 2, 1, "Blue", "Record Now", True, "MenuRecord")
                    mButton3.ConfigureButton(3, 3, 2, 2, "Blue", "Data View", True, "DataView")
                    mButton5.ConfigureButton(4, 1, 1, 1, "Blue", "Off", True, "GPS") : _iGPSbutton = 5
                    mButton6.ConfigureButton(5, 1, 2, 1, "Blue", "Sync", True, "Sync")
                    mButton7.ConfigureButton(5, 3, 1, 1, "Green", "Settings", True, "Settings")
                    mButton8.ConfigureButton(5, 4, 1, 1, "Purple", "Windows", False, "Windows")
                    mButton9.ConfigureButton(4, 2, 1, 1, "Green", "About", True, "About")
                End If
                ' Applies the colour last passed to SetPhoneLED to the Sync tile.
                mButton6.SetLED(_cPhoneLED)
            End If
            ' Runs for both file-driven and built-in home layouts.
            ShowLogos()
            DoFunction(">")

        End If


    End Sub
    ''' <summary>
    ''' Hides tiles 1 to 15 by name, skipping any number with no matching control.
    ''' </summary>
    Public Sub RemoveAll()
        For i As Integer = 1 To 15
            Dim b As mButton = FindButton(i)
            If Not b Is Nothing Then
                b.Visible = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Starts the shared animation timer. "&gt;" slides tiles in; any other value slides them out
    ''' and then runs that value as a command. The countdown is 50 ticks, or 1 when bAnimated is
    ''' False.
    ''' </summary>
    Public Sub DoFunction(ByVal sFunction As String)

        _tCount = 50
        If bAnimated = False Then _tCount = 1
        _TimerFunction = sFunction
        TimerClear.Enabled = True

    End Sub
    ''' <summary>
    ''' Looks up a feature's sub-list in the managed group form. It uses the line whose FieldName is
    ''' the SCHEMATEAM setting plus "-Sub" and returns that line's "&lt;feature&gt; List" field. A
    ''' later matching line overwrites an earlier one, and the result is "" when the file or the
    ''' field is missing.
    ''' </summary>
    Private Function AnySubMenu(ByVal sFeature As String) As String
        Dim sFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\Forms\ManagedGroup.JSN"
        If File.Exists(sFolder) = False Then Return ""
        Dim sTeamControl As String = pelritoUtils.GetConfigSetting("SCHEMATEAM")
        Dim asJSON As List(Of String) = pelritoUtils.ReadAllLines(sFolder)
        Dim sReturn As String = ""
        For Each sLine As String In asJSON
            Dim sField As String = pelritoUtils.ExtractJSONfield("FieldName", sLine)

            If sField = sTeamControl & "-Sub" Then
                sReturn = pelritoUtils.ExtractJSONfield(sFeature & " List", sLine)
            End If

        Next
        If sReturn = "" Then Return ""
        Return sReturn
    End Function
    ''' <summary>
    ''' Central dispatcher for every command a tile or list item produces.
    ''' </summary>
    Private Sub PerformMenuAction(ByVal sfunction As String)
        If sfunction.StartsWith("DoRecord") Then
            ' Skips the 9 characters of "DoRecord " to get the feature name.
            Dim sFeatureName As String = sfunction.Substring(9)
            Dim sSubMenu As String = AnySubMenu(sFeatureName)
            If sSubMenu <> "" Then
                ' The sub-list is stored comma separated, but the list loaders split on '+'.
                sSubMenu = sSubMenu.Replace(",", "+")
                If _sFeatureListType = "SIMPLE" Then
                    LoadSimpleFeatureList(sSubMenu)
                Else
                    LoadNormalFeatureListPage(sSubMenu, "")
                End If
                Exit Sub
            End If
        End If
        ' Commands with no sub-list, including "DoRecord" for a plain feature, go to the host.
        RaiseEvent eMenuSelect(sfunction)
    End Sub
    ''' <summary>
    ''' Shared click handler for every tile. Sliding tiles hand the command to the animation, and
    ''' non-sliding tiles run it at once.
    ''' </summary>
    Private Sub mButton1_eClicked(ByVal sFuction As String, ByVal bScroll As Boolean, ByVal sSenderName As String) Handles mButton12.eClicked, mButton9.eClicked, mButton8.eClicked, mButton7.eClicked, mButton6.eClicked, mButton5.eClicked, mButton4.eClicked, mButton3.eClicked, mButton2.eClicked, mButton14.eClicked, mButton13.eClicked, mButton11.eClicked, mButton10.eClicked, mButton1.eClicked, mButton15.eClicked
        'Animated Slide In out with color change
        If bScroll Then
            DoFunction(sFuction)
        Else
            ' Cleared before acting so that a GPS update during the next screen's setup cannot
            ' write to a stale tile.
            _iGPSbutton = -1
            PerformMenuAction(sFuction)
        End If

    End Sub
    Private Function Minimum(ByVal v1 As Integer, ByVal v2 As Integer) As Integer
        If v1 < v2 Then Return v1
        Return v2
    End Function
    ''' <summary>
    ''' Runs one animation frame per tick until _tCount reaches 0.
    ''' </summary>
    Private Sub TimerClear_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClear.Tick
        _tCount -= 1
        Dim bActionTime As Boolean = False
        If _tCount <= 0 Then bActionTime = True
        If _TimerFunction = ">" Then
            For Each c As Control In Me.Controls
                If c.Name.StartsWith("mButton") Then
                    Dim b As mButton = CType(c, mButton)
                    ' Slide-in moves each tile right by its speed but never past its target, and
                    ' the last tick snaps it to its target.
                    c.Left = Minimum(c.Left + b.ScrollSpeed, b.TargetLeft)
                    If bActionTime Then
                        c.Left = b.TargetLeft

                        b.ShowImage(True)
                        ' Disabled inside the loop, but the loop still finishes placing every tile
                        ' on this tick.
                        TimerClear.Enabled = False
                    End If
                End If
            Next
        Else
            For Each c As Control In Me.Controls
                If c.Name.StartsWith("mButton") Then
                    Dim b As mButton = CType(c, mButton)
                    b.ShowImage(False)
                    ' During slide-out, unclicked tiles move left, while the clicked tile stays
                    ' put until the last 9 ticks, then rises by half its height each tick.
                    If b.isClicked = False Then
                        c.Left = c.Left - b.ScrollSpeed
                    ElseIf _tCount < 10 Then
                        c.Top = c.Top - b.Height / 2
                    End If
                    If bActionTime Then c.Visible = False
                End If
            Next
            ' Only after every tile is hidden does the stored command run.
            If bActionTime Then
                TimerClear.Enabled = False
                _iGPSbutton = -1
                PerformMenuAction(_TimerFunction)
            End If

        End If
    End Sub
    Public Function GetLastRowPos() As Integer
        ' Row 98 is used for the last row's position. Both row methods add the menu's own Top, so
        ' their results are in the parent's coordinates.
        Return Me.Top + mButton1.GetRowPixel(98)
    End Function
    Public Function GetRowPos(ByVal iRow As Integer) As Integer
        Return Me.Top + mButton1.GetRowPixel(iRow)
    End Function
    Public Function GetRowHeight(ByVal inumRows As Integer) As Object
        Return mButton1.GetTileHeight(inumRows)
    End Function
    Public Sub New()
        InitializeComponent()
        ' Mode text is upper-cased once here; LoadMenu compares it with "SIMPLIFIED" and
        ' "ASBUILT".
        _sAppMode = pelritoUtils.GetConfigSetting("WORKFLOW").ToUpper

    End Sub
    ''' <summary>
    ''' Ticks left in the current animation; DoFunction sets it.
    ''' </summary>
    Private _tCount As Integer
    ''' <summary>
    ''' "&gt;" for slide-in, otherwise the command run when slide-out ends.
    ''' </summary>
    Private _TimerFunction As String
    Private _iGPSbutton As Integer = -1
    Private Sub mMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click

    End Sub

    Private Sub mButton1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mButton1.Click

    End Sub

    Private Sub mButton_eRequestSymbolPreview(ByRef pic As System.Windows.Forms.PictureBox, ByVal sFeature As String) Handles mButton10.eRequestSymbolPreview, mButton11.eRequestSymbolPreview, mButton3.eRequestSymbolPreview, mButton4.eRequestSymbolPreview, mButton5.eRequestSymbolPreview, mButton6.eRequestSymbolPreview, mButton7.eRequestSymbolPreview, mButton8.eRequestSymbolPreview, mButton9.eRequestSymbolPreview, mButton13.eRequestSymbolPreview, mButton12.eRequestSymbolPreview, mButton2.eRequestSymbolPreview, mButton1.eRequestSymbolPreview
        RaiseEvent eMenuRequestFeaturePreview(pic, sFeature)
    End Sub
    ''' <summary>
    ''' Zero-based page of the tile feature list.
    ''' </summary>
    Private _iFeaturePage As Integer = 0
    Private _sAppMode As String
    ''' <summary>
    ''' Shown only when the app area is 700 or more and the image exists. The picture covers one row
    ''' of tiles four columns wide, at row 5, or row 4 when isELTARELMobile and isPC are both true.
    ''' </summary>
    Private Sub ShowLogos()
        If pelritoUtils.GetAppArea(True) < 700 Then Exit Sub
        Dim sLogo As String = pelritoUtils.GetMyMobileResourcesFile("\BackdropBottom.png")
        If File.Exists(sLogo) = False Then Exit Sub
        pictureBackground.Top = 0
        pictureBackground.Height = Me.Height
        pictureBackground.Left = 0
        pictureBackground.Width = Me.Width
        pictureBackground.Image = New Bitmap(sLogo.Replace("\", "/"))
        pictureBackground.Top = mButton1.GetRowPixel(5)
        If pelritoUtils.isELTARELMobile() And pelritoUtils.isPC() Then pictureBackground.Top = mButton1.GetRowPixel(4)
        pictureBackground.Left = mButton1.GetColPixel(0)
        pictureBackground.Width = mButton1.GetTileWidth(4)
        pictureBackground.Height = mButton1.GetTileHeight(1)
        pictureBackground.Visible = True
    End Sub
    ''' <summary>
    ''' Kept so that each rebuilt home layout can reapply the colour to the Sync tile.
    ''' </summary>
    Private _cPhoneLED As Drawing.Color
    Public Sub SetPhoneLED(ByVal c As Drawing.Color)
        _cPhoneLED = c
    End Sub
    ''' <summary>
    ''' "SIMPLE" or "NORMAL", set by whichever feature list loader ran last.
    ''' </summary>
    Private _sFeatureListType As String = "NORMAL"
    ''' <summary>
    ''' The list hides itself before the action runs, so a sub-list loaded by PerformMenuAction can
    ''' show it again.
    ''' </summary>
    Private Sub lstFeatures_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFeatures.SelectedIndexChanged
        If lstFeatures.SelectedItem Is Nothing Then Exit Sub
        Dim sFeature As String = sFeatureSelectionFunction & " " & lstFeatures.SelectedItem.ToString()
        lstFeatures.Visible = False
        PerformMenuAction(sFeature)
    End Sub
    Private _sLastSettingsEdit As String = ""
    ''' <summary>
    ''' Turns the selected running code into a close request. Its text goes to DVIClose.txt with
    ''' spaces and the "-INV"/"-DEF" markers changed to '|'. An inventory or defect record is then
    ''' requested only when a marker was found.
    ''' </summary>
    Private Sub btnQuickClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuickClose.Click
        If lstRunningFeatures.SelectedItem Is Nothing Then Exit Sub
        Dim sText As String = lstRunningFeatures.SelectedItem.ToString()
        Dim sfeatureName As String = ""
        If sText = "" Then Exit Sub
        ' Entries shorter than 16 characters are ignored.
        If sText.Length < 16 Then Exit Sub
        sText = sText.Replace("-INV", "|INV")
        sText = sText.Replace("-DEF", "|DEF")
        If sText.Contains("|INV") Then sfeatureName = "DVI inventory"
        ' When both markers appear, the defect name wins because it is checked second.
        If sText.Contains("|DEF") Then sfeatureName = "DVI Defect"
        sText = sText.Replace(" ", "|")
        ' The file is written even when no marker matched, and in that case no record is
        ' requested.
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder() & "\DVIClose.txt", sText)
        If sfeatureName = "" Then Exit Sub
        RaiseEvent eMenuSelect("DoRecord " & sfeatureName)
    End Sub

End Class
