' Lets the user reorder map overlay folders and choose which of them show at each zoom level,
' storing the result in K-Overlay.txt under the Daldarix folder. initOverMap must run first. It
' adds the six grid columns, merges the saved MASTERORDER with the overlay folders on disk, and
' marks each row's Z10 to Z2 cells with "#" from the LEVEL10, LEVEL8 … LEVEL2 settings. Clicks,
' double-clicks and the move buttons edit the grid and raise _bAnyChanges. Closing through
' btnClose or the zoom path calls SaveUpdatedDefinitions. The zoom panel picks a sub-overlay
' folder and leaves its index or first GRP file path in sZoomOverlay.
Imports System.Collections.Generic
Imports System.IO

Public Class frmOverMan2
    ''' <summary>
    ''' Result of the zoom panel. It is cleared by initOverMap and left blank when the chosen folder
    ''' has neither index.inx nor a .GRP file.
    ''' </summary>
    Public sZoomOverlay As String = ""
    ''' <summary>
    ''' Set by every grid toggle or row move and cleared once initOverMap has filled the grid.
    ''' SaveUpdatedDefinitions rewrites K-Overlay.txt only when it is True.
    ''' </summary>
    Private _bAnyChanges As Boolean 
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds the comma list of overlay names whose grid cell for this zoom level holds "#". Levels
    ''' 1 to 10 map onto only five columns, so odd levels share the column of the even level above.
    ''' </summary>
    Private Function GenerateOverlaysVisibleListAtLevel(ByVal iLevel As Integer) As String
        Dim sVisible As String = ""
        ' Example: level 10 gives 6 - Floor(5.5) = 1 (Z10), level 9 gives 6 - 5 = 1 too, and
        ' levels 2 and 1 both give column 5 (Z2).
        Dim iColum As Integer = 6 - Math.Floor((iLevel + 1) / 2) 'Skip overlay name and reverse column order
        Dim row As Resco.Controls.SmartGrid.Row
        For Each row In gridOverlays.Rows
            If row.Item(iColum).ToString = "#" Then
                ' Each name is prepended, so the list comes out in reverse grid order: rows A, B,
                ' C all marked give "C,B,A," before the trailing comma is trimmed.
                sVisible = row.Item(0).ToString & "," & sVisible
            End If
        Next
        Return sVisible.Trim(",")
    End Function

    Private Sub SaveUpdatedDefinitions()
        ' The two checkbox settings are written on every close, even when the overlay grid itself
        ' was not touched.
        SetConfigSetting("MAPSTYLE", If(chkRoadSideView.Checked, "RoadSide", "Standard"))
        SetConfigSetting("LIVEMOBILEWMS", If(chkWMS.Checked, "True", "False"))

        If Not _bAnyChanges Then
            Return
        End If

        ' The same file path is rebuilt in each method that reads or writes the overlay settings.
        Dim sFilePath As String = GetMyDaldarixFolder() & "\K-Overlay.txt"

        Dim sMaster As String = ""
        Dim row As Resco.Controls.SmartGrid.Row
        For Each row In gridOverlays.Rows
            ' The grid's current row order becomes the saved master order, so moves made with the
            ' up and down buttons persist.
            sMaster += row(0) & ","
        Next
        sMaster = sMaster.Trim(",")
        SetSetting("MASTERORDER", sMaster, sFilePath)
        ' All ten levels are written, although the grid only holds five columns. Each odd level
        ' receives the same list as the even level above it.
        For iLevel = 10 To 1 Step -1
            Dim sGenerateOverlaysVisibleList As String = GenerateOverlaysVisibleListAtLevel(iLevel)
            SetSetting("LEVEL" & iLevel.ToString(), sGenerateOverlaysVisibleList, sFilePath)
        Next

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
       
        SaveUpdatedDefinitions()

        Me.Close()
    End Sub


    Private Function CompileMasterOverlayList(ByVal sFolder As String) As List(Of String)
        ' A missing mapping folder returns Nothing after the warning, and initOverMap then stops
        ' without adding rows.
        If Not System.IO.Directory.Exists(sFolder) Then
            MessageBox.Show(sFolder & " Not Found", "No Mapping Folder", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return Nothing
        End If
        'Add Folders
        Dim sVarName As String = "MASTERORDER"
        Dim sFilePath As String = GetMyDaldarixFolder() & "\K-Overlay.txt"
        ' An absent or empty setting splits into a single empty entry, which the loop below
        ' removes.
        Dim lOverlays As List(Of String) = GetSetting(sVarName, sFilePath, -1).Split(",").ToList
        Dim Inx As Integer = 0
        ' The index only advances when an entry is kept, because RemoveAt shifts the next entry
        ' into the current slot. Saved names whose folder no longer exists are dropped here.
        Do Until Inx = lOverlays.Count
            Dim s As String = lOverlays(Inx)
            If s = "" Or Not Directory.Exists(sFolder & "\" & s) Then
                lOverlays.RemoveAt(Inx)
            Else
                Inx += 1
            End If
        Loop

        Dim saDirs() As String
        ' Folders not yet in the saved order are appended after it, in the order GetDirectories
        ' returns them.
        saDirs = System.IO.Directory.GetDirectories(sFolder)
        Dim sDir As String
        For Each sDir In saDirs
            sDir = Path.GetFileName(sDir)
            If (lOverlays.IndexOf(sDir) = -1) Then
                lOverlays.Add(sDir)

            End If
        Next
        Return lOverlays
    End Function

    ''' <summary>
    ''' Reads the raw saved list for one zoom level, LEVEL1 to LEVEL10.
    ''' </summary>
    Private Function CompileCurrentLevelList(ByVal iZoomLevel As Integer) As List(Of String)
        'Add Folders
        Dim sVarName As String = "LEVEL" & iZoomLevel.ToString()
        Dim sFilePath As String = GetMyDaldarixFolder() & "\K-Overlay.txt"
        Dim lOverlays As List(Of String) = GetSetting(sVarName, sFilePath, -1).Split(",").ToList
        ' Removes a leading empty entry, so an empty setting yields an empty list instead of one
        ' blank name.
        If lOverlays.Count > 0 AndAlso lOverlays.Item(0) = "" Then
            lOverlays.RemoveAt(0)
        End If
        Return lOverlays
    End Function

    Private Sub AddColoum(ByVal sName As String, ByVal iWidth As Integer)
        Dim column As New Resco.Controls.SmartGrid.Column()
        column.HeaderText = sName
        column.Width = iWidth

        gridOverlays.Columns.Add(column)
    End Sub

    Private Sub AddDataViewRow(ByVal sOver As String, ByVal sSwitches As String)
        ' Cell 0 holds the name and cells 1 to 5 hold one character each for Z10, Z8, Z6, Z4 and
        ' Z2.
        Dim row As New Resco.Controls.SmartGrid.Row(6)
        row.Height = pixels(40)
        row(0) = sOver
        ' sSwitches must be at least five characters or Substring throws.
        ' GenerateOverlayVisibleList always returns exactly five.
        row(1) = sSwitches.Substring(0, 1)
        row(2) = sSwitches.Substring(1, 1)
        row(3) = sSwitches.Substring(2, 1)
        row(4) = sSwitches.Substring(3, 1)
        row(5) = sSwitches.Substring(4, 1)
        gridOverlays.Rows.Add(row)
    End Sub

    Private Function GenerateOverlayVisibleList(ByVal sOverlay As String) As String
        Dim sResult As String = ""
        ' Only the even levels 10, 8, 6, 4 and 2 are read, giving one "#" or space per grid column
        ' in column order.
        For iLevel As Integer = 10 To 2 Step -2
            Dim sVarName As String = "LEVEL" & iLevel.ToString()
            Dim sFilePath As String = GetMyDaldarixFolder() & "\K-Overlay.txt"
            Dim sOverlaysVisibleAtLevel As String = GetSetting(sVarName, sFilePath, -1)
            ' Wrapping both strings in commas makes this a whole-name match. "Roads" matches
            ' ",Roads,Rivers," but not ",MainRoads,".
            If ("," & sOverlaysVisibleAtLevel & ",").Contains("," & sOverlay & ",") Then
                sResult &= "#"
            Else
                sResult &= " "
            End If
        Next
        Return sResult
    End Function

    Public Sub initOverMap(ByVal iZoomLevel As Integer)

        Dim sMappingFolder As String = GetMyMappingMobileFolder()
        If sMappingFolder = "" Then
            Exit Sub
        End If
        gridOverlays.Font = New System.Drawing.Font("Tahoma", FixedFontSize(10), System.Drawing.FontStyle.Regular)
        If isPC() Then
            Me.Width = 480
            Me.Height = 480
        End If
        ' Columns are only added when fewer than six exist, so calling initOverMap again does not
        ' duplicate them.
        If gridOverlays.Columns.Count < 6 Then
            AddColoum("Overlay", pixels(240))
            AddColoum("Z10", pixels(40))
            AddColoum("Z8", pixels(40))
            AddColoum("Z6", pixels(40))
            AddColoum("Z4", pixels(40))
            AddColoum("Z2", pixels(40))
        End If
        Dim lOverlays As List(Of String) = CompileMasterOverlayList(sMappingFolder)
        If lOverlays Is Nothing Then
            Exit Sub
        End If
        For Each sOver In lOverlays

            Dim sSwitches As String = GenerateOverlayVisibleList(sOver)
            AddDataViewRow(sOver, sSwitches)
        Next
        ' Cleared after the rows are added, so filling the grid itself does not count as a user
        ' change.
        _bAnyChanges = False
        sZoomOverlay = ""
        ' The checkboxes are only switched on here, from the values SaveUpdatedDefinitions stores.
        If GetConfigSetting("MAPSTYLE") = "RoadSide" Then
            chkRoadSideView.Checked = True
        End If

        If GetConfigSetting("LIVEMOBILEWMS") = "True" Then
            chkWMS.Checked = True
        End If
        If pelritoUtils.isPC() Then chkWMS.Visible = True

        PersonaliseMe()
    End Sub

    Private Sub PersonaliseMe()
        If isELTARELMobile() Then
            gridOverlays.SelectionBackColor = GetHeroColor()
        End If
    End Sub

    Private Sub btnGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoto.Click
        ' Closes without calling SaveUpdatedDefinitions, unlike btnClose and ZoomNow.
        Me.Close()
    End Sub

    Private Sub lstOverlays_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
      
        
    End Sub

    Private Sub lstZoomLevel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Callers check the bounds first, so inx + iDirection is always a valid slot. The active row
    ''' follows the moved row so repeated presses keep moving it.
    ''' </summary>
    Private Sub MoveItem(ByVal inx As Integer, ByVal iDirection As Integer)
        Dim row = gridOverlays.Rows.Item(inx)
        gridOverlays.Rows.RemoveAt(inx)
        gridOverlays.Rows.Insert(inx + iDirection, row)
        gridOverlays.ActiveRowIndex = inx + iDirection
        _bAnyChanges = True
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        Dim inx = gridOverlays.ActiveRowIndex
        If inx <= 0 Then Exit Sub
        MoveItem(inx, -1)
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        Dim inx = gridOverlays.ActiveRowIndex
        If inx >= gridOverlays.Rows.Count - 1 Or inx < 0 Then Exit Sub
        MoveItem(inx, 1)
    End Sub

    Private Sub gridOverlays_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridOverlays.Click
        Dim iColum As Integer = gridOverlays.SelectedCell.ColumnIndex
        Dim iRow As Integer = gridOverlays.SelectedCell.RowIndex
        ' Column 0 holds the overlay name and is not a switch, so clicks there are ignored.
        ' Double-clicks on it are handled separately.
        If iColum < 1 Or iRow < 0 Then Exit Sub
        Dim sSet As String = "#"
        If gridOverlays.SelectedCell.Text = sSet Then
            sSet = " "
        End If
        gridOverlays.Rows(iRow).Item(iColum) = sSet
        gridOverlays.Refresh()
        _bAnyChanges = True
    End Sub

    Private Sub gridOverlays_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridOverlays.DoubleClick
        Dim iColum As Integer = gridOverlays.SelectedCell.ColumnIndex
        Dim iRow As Integer = gridOverlays.SelectedCell.RowIndex
        If iColum <> 0 Or iRow < 0 Then Exit Sub
        Dim sSet As String = "#"
        ' The Z10 cell decides the whole row: if it is "#", all five cells are cleared, otherwise
        ' all five are set to "#".
        If gridOverlays.Rows(iRow).Item(1) = sSet Then
            sSet = " "
        End If
        For i = 1 To 5
            gridOverlays.Rows(iRow).Item(i) = sSet
        Next
        gridOverlays.Refresh()
        _bAnyChanges = True
    End Sub


    
    Private Sub LoadSubOverlayList(ByVal sParentOverlay As String)
        lstSubOverlays.Items.Clear()

        ' Lists the immediate subfolders of the chosen overlay as its sub-overlays.
        Dim sPath As String = GetMyMappingMobileFolder & "\" & sParentOverlay
        Dim DName As String
        For Each DName In System.IO.Directory.GetDirectories(sPath)
            lstSubOverlays.Items.Add(System.IO.Path.GetFileName(DName))
        Next
        ' Tag keeps the parent overlay name for FindIndividualOverlay.
        lstSubOverlays.Tag = sParentOverlay
        If lstSubOverlays.Items.Count > 0 Then
            ' Selecting the first entry keeps SelectedItem non-null for FindIndividualOverlay.
            ' With no subfolders, the parent folder is zoomed to at once and the panel closes
            ' again.
            lstSubOverlays.SelectedIndex = 0
        Else
            ZoomNow()
        End If
    End Sub
    Private Sub btnZoom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnZoom.Click
        If gridOverlays.ActiveRowIndex < 0 Then
            Exit Sub
        End If
        panrlZoomSelect.Top = pixels(4)
        ' Stretches the panel from near the top of the form down to just above the bottom edge of
        ' the close button.
        panrlZoomSelect.Height = btnClose.Top + btnClose.Height - (panrlZoomSelect.Top + 10)
        panrlZoomSelect.Visible = True

        ' Passes the name cell of the selected row as the parent overlay.
        LoadSubOverlayList(gridOverlays.SelectedCell.Row(0))

    End Sub


    Private Sub btnZoomCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomCancel.Click
        panrlZoomSelect.Visible = False
    End Sub

    Private Function GetFirstGRP(ByVal sOverToZoom As String) As String
        ' Returns the first .GRP file Directory.GetFiles lists, or "" when there is none.
        Dim GrpFiles() As String = System.IO.Directory.GetFiles(sOverToZoom, "*.GRP")
        If GrpFiles.Length > 0 Then
            Return GrpFiles(0)
        End If
        Return ""
    End Function


    Private Function FindIndividualOverlay() As String
        Dim sOverToZoom As String = ""
        ' When sub-overlays exist, the selected one is used. Otherwise the parent folder held in
        ' Tag is used.
        If lstSubOverlays.Items.Count > 0 Then
            sOverToZoom = GetMyMappingMobileFolder() & "\" & lstSubOverlays.Tag & "\" & lstSubOverlays.SelectedItem.ToString
        Else
            sOverToZoom = GetMyMappingMobileFolder() & "\" & lstSubOverlays.Tag
        End If

        Dim sIndexPath As String = sOverToZoom & "\index.inx"
        ' An index.inx file takes precedence over any .GRP file in the same folder.
        If File.Exists(sIndexPath) Then
            Return sIndexPath
        End If

        Dim GrpFile As String = GetFirstGRP(sOverToZoom)

        ' When GetFirstGRP returned "", File.Exists is False, so the result is "".
        If File.Exists(GrpFile) Then
            Return GrpFile
        End If
        Return ""
    End Function

    Private Sub ZoomNow()
        sZoomOverlay = FindIndividualOverlay()
        panrlZoomSelect.Visible = False
        ' Saves before closing, matching btnClose, so grid edits survive a zoom as well.
        SaveUpdatedDefinitions()

        Me.Close()
    End Sub
    Private Sub btnZoomGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomGo.Click
        ZoomNow()
    End Sub

   
    Private Sub chkRoadSideView_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRoadSideView.CheckStateChanged

    End Sub
End Class
