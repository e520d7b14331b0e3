''' <summary>
''' A form that lets the user choose, for each zoom level, which overlay folders are switched on and
''' in what order they come, keeping both in the K-Overlay.txt settings file. initOverMap must run
''' first: it builds the shared master order from the MASTERORDER setting plus any new mapping
''' subfolders, then selects a zoom level, whose change handler fills the list by marking each
''' master entry ON or off against that level's LEVELn setting. Toggling rewrites the current
''' level's setting from the list's ON entries. Moving an item reorders the master list, saves it,
''' and rewrites levels 10 down to 1 in the new order.
''' </summary>
Public Class frmOverMan
    ''' <summary>
    ''' Each item's on/off state lives only in these text prefixes, which ToggleCurrentSelection and
    ''' ReCompileLevel test and strip, so an overlay name containing either prefix would be mangled.
    ''' </summary>
    Const ONPREFIX = " ON  "
    Const OFFPREFIX = " ---   "
    ''' <summary>
    ''' Master order shared by every handler; it is null until initOverMap fills it.
    ''' </summary>
    Dim _sOrderedOverlays As List(Of String)
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ListOverlayt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstOverlays.Click
        ' Static keeps the last index between clicks, so clicking the same item twice in a row is
        ' treated as a double click.
        Static iLastSelection As Integer = -1
        If iLastSelection = Me.lstOverlays.SelectedIndex Then
            ' here to be set if double click
            MessageBox.Show("Double")
        End If
        iLastSelection = Me.lstOverlays.SelectedIndex
    End Sub
    ' Read and decode the lists of overlay
    Private Function CompileMasterOverlayList(ByVal sFolder As String) As List(Of String)


        Const sameofMyMasterOrder As String = "MASTERORDER"
        Dim sOverlayTextFile As String = pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt"

        Dim iDefault As Integer = -1
        ' An empty setting splits into one empty entry, which the next check drops so that a
        ' missing order gives an empty list.
        Dim sOrderedOverlays As List(Of String) = pelritoUtils.GetSetting(sameofMyMasterOrder, sOverlayTextFile, iDefault).Split(",").ToList

        Dim sRemoveThis As String = ""
        If sOrderedOverlays.Count > 0 Then
            If sOrderedOverlays(0) = sRemoveThis Then
                sOrderedOverlays.RemoveAt(0)
            End If
        End If


        'carote in sOrderedOverlays eventuali nuove directorie di mapping che sono presenti in sFolder ma non in sOrderedOverlays
        'queste directory sono opzionalmente caricabili per overlay se non sono nella lista nuova va aggiunte in fondo 
        Dim dirs_to_map As String() = System.IO.Directory.GetDirectories(sFolder)
        Dim s_dir_found As String
        ' Only the folder's own name is compared, case-sensitively; names not yet in the saved
        ' order are appended at the end, so the saved order is kept.
        For Each s_dir As String In dirs_to_map
            s_dir_found = IO.Path.GetFileName(s_dir)
            If sOrderedOverlays.IndexOf(s_dir_found) = -1 Then
                sOrderedOverlays.Add(s_dir_found)
            End If
        Next

        Return sOrderedOverlays

    End Function

    Private Function CompileCurrentLevelList(ByVal iZoomLevel As Integer) As List(Of String)
        Const sameofMyMasterOrder As String = "LEVEL"
        Dim sThisLevelTame As String = sameofMyMasterOrder & iZoomLevel.ToString
        Dim sOverlayTextFile As String = pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt"

        Dim iDefault As Integer = -1
        ' The key carries the level number, e.g. zoom 7 reads "LEVEL7"; it is decoded the same way
        ' as the master order.
        Dim sOrderedOverlays As List(Of String) = pelritoUtils.GetSetting(sThisLevelTame, sOverlayTextFile, iDefault).Split(",").ToList

        Dim sRemoveThis As String = ""
        If sOrderedOverlays.Count > 0 Then
            If sOrderedOverlays(0) = sRemoveThis Then
                sOrderedOverlays.RemoveAt(0)
            End If
        End If


        Return sOrderedOverlays

    End Function

    Private Sub LoadOrderedListbox(ByVal iZoomLevel As Integer)
        Dim sOverlaysShown As List(Of String) = CompileCurrentLevelList(iZoomLevel)
        Me.lstOverlays.Items.Clear()

        ' Rows follow the master order, not the level's order, so a row index equals the index in
        ' _sOrderedOverlays, which MoveItem relies on.
        For Each sOverlay As String In Me._sOrderedOverlays
            Dim s_prefix = OFFPREFIX
            If sOverlaysShown.IndexOf(sOverlay) >= 0 Then
                s_prefix = ONPREFIX
            End If
            Me.lstOverlays.Items.Add(s_prefix & sOverlay)
        Next

    End Sub

    Public Sub initOverMap(ByVal iZoomLevel As Integer)
        Dim sMappingFolder = pelritoUtils.GetMyMappingMobileFolder()
        ' prima volta carico da master folder calcolo anche
        Me._sOrderedOverlays = CompileMasterOverlayList(sMappingFolder)  ' arbitrario zoom level frazionari a 4 non ci sono cartelle di mapping
        ' Zoom 10 maps to row 0 and zoom 3 to row 7; the list itself is loaded by
        ' lstZoomLevel_SelectedIndexChanged when the selection changes.
        Me.lstZoomLevel.SelectedIndex = 10 - iZoomLevel 'maybe trigger the event
    End Sub

    Private Sub btnGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoto.Click
        Me.Close()
    End Sub

    Private Sub lstOverlays_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstOverlays.SelectedIndexChanged

    End Sub
    Private Sub ToggleCurrentSelection()
        If lstOverlays.SelectedIndex < 0 Then
            Return ' no selection
        End If
        ' Flips the prefix, e.g. " ---   Roads" becomes " ON  Roads", then saves the level from
        ' the updated rows.
        If lstOverlays.SelectedItem.ToString.StartsWith(OFFPREFIX) Then

            Me.lstOverlays.Items(Me.lstOverlays.SelectedIndex) = ONPREFIX & lstOverlays.SelectedItem.ToString.Replace(OFFPREFIX, "")
        Else
            Me.lstOverlays.Items(Me.lstOverlays.SelectedIndex) = OFFPREFIX & lstOverlays.SelectedItem.ToString.Replace(ONPREFIX, "")
        End If
        Me.lstOverlays.Refresh()
        ' The zoom level is parsed from the selected item's text.
        Dim z As Integer = pelritoUtils.ToInt(Me.lstZoomLevel.SelectedItem.ToString)
        ReCompileLevel(z)
    End Sub
    Private Sub btnShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShow.Click
        ToggleCurrentSelection()
    End Sub


    Private Sub lstZoomLevel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstZoomLevel.SelectedIndexChanged
        Dim z As Integer = pelritoUtils.ToInt(Me.lstZoomLevel.SelectedItem.ToString)
        LoadOrderedListbox(z)
    End Sub
    Private Sub SaveMasterOrder()
        Dim s_line As String = ""
        For Each s_item As String In Me._sOrderedOverlays
            s_line &= s_item & ","
        Next

        ' Trim removes the trailing comma left by the loop.
        s_line = s_line.Trim(",")
        pelritoUtils.SetSetting("MASTERORDER", s_line, pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt")
    End Sub
    ''' <summary>
    ''' Keeps the level's ON set but rewrites it in master order; names in the level setting that
    ''' are absent from the master list are dropped.
    ''' </summary>
    Private Sub ReOrderLevel(ByVal iLevel As Integer)
        Dim sOverlaysShown As List(Of String) = CompileCurrentLevelList(iLevel)
        Dim s_line As String = ""
        For Each s_item As String In Me._sOrderedOverlays
            If sOverlaysShown.IndexOf(s_item) <> -1 Then
                s_line &= s_item & ","
            End If
        Next
        s_line = s_line.Trim(",")
        pelritoUtils.SetSetting("LEVEL" & iLevel, s_line, pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt")

    End Sub
    Private Sub ReCompileLevel(ByVal iLevel As Integer)
        Dim sOverlaysShown As List(Of String) = CompileCurrentLevelList(iLevel)
        Dim s_line As String = ""
        ' Saves the ON rows in their displayed order, which is the master order.
        For Each s_item As String In Me.lstOverlays.Items()
            If s_item.StartsWith(ONPREFIX) Then
                s_line &= s_item.Replace(ONPREFIX, "") & ","
            End If
        Next
        s_line = s_line.Trim(",")
        pelritoUtils.SetSetting("LEVEL" & iLevel, s_line, pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt")

    End Sub
    Private Sub MoveItem(ByVal inx As Integer, ByVal iDirection As Integer)
        ' sposta nella interfaccia grafica
        Dim s_item As String = Me._sOrderedOverlays(inx)
        Me._sOrderedOverlays.RemoveAt(inx)
        ' E.g. [A,B,C] with inx 2 and direction -1: removing C gives [A,B], inserting at 1 gives
        ' [A,C,B].
        Me._sOrderedOverlays.Insert(inx + iDirection, s_item)
        Dim z As Integer = pelritoUtils.ToInt(Me.lstZoomLevel.SelectedItem.ToString)  'zoom level corrente
        LoadOrderedListbox(z)
        ' riseleziono
        Me.lstOverlays.SelectedIndex = inx + iDirection
        ' persisto ogni cosa per ogni livello  per essere sicuro
        SaveMasterOrder()
        ' Every level is rewritten so each keeps the new relative order.
        For i_level As Integer = 10 To 1 Step -1
            ReOrderLevel(i_level)
        Next
    End Sub
    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        Dim inx = Me.lstOverlays.SelectedIndex
        ' Returns on no selection (-1) or the top row, which cannot move up.
        If inx <= 0 Then
            Return
        End If
        MoveItem(inx, -1)
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        Dim inx = Me.lstOverlays.SelectedIndex
        ' The last row cannot move down, and a missing selection is ignored.
        If inx < 0 OrElse inx >= Me.lstOverlays.Items.Count - 1 Then
            Return
        End If
        MoveItem(inx, +1)
    End Sub

End Class
