''' <summary>
''' A map user control that forwards mouse, key and paint input on its canvas to a map engine
''' instance, and turns map clicks into editing actions chosen by a numeric click mode set through
''' SetClickMode. Several modes advance themselves, so two or three clicks make up one workflow. GPS
''' fixes enter through SetGPS, which draws the position, refreshes any navigation readout and then
''' runs the action armed by SetNextGPSFunction; a pending laser observation is applied first, so
''' the captured point is the laser target. Laser readings enter through IncomingLaserMeasurement
''' and are used at once as extend or offset distances against a feature stored by an earlier click,
''' or held for the next fix. Finished geometry leaves only as events, chiefly
''' eStoreConstructionLine, and Activate must run first because it wires the engine's events and
''' sets the starting view.
''' </summary>
Public Class mMapView
    ''' <summary>
    ''' Does all drawing, zooming, snapping and preview geometry. This control passes input to it
    ''' and reacts to its events, which InitMapStuff attaches.
    ''' </summary>
    Dim mEngine As New pelritoMapEngine
    ''' <summary>
    ''' Guards the one-time part of InitMapStuff. Later Activate calls rewire handlers and re-zoom,
    ''' but do not reload images or re-read the config flags.
    ''' </summary>
    Dim _bFirstTime As Boolean = True
    ''' <summary>
    ''' Counts TimerCollapse ticks since the zoom bar was last used. Zoom in and zoom out reset it,
    ''' and the bar collapses once it passes five.
    ''' </summary>
    Dim iCollapse As Integer = 0
    ''' <summary>
    ''' Selects how mEngine_MapClick treats a click. It is written only by SetClickMode, and cases
    ''' 40, 41, 130 and 131 move it on to the next step of their workflow.
    ''' </summary>
    Dim _iClickMode As Integer
    ''' <summary>
    ''' Action for the next SetGPS call. Values 11, 12 and 21 fall back to 0 after one fix (12 may
    ''' move on to 13); 13 stays until SetNextGPSFunction changes it.
    ''' </summary>
    Dim _iNextGPSMode As Integer
    ''' <summary>
    ''' Target for navigate mode 1. SetNavigationFeature, SetNavigationFeatureEX and
    ''' CanelNavigateMode clear it.
    ''' </summary>
    Dim _NavigatePoint As pelritoMaths.dPT3d = Nothing
    ''' <summary>
    ''' Node list for navigate modes 2 to 7. Mode 4 reads the second-last node and mode 7 reads
    ''' indices 0 to 3, so those modes need at least two and four nodes.
    ''' </summary>
    Dim _NavigateFeature As List(Of pelritoMaths.dPT3d)
    ''' <summary>
    ''' Boundary that navigate mode 6 crosses to measure the edge distance. When it is Nothing, the
    ''' edge reading stays at -999.
    ''' </summary>
    Dim _NavigateGreen As List(Of pelritoMaths.dPT3d)
    ''' <summary>
    ''' Nodes of the feature snapped for a laser extend or offset. For an extend it holds two points
    ''' ordered so that Last is the end the laser distance is measured from.
    ''' </summary>
    Dim _ExtendSource As List(Of pelritoMaths.dPT3d)
    Dim _PreviewPoint As pelritoMaths.dPT3d
    ''' <summary>
    ''' Last GPS bearing above zero. Fixes with bearing 0 or less leave it unchanged, so the nav
    ''' arrow keeps its last heading when no bearing comes in.
    ''' </summary>
    Dim _LastBrg As Double = 0
    ''' <summary>
    ''' Rotation applied to the bullseye deltas. Fixed-orientation navigation sets it to 0; a value
    ''' of -1 makes the bullseye take the current _LastBrg.
    ''' </summary>
    Dim _dBullsEyeOrientation As Double = 0
    ''' <summary>
    ''' Minimum move between nodes auto-recorded in next-GPS mode 13. Values of 9999 or more mean
    ''' auto-recording is off, which is why mode 12 only moves to 13 below that.
    ''' </summary>
    Dim _dAutoRecordDist As Double = 9999.9
    ''' <summary>
    ''' Last map click, in map coordinates. Its fields are overwritten on every click, so the object
    ''' returned by GetClickedPt follows later clicks.
    ''' </summary>
    Dim _ptClicked As New pelritoMaths.dPT3d(0, 0, 0)
    ''' <summary>
    ''' Start point for the abandonment, clicked in mode 41 and paired with the mode 42 click.
    ''' </summary>
    Dim _ptAbandonStart As New pelritoMaths.dPT3d(0, 0, 0)
    ''' <summary>
    ''' Quality tag of the current preview geometry, read through GetGeomQA. Manual clicks write
    ''' "PEN"; GPS captures write the accuracy with three decimals, for example "0.012".
    ''' </summary>
    Dim _sPreviewQA As String = ""
    ''' <summary>
    ''' 0 is off, 1 is to a point, 2 follows a line, and 3 to 7 are distance readouts. It picks the
    ''' calculator that SetGPS runs and the cache files that SaveNavInstruction writes.
    ''' </summary>
    Dim _iNavigateMode As Integer = 0
    ''' <summary>
    ''' 2 and 3 make the next laser reading an extend or offset distance, and both reset it to 1.
    ''' Any other value stores the reading as an observation for the next GPS fix.
    ''' </summary>
    Dim _iNextLaserFunction As Integer = 1
    ''' <summary>
    ''' Zoom level to restore once speed-based zoom ends. -1 means nothing is saved.
    ''' </summary>
    Dim _iOriginalZoom As Integer = -1
    ''' <summary>
    ''' Text drawn by picScaleBar_Paint, updated from the engine's scale event.
    ''' </summary>
    Dim _sMapScale As String = ""
    ''' <summary>
    ''' When True, GetNavDist measures in 3D. It is re-read from the "3DNav" setting each time a
    ''' navigation feature is set.
    ''' </summary>
    Dim _b3dNav As Boolean = False
    ''' <summary>
    ''' WKT point. When it is not empty, HandleLaserOffset uses it as the instrument position in
    ''' place of the GPS fix. Clicking picGPSAcc can clear it.
    ''' </summary>
    Dim _sFixedOccLocation As String = ""
    ''' <summary>
    ''' In click mode 11, makes the click try to snap to any background overlay before the preview
    ''' point is set.
    ''' </summary>
    Dim _bSnappingToBackground As Boolean = False
    ''' <summary>
    ''' From FIXEDORIENTNAV. Point navigation then shows north/south and east/west distances instead
    ''' of a distance to go.
    ''' </summary>
    Dim _FixedOrient As Boolean = False
    ''' <summary>
    ''' Distance at which point navigation switches from arrow to bullseye. It also scales the
    ''' bullseye, so a delta equal to it reaches the outer ring.
    ''' </summary>
    Dim _dCourseTol As Double = 5
    ''' <summary>
    ''' Area captured when mode 110 is entered, so the later click that picks the split line can
    ''' still use it after the selection changes.
    ''' </summary>
    Dim _featureSelectedArea As pelritoDataEngine.pelritoFeature
    ''' <summary>
    ''' Line captured on entering modes 120 and 140, or by SetOffsetValue, for use by the clicks
    ''' that follow.
    ''' </summary>
    Dim _featureSelectedLine As pelritoDataEngine.pelritoFeature
    ''' <summary>
    ''' Offset distance from SetOffsetValue. Mode 120 replaces it with a signed copy that matches
    ''' the side clicked.
    ''' </summary>
    Dim _dNewLineOffset As Double = 0
    ''' <summary>
    ''' When True, laser observations are stored as "LaserAudit" lines and the GPS position is left
    ''' unmoved. panelLaserAudit toggles it.
    ''' </summary>
    Dim _bLaserAuditingConfirmed As Boolean = False
    Dim _bAllowDoubleClick As Boolean = True
    Dim _bSpeedSensitive As Boolean = True
    ''' <summary>
    ''' Created on first use by Show2DistForm, which SetClickMode(130) calls, so modes 130 and 131
    ''' find it set.
    ''' </summary>
    Dim _frm2Dist As frm2Dist
    ''' <summary>
    ''' Class and FOID of the feature being captured. StoreConstructionNode writes them into each
    ''' node record as "&lt;class&gt;_Node" and PARENTID.
    ''' </summary>
    Dim _sCurrentlyRecordingClass As String
    Dim _sCurrentlyRecordingFoid As String
    ''' <summary>
    ''' JSON bodies of construction nodes in capture order, without braces. UNDO removes the last
    ''' one, CLEARCONSTRUCTION empties the list, and GetConstructionNodeChunk wraps each one.
    ''' </summary>
    Dim _sListOfConstructionsNodes As New List(Of String)
    ''' <summary>
    ''' Set from RECORDNODES. When False, StoreConstructionNode only updates the length label and
    ''' the time event.
    ''' </summary>
    Dim _bRecordConstructionNodes As Boolean = False
    Dim _bPreventManualLinearNodes As Boolean = False
    ''' <summary>
    ''' When True, SetGPS neither draws the position nor does speed zoom while auto-centring is off.
    ''' </summary>
    Dim _bIgnoreGPSWhenCentringOFF As Boolean = False
    ''' <summary>
    ''' Set by ResetMasterMapStyle from LIVEMOBILEWMS. When False, the drag and zoom events no
    ''' longer start the WMS helper.
    ''' </summary>
    Dim _bWMSActive As Boolean = False
    Public Event eAddNewPoint(ByVal X As Double, ByVal y As Double)
    ''' <summary>
    ''' Main output of the control. It carries WKT, attribute text and a class name for laser lines,
    ''' split areas, offset lines, rapid points and circle-intersection points.
    ''' </summary>
    Public Event eStoreConstructionLine(ByVal sGEOM As String, ByVal sJSOn As String, ByVal sFeature As String)
    Public Event eProgress(ByVal sMSG As String)
    Public Event eFullScreenRequest()
    Public Event eOverlayManager(ByVal iZoomLevel As Integer)
    Public Event eAcceptNewGPS()
    Public Event eRecordMapPreviewFeature(ByVal sFeature As String)
    Public Event eCapturePointForPostPro(ByVal X As Double, ByVal y As Double, ByVal Z As Double)
    Public Event eConnectPipeToManhole(ByVal fManHoleFeature As pelritoDataEngine.pelritoFeature)
    Public Event eUpdateGeomCollectionTimes(ByVal dtNow As Date)
    Public Event eAcceptNewGeom(ByVal sGEOM As String)
    Public Event eDigitiseAccept()
    'Laser Support
    Dim _myNavigateInfo As New clsNavigateInfo

    ''' <summary>
    ''' Shared between the navigation calculators, which write it, and picNav_Paint, which reads it
    ''' to draw the arrow or the bullseye.
    ''' </summary>
    Private Class clsNavigateInfo
        Public bShowArrow As Boolean
        Public dArrowBrg As Double
        ''' <summary>
        ''' Current position minus target (rotated in bullseye mode). picNav_Paint plots it, and
        ''' NavigateNSInstruction reads its signs.
        ''' </summary>
        Public dptRotatedDeltas As New pelritoMaths.dPT3d(0, 0, 0)
        Public Sub New()
            bShowArrow = True
            dArrowBrg = 0.0
        End Sub
    End Class

    Dim _LaserObs As New clsLaserObs
    ''' <summary>
    ''' Laser reading held for the next GPS fix. Ha and Va are in radians and SD is the slope
    ''' distance; bNewObs stays True until HandleLaserOffset uses it.
    ''' </summary>
    Private Class clsLaserObs
        Public Ha As Double
        Public Va As Double
        Public SD As Double
        Public bNewObs As Boolean
        ''' <summary>
        ''' Makes SetGPS call HandleLaserOffset before the capture in next-GPS modes 11, 12 and 21.
        ''' </summary>
        Public bProcessOnNextGPS As Boolean
        Public Sub New()
        End Sub
    End Class

    Public Sub New()
        InitializeComponent()
        ' picNav has no Handles clause, so its painter is attached here.
        AddHandler picNav.Paint, AddressOf picNav_Paint
    End Sub

    Private Sub mMapView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
    End Sub
    Private Sub picCanvas_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picCanvas.Click
    End Sub
    Private Sub picZoomBar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picZoomBar.Click
    End Sub
    Private Sub TimerCollapse_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerCollapse.Tick
        ' Runs about a tick after each other. Zoom in or out resets the count, so the bar only
        ' collapses after more than five idle ticks.
        iCollapse += 1
        If iCollapse > 5 Then ExpandZoomBar(False)
    End Sub
    Private Sub picCanvas_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picCanvas.DoubleClick
        ' DISABLEDBLCLICK=True turns this off in InitMapStuff.
        If _bAllowDoubleClick Then mEngine.MouseDblClick()
    End Sub
    Private Sub picCanvas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseDown
        ' Takes the focus so the arrow keys then reach Form1_KeyDown for panning.
        Me.Focus()
        mEngine.MouseDown(e.X, e.Y)
    End Sub
    Private Sub picCanvas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseMove
        ' A short-lived Graphics lets the engine draw drag feedback straight onto the canvas
        ' between paints. It is released on every move.
        Dim g As System.Drawing.Graphics = picCanvas.CreateGraphics()
        mEngine.MouseMove(e.X, e.Y, e.Button, g)
        g.Dispose()
    End Sub

    Private Sub picCanvas_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseUp
        mEngine.MouseUp(e.X, e.Y)
    End Sub

    Private Sub picCanvas_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picCanvas.Paint
        ' Paints from the engine's buffer. Rebuilding the buffer is left to FullMapRedraw,
        ' JobRedraw and the engine's own calls.
        Dim g As System.Drawing.Graphics = e.Graphics
        mEngine.DrawMap(g)
    End Sub
    Public Sub FullRedraw()
        mEngine.FullRedraw()
    End Sub
    Public Sub JobRedraw(ByVal bClearSelection As Boolean)
        ' Clearing the selection first means the redraw no longer shows a highlight for a feature
        ' the host has changed or removed.
        If bClearSelection Then mEngine.ClearSelectedFeature()
        mEngine.JobRedraw()
    End Sub


    ' The arrow keys pan the map, so they reach KeyDown instead of moving the focus.
    Private Sub mMapView_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles MyBase.PreviewKeyDown
        e.IsInputKey = True
    End Sub
    Private Sub FullMapRedraw()
        ' Rebuilds the engine's buffer, then forces a synchronous repaint. The public overload
        ' below instead asks the engine for FullRedraw.
        mEngine.DrawMapOnBuffer()
        picCanvas.Refresh()
    End Sub
    Public Sub FullMapRedraw(ByVal bClearSelection As Boolean)
        If bClearSelection Then mEngine.ClearSelectedFeature()
        mEngine.FullRedraw()
    End Sub
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Arrow keys arrive here only because PreviewKeyDown marks them as input keys. Other keys
        ' are ignored.
        Select Case e.KeyCode
            Case Keys.Down
                mEngine.MoveMap("DOWN")
            Case Keys.Right
                mEngine.MoveMap("RIGHT")
            Case Keys.Up
                mEngine.MoveMap("UP")
            Case Keys.Left
                mEngine.MoveMap("LEFT")
        End Select
    End Sub

    Private Sub mEngine_RefreshRequest()
        ' Called for the engine's Refresh event, and also straight from AddClickedLinearToPreview
        ' after nodes are appended.
        Dim g As System.Drawing.Graphics = picCanvas.CreateGraphics()
        mEngine.DrawMap(g)  'Refresh screen for redrawing buffer image
        g.Dispose()
    End Sub
    Private Sub mEngine_ExpandMenu()
        ExpandZoomBar(True)
    End Sub
    Private Sub LoadZoomBarImage()
        ' When ZoomBar.jpg is missing, the bar keeps its designer image and the control keeps its
        ' own colour.
        Dim sZoomBarFile As String = pelritoUtils.GetMyMobileResourcesFile("\ZoomBar.jpg")
        If System.IO.File.Exists(sZoomBarFile) Then
            Dim oBMP As New System.Drawing.Bitmap(sZoomBarFile.Replace("\", "/"))
            ' Taking the control colour from pixel (1,1) of the image lets the zoom bar blend into
            ' the background.
            Me.BackColor = oBMP.GetPixel(1, 1)
            picZoomBar.Image = oBMP
        End If
    End Sub
    Private Sub StoreSnappedFeatureForOffset()
        ' The engine fills _ExtendSource with the snapped feature's nodes. Arming function 3 makes
        ' the next laser reading call CalculateLaserOffset.
        _ExtendSource = Nothing
        mEngine.GetSnappedNodeList(_ExtendSource)
        _iNextLaserFunction = 3 'offset
        mEngine.ShowMessage("Fire Laser at Offset Feature")
    End Sub
    ''' <summary>
    ''' Orders the first two snapped nodes so that the one nearer the click comes last. Example:
    ''' nodes (0,0) and (10,0) with a click at (1,0) give t1=1 &lt; t2=9, so the list is
    ''' [(10,0),(0,0)]. The extend then runs on past (0,0), away from (10,0). The snapped list must
    ''' have at least two nodes.
    ''' </summary>
    Private Sub StoreSnappedFeatureForExtend(ByVal x As Double, ByVal y As Double)
        Dim iStart As Integer = 0
        Dim iEnd As Integer = 1
        Dim oCorrectOrderList As List(Of pelritoMaths.dPT3d) = Nothing
        mEngine.GetSnappedNodeList(oCorrectOrderList)
        Dim t1 As Double = pelritoMaths.GetDist(x, y, oCorrectOrderList(iStart).X, oCorrectOrderList(iStart).Y)
        Dim t2 As Double = pelritoMaths.GetDist(x, y, oCorrectOrderList(iEnd).X, oCorrectOrderList(iEnd).Y)
        If t1 < t2 Then
            iStart = 1
            iEnd = 0
        End If
        _ExtendSource = Nothing
        _ExtendSource = New List(Of pelritoMaths.dPT3d)
        _ExtendSource.Add(oCorrectOrderList(iStart))
        _ExtendSource.Add(oCorrectOrderList(iEnd))
        ' Arms function 2, so the next laser reading goes to CalculateLaserExtend.
        _iNextLaserFunction = 2 'extend
        mEngine.ShowMessage("Fire Laser at Extend Point")
    End Sub
    Private Sub StoreLastLocation(ByVal ptNew As Object)
        ' Overwrites Cache\LastXY.TXT with the newest placed point as WKT.
        Dim sWKT As String = pelritoMaths.PTtoWKT(CType(ptNew, pelritoMaths.dPT3d))
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\LastXY.TXT", sWKT)
    End Sub
    Private Function BuildAsBuiltConstructionJSN(ByVal dDist As Double) As String
        ' Returns "" on Cancel, and the laser callers use that to abandon the whole operation.
        ' Example: Yes with dDist 3.2 gives AnnoType:"Type1",AnnoDist:"3.20", without outer
        ' braces.
        Dim dRes As DialogResult
        Dim sJSN As String = ""
        dRes = MessageBox.Show("Type 1 annotation?", "AsBuilt Construction", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If dRes = DialogResult.Cancel Then Return sJSN
        If dRes = DialogResult.Yes Then
            sJSN = "AnnoType:""Type1"""
        Else
            sJSN = "AnnoType:""Type2"""
        End If
        sJSN &= ",AnnoDist:""" & dDist.ToString("0.00") & """"
        Return sJSN
    End Function
    Private Sub CalculateLaserExtend(ByVal dDist As Double)
        ' Needs the two-point list stored by StoreSnappedFeatureForExtend. Otherwise, or when the
        ' annotation prompt is cancelled, nothing is placed.
        If _ExtendSource Is Nothing Then Exit Sub
        If _ExtendSource.Count < 2 Then Exit Sub
        Dim sConstructionJSON As String = BuildAsBuiltConstructionJSN(dDist)
        If sConstructionJSON = "" Then Exit Sub
        ' Bearing from First to Last, applied again from Last, continues the stored segment past
        ' its click-side end by dDist.
        Dim dBrg As Double = pelritoMaths.GetBearing(_ExtendSource.First.X, _ExtendSource.First.Y, _ExtendSource.Last.X, _ExtendSource.Last.Y)
        Dim X As Double = 0
        Dim y As Double = 0
        pelritoMaths.BrgDistCalc2D(_ExtendSource.Last.X, _ExtendSource.Last.Y, dBrg, dDist, X, y)
        Dim dptNew As New pelritoMaths.dPT3d(X, y, 0)
        ' Click mode 51 replaces the single preview point and 61 appends a node to the linear
        ' preview. Either way the new point is saved as last location and stored as a construction
        ' line from the segment end.
        If _iClickMode = 51 Then    'assume in Digitise mode
            mEngine.SetPreviewPoint(dptNew)
        ElseIf _iClickMode = 61 Then
            mEngine.AddPreviewNode(1, dptNew, True)
        End If
        StoreLastLocation(dptNew)
        'StoreConstruction
        StoreConstructionLaserLine(_ExtendSource.Last, dptNew, sConstructionJSON, "LaserExtend")
    End Sub
    Private Sub CalculateLaserOffset(ByVal dDist As Double)
        ' Projects the current GPS position onto the stored feature to get a chainage and side,
        ' then places a point at that chainage, dDist from the line on the GPS side.
        If _ExtendSource Is Nothing Then Exit Sub
        If _ExtendSource.Count < 2 Then Exit Sub
        Dim pt As pelritoMaths.dPT = mEngine.GetLastGPS()
        ' A last GPS Y of 0 is taken to mean there is no fix yet.
        If pt.Y = 0 Then Exit Sub
        Dim sConstructionJSON As String = BuildAsBuiltConstructionJSN(dDist)
        If sConstructionJSON = "" Then Exit Sub
        Dim iChn As Double = 0
        Dim oriDist As Double = 0
        If Not pelritoMaths.CalcChainageDownLine(_ExtendSource, New pelritoMaths.dPT3d(pt.X, pt.Y, 0), iChn, oriDist) Then
            MessageBox.Show("No Chn")
            Exit Sub
        End If
        ' The sign of the GPS's cross-line offset decides the side. Example: GPS 2 units on the
        ' negative side with a laser distance of 4 gives the point 4 units on that same side.
        If oriDist < 0 Then dDist *= -1
        Dim newPT As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(_ExtendSource, iChn, dDist)
        ' Mode 50 sets the preview point and 60 appends a preview node. The construction line runs
        ' from the foot on the line (offset 0) to the new point.
        If _iClickMode = 50 Then    'assume in Digitise mode
            mEngine.SetPreviewPoint(newPT)
        ElseIf _iClickMode = 60 Then
            mEngine.AddPreviewNode(1, newPT, True)
        End If
        StoreLastLocation(newPT)
        Dim pt0 As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(_ExtendSource, iChn, 0)
        StoreConstructionLaserLine(pt0, newPT, sConstructionJSON, "LaserOffset")
    End Sub
    Private Function OverlayOn(ByVal sMappingFolder As String, ByVal sWMSName As String) As Boolean
        ' Looks only at keys LEVEL1, LEVEL3 … LEVEL11 of K-Overlay.txt, since iLayers steps 0, 2 …
        ' 10. The name test is a substring match that ignores case.
        Dim sOverlayFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt"
        For iLayers As Integer = 0 To 10 Step 2
            Dim sOverlays As String = pelritoUtils.GetSetting("LEVEL" & iLayers + 1, sOverlayFile)
            If sOverlays.ToUpper.Contains(sWMSName.ToUpper) Then Return True
        Next
        Return False
    End Function
    Private Function FindASnappableFolder(ByVal sMapRoot As String) As String
        ' Returns the first subfolder of the first folder whose name contains "SNAP" and that
        ' OverlayOn reports active. Returns "" when none qualifies. The order is whatever
        ' GetDirectories gives.
        If Not System.IO.Directory.Exists(sMapRoot) Then Return ""
        Dim sSubfolders() As String = System.IO.Directory.GetDirectories(sMapRoot)
        For Each s As String In sSubfolders
            If s.ToUpper.Contains("SNAP") Then
                Dim sWMSAlias As String = System.IO.Path.GetFileName(s)
                If OverlayOn(sMapRoot, sWMSAlias) Then
                    Dim sSubSubFolders() As String = System.IO.Directory.GetDirectories(s)
                    If sSubSubFolders.Length > 0 Then Return sSubSubFolders(0)
                End If
            End If
        Next
        Return ""
    End Function
    Private Function GetFirstSnappableOverlay(ByVal iWantedOverlay As Object) As String
        ' Uses MiscVector\LiveNetwork when it exists, otherwise the first active SNAP folder.
        ' Returns the .GRP at the given index, or "" when the index is past the end.
        Dim sSnapPath As String = pelritoUtils.GetMyMappingMobileFolder() & "\MiscVector\LiveNetwork"
        If Not System.IO.Directory.Exists(sSnapPath) Then
            sSnapPath = FindASnappableFolder(pelritoUtils.GetMyMappingMobileFolder())
            If sSnapPath = "" Then Return ""
        End If
        Dim sOverlays() As String = System.IO.Directory.GetFiles(sSnapPath, "*.GRP")
        If sOverlays.Count <= iWantedOverlay Then Return ""
        Return sOverlays(iWantedOverlay)
    End Function
    Private Function GetAsBuiltLiveNetwork(ByVal iLiveType As Object) As String
        ' 0 asks only for LiveNetwork.GRP, giving "" when it is absent. n > 0 gives the (n-1)th
        ' .GRP from GetFirstSnappableOverlay, so DefaultScreenClick's first try, n=1, reads index
        ' 0.
        Dim sLiveNetwork As String = ""
        If iLiveType = 0 Then
            sLiveNetwork = pelritoUtils.GetMyMappingMobileFolder() & "\MiscVector\LiveNetwork\LiveNetwork.GRP"
            If System.IO.File.Exists(sLiveNetwork) Then Return sLiveNetwork
        Else
            sLiveNetwork = GetFirstSnappableOverlay(iLiveType - 1)
        End If
        Return sLiveNetwork
    End Function
    Private Sub AddClickedLinearToPreview(ByVal x As Double, ByVal y As Double)
        ' Only line features (type 2) are copied. The whole selected line is appended to the
        ' linear preview, node by node.
        Dim f As pelritoDataEngine.pelritoFeature = mEngine.GetSelectedFeature
        If f.iFeaturetype = 2 Then
            Dim iStep As Integer = 1
            Dim iStart As Integer = 0
            Dim iEnd As Integer = f.NodeList.Count - 1
            ' When the preview already has geometry and the click is nearer the line's last node,
            ' the nodes are appended from last to first. Example: line A→B, click near B, appends
            ' B…A.
            If mEngine.GetPreviewWKT <> "" And pelritoMaths.GetDist(x, y, f.NodeList.Last.X, f.NodeList.Last.Y) < pelritoMaths.GetDist(x, y, f.NodeList.First.X, f.NodeList.First.Y) Then
                iStep = -1
                iStart = f.NodeList.Count - 1
                iEnd = 0
            End If
            For i As Integer = iStart To iEnd Step iStep
                mEngine.AddPreviewNode(1, f.NodeList(i), False)
            Next
            mEngine_RefreshRequest()
        End If
    End Sub
    Private Function DefaultScreenClick(ByVal x As Double, ByVal y As Double) As Boolean
        ' Tries overlays 1, 2, 3 … in turn. A failed snap, or a snap with no feature index, moves
        ' on; the loop ends False when the next overlay name is empty or missing.
        Dim iOrderType As Integer = 1 '1=SubFOlder,2=MasterMap,3=Offsetable/Snappable
        Dim ifeature As Integer
        While True
            Dim sLiveNetwork As String = GetAsBuiltLiveNetwork(iOrderType)
            If sLiveNetwork = "" Then Return False
            If Not System.IO.File.Exists(sLiveNetwork) Then Return False
            If Not mEngine.SnaptoSpecificVectorOverlay(sLiveNetwork, x, y, ifeature, False) Then
                iOrderType += 1
            Else
                If ifeature > -1 Then
                    Dim sFeatureAtts As String = ""
                    ' Reads the snapped feature's attributes. The True argument is also passed by
                    ' the other select-on-snap calls.
                    sFeatureAtts = mEngine.GetVectorAttributes(sLiveNetwork, ifeature, True)
                    Dim sFeatureClass As String = System.IO.Path.GetFileNameWithoutExtension(sLiveNetwork)
                    ' Form lookup order: "<class>Clean", then (for names containing GULLY) the
                    ' uppercased name with GULLY replaced by "Inspection", then "<class>_Inspect",
                    ' "<class>_Defect" and "<class>Inspect". The first file that exists wins.
                    Dim sClassSacnClean As String = sFeatureClass & "Clean"
                    Dim sMDBPath As String = pelritoUtils.GetFormFilePath(sClassSacnClean)
                    If Not System.IO.File.Exists(sMDBPath) Then
                        If sFeatureClass.ToUpper.Contains("GULLY") Then
                            sClassSacnClean = sFeatureClass.ToUpper.Replace("GULLY", "Inspection")
                            sMDBPath = pelritoUtils.GetFormFilePath(sClassSacnClean)
                        End If
                        If Not System.IO.File.Exists(sMDBPath) Then
                            sClassSacnClean = sFeatureClass & "_Inspect"
                            sMDBPath = pelritoUtils.GetFormFilePath(sClassSacnClean)
                        End If
                        If Not System.IO.File.Exists(sMDBPath) Then
                            sClassSacnClean = sFeatureClass & "_Defect"
                            sMDBPath = pelritoUtils.GetFormFilePath(sClassSacnClean)
                        End If
                        If Not System.IO.File.Exists(sMDBPath) Then
                            sClassSacnClean = sFeatureClass & "Inspect"
                            sMDBPath = pelritoUtils.GetFormFilePath(sClassSacnClean)
                        End If
                    End If
                    If System.IO.File.Exists(sMDBPath) Then
                        ' The prompt lists the attributes one per line, with commas turned into
                        ' new lines. The method returns True after any snapped feature, whatever
                        ' the answer and whether or not a form was found.
                        If MessageBox.Show("Select " & sFeatureClass & " Feature" & Environment.NewLine & sFeatureAtts.Replace(",", Environment.NewLine) & Environment.NewLine & Environment.NewLine & "Add an Ad-Hoc " & sClassSacnClean, "Asset Inspection", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                            _ExtendSource = Nothing
                            ' The preview point is set to the first snapped node, and the host is
                            ' asked to record a feature of the chosen form class there.
                            mEngine.GetSnappedNodeList(_ExtendSource)
                            mEngine.SetPreviewPoint(_ExtendSource.First)
                            RaiseEvent eRecordMapPreviewFeature(sClassSacnClean)
                        End If
                    End If
                    Return True
                Else
                    iOrderType += 1
                End If
            End If
        End While
        Return False
    End Function
    Private Function SnapToAnyBackgroundFeature(ByVal X As Double, ByVal Y As Double, ByVal bSelectSnapedAttributes As Boolean) As Boolean
        ' Scans .GRP files two folder levels below the mapping root; the first overlay that snaps
        ' ends the search. A subfolder with no .GRP files skips the rest of that top-level
        ' folder's subfolders.
        Dim sFeatures As String()
        Dim sFolders() As String = System.IO.Directory.GetDirectories(pelritoUtils.GetMyMappingMobileFolder)
        For Each sFolder As String In sFolders
            Dim sSubFolders() As String = System.IO.Directory.GetDirectories(sFolder)
            For Each sSubFolder As String In sSubFolders
                sFeatures = System.IO.Directory.GetFiles(sSubFolder, "*.GRP")
                For Each f As String In sFeatures
                    Dim ifeature As Integer
                    If mEngine.SnaptoSpecificVectorOverlay(f, X, Y, ifeature, False) Then
                        ' With selection asked for, snaps with no attributes or a Cancel answer
                        ' keep searching. OK selects the feature and resets the click mode to 0.
                        If bSelectSnapedAttributes Then
                            Dim sFeatureAtts As String = mEngine.GetVectorAttributes(f, ifeature, False)
                            If sFeatureAtts <> "" Then
                                If MessageBox.Show("Overlay: " & System.IO.Path.GetFileNameWithoutExtension(f) & Environment.NewLine & "Feature:" & ifeature & Environment.NewLine & sFeatureAtts.Replace(",", Environment.NewLine), "Select background feature", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                                    mEngine.GetVectorAttributes(f, ifeature, True)
                                    SetClickMode(0)
                                    Return True
                                End If
                            End If
                        Else
                            Return True
                        End If
                    End If
                Next f
                If sFeatures.Count = 0 Then Exit For
            Next
        Next
        Return False
    End Function
    Private Sub FindPointFeatureToConnectTo(ByVal X As Double, ByVal Y As Double)
        ' Only point features (type 1) are passed on through eConnectPipeToManhole. The click mode
        ' then returns to 0.
        Dim f As pelritoDataEngine.pelritoFeature = mEngine.GetSelectedFeaturePointOnly()
        If f Is Nothing Then Exit Sub
        If f.iFeaturetype <> 1 Then MessageBox.Show("Must Connect to a Point") : Exit Sub
        RaiseEvent eConnectPipeToManhole(f)
        SetClickMode(0)
    End Sub
    Private Function RememberCurrentlySelectedArea() As Boolean
        ' Stores the selected feature for the split in mode 110 only if it is an area (type 3).
        ' Otherwise it shows a message and leaves the old value.
        Dim f As pelritoDataEngine.pelritoFeature = mEngine.GetSelectedFeature()
        If f Is Nothing Then Return False
        If f.iFeaturetype <> 3 Then MessageBox.Show("Must select an Area") : Return False
        _featureSelectedArea = f
        Return True
    End Function
    Private Function RememberCurrentlySelectedLine() As Boolean
        ' Stores the selected feature only if it is a line (type 2). Modes 110, 120, 140 and
        ' SetOffsetValue depend on this.
        Dim f As pelritoDataEngine.pelritoFeature = mEngine.GetSelectedFeature()
        If f Is Nothing Then Return False
        If f.iFeaturetype <> 2 Then MessageBox.Show("Must select an Line") : Return False
        _featureSelectedLine = f
        Return True
    End Function

    ''' <summary>
    ''' Counts crossings between area edges and line segments, and records the first two with their
    ''' segment indexes and chainage along the line. The outer loop runs over area edges, so
    ''' iAreaNode1 ≤ iAreaNode2. Returns the full count, which can exceed 2.
    ''' </summary>
    Private Function FindIntersections(ByVal nodesArea As List(Of pelritoMaths.dPT3d), ByVal nodesLine As List(Of pelritoMaths.dPT3d), ByRef dptPt1 As pelritoMaths.dPT3d, ByRef iAreaNode1 As Integer, ByRef iLineNode1 As Integer, ByRef dptPt2 As pelritoMaths.dPT3d, ByRef iAreaNode2 As Integer, ByRef iLineNode2 As Integer) As Integer
        'FindIntersections
        Dim iCounter As Integer = 0
        ' Closes the ring when its ends are more than 0.1 apart. List is a reference type, so this
        ' adds the node to the caller's list as well.
        If pelritoMaths.GetDist(nodesArea.Last.X, nodesArea.Last.Y, nodesArea.First.X, nodesArea.First.Y) > 0.1 Then nodesArea.Add(nodesArea.First)
        Dim dptIntersect As New pelritoMaths.dPT3d()
        Dim iDistAlongLine As Double = 0
        Dim iDistAlongLine1 As Double = 0
        Dim iDistAcross As Double = 0
        For iAreaCounter As Integer = 1 To nodesArea.Count - 1 Step 1
            Dim p1a As pelritoMaths.dPT3d = nodesArea(iAreaCounter - 1)
            Dim p2a As pelritoMaths.dPT3d = nodesArea(iAreaCounter)
            For iLineCounter As Integer = 1 To nodesLine.Count - 1 Step 1
                Dim p1l As pelritoMaths.dPT3d = nodesLine(iLineCounter - 1)
                Dim p2l As pelritoMaths.dPT3d = nodesLine(iLineCounter)
                If pelritoMaths.real_intersect(p1a, p2a, p1l, p2l, dptIntersect) Then
                    If iCounter = 0 Then 'first intersect
                        dptPt1.clone(dptIntersect)
                        iAreaNode1 = iAreaCounter - 1
                        iLineNode1 = iLineCounter - 1
                        pelritoMaths.CalcChainageDownLine(nodesLine, dptIntersect, iDistAlongLine, iDistAcross)
                    End If
                    If iCounter = 1 Then 'found ast intercdept
                        dptPt2.clone(dptIntersect)
                        iAreaNode2 = iAreaCounter - 1
                        iLineNode2 = iLineCounter - 1
                        pelritoMaths.CalcChainageDownLine(nodesLine, dptIntersect, iDistAlongLine1, iDistAcross)
                    End If
                    iCounter += 1
                End If

            Next iLineCounter
        Next iAreaCounter
        If iCounter = 2 Then
            ' And binds tighter than Or here. The line is reversed when the first crossing lies
            ' later along it, for example line segment 3 before segment 1. The search is then
            ' rerun so point 1 is the earlier one along the line.
            If (iLineNode1 > iLineNode2) Or iLineNode1 = iLineNode2 And iDistAlongLine > iDistAlongLine1 Then 'reverse points
                nodesLine.Reverse()
                Return FindIntersections(nodesArea, nodesLine, dptPt1, iAreaNode1, iLineNode1, dptPt2, iAreaNode2, iLineNode2)
            End If
        End If
        Return iCounter
    End Function
    ''' <summary>
    ''' Crosses one segment, dptPt1→dptPt2, with every ring edge and returns in dptIntersect the
    ''' crossing farthest from dptPt1. Returns False when there is none. The ring is closed in place
    ''' as in FindIntersections.
    ''' </summary>
    Private Function FindLastIntersection(ByVal nodesArea As List(Of pelritoMaths.dPT3d), ByVal dptPt1 As pelritoMaths.dPT3d, ByVal dptPt2 As pelritoMaths.dPT3d, ByRef dptIntersect As pelritoMaths.dPT3d) As Boolean
        Dim iCounter As Integer = 0
        If pelritoMaths.GetDist(nodesArea.Last.X, nodesArea.Last.Y, nodesArea.First.X, nodesArea.First.Y) > 0.1 Then nodesArea.Add(nodesArea.First)
        Dim dIntersectDistAcrossLast As Double = 0
        Dim dIntersectDistAlongLast As Double = 0
        Dim dDistAcross As Double = 0
        Dim dptLine1 As pelritoMaths.dPT3d = dptPt1
        Dim dptLine2 As pelritoMaths.dPT3d = dptPt2

        Dim dptIntersect2 As New pelritoMaths.dPT3d()
        Dim dMaxDist As Double = 0
        For iAreaCounter As Integer = 1 To nodesArea.Count - 1 Step 1
            Dim p1a As pelritoMaths.dPT3d = nodesArea(iAreaCounter - 1)
            Dim p2a As pelritoMaths.dPT3d = nodesArea(iAreaCounter)
            If pelritoMaths.real_intersect(p1a, p2a, dptLine1, dptLine2, dptIntersect2) Then
                Dim dTempDist As Double = pelritoMaths.GetDist(dptLine1.X, dptLine1.Y, dptIntersect2.X, dptIntersect2.Y)
                ' The first hit is taken outright; later hits replace it only when farther from
                ' dptPt1.
                If iCounter = 0 Or dTempDist > dMaxDist Then dptIntersect.clone(dptIntersect2) : dMaxDist = dTempDist
                iCounter += 1
            End If
        Next iAreaCounter
        If iCounter = 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Builds one piece of the split: area nodes 0..iAreaNode1, crossing 1, the line's interior
    ''' nodes, crossing 2, then area nodes after iAreaNode2. Example: a closed square n0..n4 cut
    ''' across edges 0 and 2 gives n0, I1, line nodes, I2, n3, n4.
    ''' </summary>
    Private Function MakeNewPoly1(ByVal featureArea As List(Of pelritoMaths.dPT3d), ByVal featureLine As List(Of pelritoMaths.dPT3d), _
    ByVal iAreaNode1 As Integer, ByVal iLineNode1 As Integer, ByVal dptIntersectPt1 As pelritoMaths.dPT3d, _
    ByVal iAreaNode2 As Integer, ByVal iLineNode2 As Integer, ByVal dptIntersectPt2 As pelritoMaths.dPT3d) As List(Of pelritoMaths.dPT3d)
        Dim featureNew1 As New List(Of pelritoMaths.dPT3d)
        For i As Integer = 0 To iAreaNode1
            Dim dTemp As New pelritoMaths.dPT3d(featureArea(i))
            featureNew1.Add(dTemp)
        Next i
        featureNew1.Add(dptIntersectPt1)
        For i As Integer = iLineNode1 + 1 To iLineNode2
            Dim dTemp As New pelritoMaths.dPT3d(featureLine(i))
            featureNew1.Add(dTemp)
        Next i
        featureNew1.Add(dptIntersectPt2)
        For i As Integer = iAreaNode2 + 1 To featureArea.Count - 1
            Dim dTemp As New pelritoMaths.dPT3d(featureArea(i))
            featureNew1.Add(dTemp)
        Next i
        Return featureNew1
    End Function
    ''' <summary>
    ''' Builds the other piece: crossing 1, area nodes iAreaNode1+1..iAreaNode2, crossing 2, then
    ''' the line's interior nodes backwards. With the square example this gives I1, n1, n2, I2 and
    ''' the line nodes reversed.
    ''' </summary>
    Private Function MakeNewPoly2(ByVal featureArea As List(Of pelritoMaths.dPT3d), ByVal featureLine As List(Of pelritoMaths.dPT3d), _
ByVal iAreaNode1 As Integer, ByVal iLineNode1 As Integer, ByVal dptIntersectPt1 As pelritoMaths.dPT3d, _
ByVal iAreaNode2 As Integer, ByVal iLineNode2 As Integer, ByVal dptIntersectPt2 As pelritoMaths.dPT3d) As List(Of pelritoMaths.dPT3d)
        Dim featureNew1 As New List(Of pelritoMaths.dPT3d)
        featureNew1.Add(dptIntersectPt1)
        For i As Integer = iAreaNode1 + 1 To iAreaNode2
            Dim dTemp As New pelritoMaths.dPT3d(featureArea(i))
            featureNew1.Add(dTemp)
        Next i
        featureNew1.Add(dptIntersectPt2)
        For i As Integer = iLineNode2 To iLineNode1 + 1 Step -1
            Dim dTemp As New pelritoMaths.dPT3d(featureLine(i))
            featureNew1.Add(dTemp)
        Next i
        Return featureNew1
    End Function

    Private Sub SaveUndo()
        ' Copies the job file to a new unique ".undo" name beside it. It runs before the split,
        ' offset and move edits.
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        Dim sBackup As String = System.IO.Path.ChangeExtension(sJob, ".undo")
        sBackup = pelritoUtils.MkUnique(sBackup)
        pelritoUtils.CopyFile(sJob, sBackup)
    End Sub
    Private Function ExtendPolyLine(ByVal n As List(Of pelritoMaths.dPT3d)) As Boolean
        ' Pushes the first node 100 units back along the first segment and the last node 100 units
        ' on along the last one, changing the list in place. SplitArea calls it only on its copy
        ' of the line.
        If n.Count < 2 Then Return False
        Dim d As Double = 100
        Dim b1 As Double = pelritoMaths.GetBearing(n.First.X, n.First.Y, n(1).X, n(1).Y)
        Dim b2 As Double = pelritoMaths.GetBearing(n(n.Count - 2).X, n(n.Count - 2).Y, n.Last.X, n.Last.Y)
        Dim dpt1 As New pelritoMaths.dPT3d()
        Dim dpt2 As New pelritoMaths.dPT3d()
        pelritoMaths.BrgDistCalc2D(n.First.X, n.First.Y, b1, -1 * d, dpt1.X, dpt1.Y)
        pelritoMaths.BrgDistCalc2D(n.Last.X, n.Last.Y, b2, d, dpt2.X, dpt2.Y)
        n.First.X = dpt1.X
        n.First.Y = dpt1.Y
        n.Last.X = dpt2.X
        n.Last.Y = dpt2.Y
        Return True
    End Function
    Private Function SplitArea(ByVal featureArea As pelritoDataEngine.pelritoFeature, ByVal featureLine As pelritoDataEngine.pelritoFeature) As Boolean
        'FindIntersections
        Dim dptIntersect1 As New pelritoMaths.dPT3d()
        Dim iAreaNode1 As Integer = -1
        Dim iLineNode1 As Integer = -1
        Dim dptIntersect2 As New pelritoMaths.dPT3d()
        Dim iAreaNode2 As Integer = -1
        Dim iLineNode2 As Integer = -1
        ' A copy of the line is used, so the reversal in FindIntersections and the lengthening in
        ' ExtendPolyLine leave the stored feature's nodes alone.
        Dim linearNodes As New List(Of pelritoMaths.dPT3d)
        For Each pt As pelritoMaths.dPT3d In featureLine.NodeList
            linearNodes.Add(New pelritoMaths.dPT3d(pt))
        Next
        Dim iReturn As Integer = FindIntersections(featureArea.NodeList, linearNodes, dptIntersect1, iAreaNode1, iLineNode1, dptIntersect2, iAreaNode2, iLineNode2)
        ' A line that stops short of the boundary gets a second try after being lengthened 100
        ' units at each end.
        If iReturn < 2 Then
            If Not ExtendPolyLine(linearNodes) Then Return False
            iReturn = FindIntersections(featureArea.NodeList, linearNodes, dptIntersect1, iAreaNode1, iLineNode1, dptIntersect2, iAreaNode2, iLineNode2)
        End If
        If iReturn = 2 Then
            Dim featureNew1 As List(Of pelritoMaths.dPT3d) = MakeNewPoly1(featureArea.NodeList, linearNodes, iAreaNode1, iLineNode1, dptIntersect1, iAreaNode2, iLineNode2, dptIntersect2)
            Dim sWKT1 As String = pelritoMaths.PolyLinetoWKT(featureNew1, True)
            ' Each piece is raised with its area in three decimals and the source area's class.
            ' Removing the original is left to mode 110.
            Dim attAT As String = "Area:""" & pelritoMaths.CalcTotalArea(featureNew1).ToString("0.000") & """"
            RaiseEvent eStoreConstructionLine(sWKT1, attAT, featureArea.sCLASS)
            pelritoUtils.pauseForSecs(1)
            Dim featureNew2 As List(Of pelritoMaths.dPT3d) = MakeNewPoly2(featureArea.NodeList, linearNodes, iAreaNode1, iLineNode1, dptIntersect1, iAreaNode2, iLineNode2, dptIntersect2)
            Dim sWKT2 As String = pelritoMaths.PolyLinetoWKT(featureNew2, True)
            Dim attAT2 As String = "Area:""" & pelritoMaths.CalcTotalArea(featureNew2).ToString("0.000") & """"
            RaiseEvent eStoreConstructionLine(sWKT2, attAT2, featureArea.sCLASS)
            Return True
        End If
        ' Reached for any count other than two, after the retry. The message shows the count
        ' found.
        MessageBox.Show("Incorrect Intercepts" & CStr(iReturn))
        Return False
    End Function
    Private Sub e2DistRequest(ByVal sMSG As String)
        ' Requests from the two-distance form. Messages starting "SIP" hide the form and pass the
        ' message up through eProgress.
        If sMSG.StartsWith("SIP") Then
            _frm2Dist.Visible = False
            RaiseEvent eProgress(sMSG)
        ElseIf sMSG = "SHOWCIRCLES" Then
            Dim oCON1 As New pelritoMaths.dPT3d(0, 0, 0)
            Dim oCON2 As New pelritoMaths.dPT3d(0, 0, 0)
            If _frm2Dist.CalcIntersectOptionsFromDialogValues() Then
                ' Preview node type 4 gets the two dialog distances in the X and Y slots of the
                ' point.
                mEngine.AddPreviewNode(4, New pelritoMaths.dPT3d(pelritoUtils.ToDouble(_frm2Dist.btnD1.Text), pelritoUtils.ToDouble(_frm2Dist.btnD2.Text), 0), True)
            Else
                MessageBox.Show("Soln failed")
            End If
        ElseIf sMSG = "CANCEL" Then
            mEngine.AddPreviewNode(0, Nothing, True)
            SetClickMode(0)
        ElseIf sMSG = "CREATEPT" Then
            ' Takes the preview point chosen in mode 132, clears the preview, leaves the mode and
            ' stores the point as a CONSTRUCTION feature.
            Dim pt As pelritoMaths.dPT3d = mEngine.GetPreviewPoint()
            mEngine.AddPreviewNode(0, Nothing, True)
            SetClickMode(0)
            RaiseEvent eStoreConstructionLine(pt.asWKT, "", "CONSTRUCTION")
        End If
    End Sub
    Public Sub update2distForm(ByVal sMsg As String, ByVal sNewVal As String)
        ' Shows the form. A message containing "1" sets distance 1 and one containing "2" sets
        ' distance 2, so "12" sets both to the same value.
        Me._frm2Dist.Visible = True
        If sMsg.Contains("1") Then
            _frm2Dist.SetDist(1, sNewVal)

        End If
        If sMsg.Contains("2") Then
            _frm2Dist.SetDist(2, sNewVal)
        End If
    End Sub
    Private Function SnapToJobThenAnyBackgroundFeature(ByRef X As Double, ByRef Y As Double, ByVal bSnapedToJob As Boolean) As Boolean
        ' A click already snapped to the job is accepted as is. Otherwise it must snap to some
        ' background overlay, and then the nearest snapped node is selected.
        If bSnapedToJob Then Return True
        If SnapToAnyBackgroundFeature(X, Y, False) Then
            mEngine.SelectClosestSnappedNode(X, Y)
            Return True
        End If
        Return False
    End Function
    Private Sub StoreConstructionNode(ByVal ptLoc As pelritoMaths.dPT3d)
        ' The collection-time event and the live length label are updated for every node. The JSON
        ' record is only added when RECORDNODES is on.
        Dim dtNow As Date = Date.Now
        RaiseEvent eUpdateGeomCollectionTimes(dtNow)
        'Capture point at all nodes in a continuous
        Dim sPreviewGeomAtts As String
        If lblDynoDist.Visible Then
            sPreviewGeomAtts = mEngine.GetPreviewGeomAttributes()
            lblDynoDist.Text = pelritoUtils.ExtractJSONfield("Length", sPreviewGeomAtts) & "m"
        End If
        If Not _bRecordConstructionNodes Then Exit Sub
        'Create the "Constructions" string to preserve capture order
        Dim sFOID As String = dtNow.Ticks.ToString
        Dim sJSON As String = pelritoUtils.mkJSONpair("_FOID", sFOID) & ","
        sJSON &= pelritoUtils.mkJSONpair("_GEOM", ptLoc.asWKT) & ","
        sJSON &= pelritoUtils.mkJSONpair("_CLASS", _sCurrentlyRecordingClass & "_Node") & ","
        sJSON &= pelritoUtils.mkJSONpair("_STYLE", "Red,3") & ","
        sJSON &= pelritoUtils.mkJSONpair("PARENTID", _sCurrentlyRecordingFoid) & ","
        sJSON &= pelritoUtils.mkJSONpair("CAPDATE", pelritoUtils.StandardDate(dtNow, True))
        _sListOfConstructionsNodes.Add(sJSON)
    End Sub
    Private Function isSnappedToArea() As Boolean
        ' A selected feature counts as an area when its WKT starts with "POLYGON".
        If mEngine.GetSelectedFeature() Is Nothing Then Return False
        Dim sWKT As String = mEngine.GetSelectedFeature().GetWKT()
        If sWKT.StartsWith("POLYGON") Then Return True
        Return False
    End Function
    Private Sub mEngine_MapClick(ByVal X As Double, ByVal y As Double, ByVal bSnapedToJob As Boolean)
        _ptClicked.X = X
        _ptClicked.Y = y
        Select Case _iClickMode
            Case 0
                'If there is an Occupied point then snap to background
                If Not bSnapedToJob Or isSnappedToArea() Then DefaultScreenClick(X, y)
            Case 10
                RaiseEvent eAddNewPoint(X, y)
            Case 11
                ' With background snapping on, a successful snap selects the nearest background
                ' node before the click becomes the single preview point.
                If _bSnappingToBackground Then
                    If SnapToAnyBackgroundFeature(X, y, False) Then
                        mEngine.SelectClosestSnappedNode(X, y)
                    End If
                End If
                mEngine.SetPreviewPoint(New pelritoMaths.dPT3d(X, y, 0))
                _sPreviewQA = "PEN"
            Case 12
                ' With PREVENTMANUALNODES on, clicks add no linear nodes and only play the warning
                ' sound.
                If _bPreventManualLinearNodes Then
                    pelritoUtils.PlaySoundFile("PoorGPS.WAV")
                    Exit Sub
                End If
                Dim ptNew As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(X, y, 0)
                ' Adds the click as a linear preview node, records it as a construction node and
                ' saves it as last location.
                mEngine.AddPreviewNode(1, ptNew, True)
                StoreConstructionNode(ptNew)
                StoreLastLocation(ptNew)
                _sPreviewQA = "PEN"
            Case 40 'Start abandoment
                ' Uses only LiveNetwork.GRP. The mode moves to 41 only on a snap, and a feature
                ' index selects its attributes.
                Dim sLiveNetwork As String = GetAsBuiltLiveNetwork(0)
                If sLiveNetwork = "" Then Exit Sub
                Dim ifeature As Integer
                If mEngine.SnaptoSpecificVectorOverlay(sLiveNetwork, X, y, ifeature, False) Then
                    SetClickMode(41)
                End If
                If ifeature > -1 Then mEngine.GetVectorAttributes(sLiveNetwork, ifeature, True)
            Case 41
                _ptAbandonStart = New pelritoMaths.dPT3d(X, y, 0)
                SetClickMode(42)
            Case 42
                ' The two clicks trim the preview line between the stored start and this point.
                ' The host then records it as an "AbandonedPipe" feature.
                mEngine.ShortenPreviewLinear(_ptAbandonStart, New pelritoMaths.dPT3d(X, y, 0))
                RaiseEvent eRecordMapPreviewFeature("AbandonedPipe")
                SetClickMode(0)
            Case 50, 60
                ' Snaps to the fixed Offsetable overlay without the last flag. A hit stores its
                ' nodes and arms the laser offset.
                Dim sOffsetFile As String = pelritoUtils.GetMyMappingMobileFolder() & "\MasterMap\Offsetable\SYNC FILES.GRP"
                Dim ifeature As Integer
                If mEngine.SnaptoSpecificVectorOverlay(sOffsetFile, X, y, ifeature, False) Then
                    StoreSnappedFeatureForOffset()
                End If
            Case 51, 61 'offset nearest edge
                ' Same overlay as the offset modes, but with the last snap argument True. A hit
                ' stores the two end-ordered nodes for a laser extend.
                Dim sOffsetFile As String = pelritoUtils.GetMyMappingMobileFolder() & "\MasterMap\Offsetable\SYNC FILES.GRP"
                Dim ifeature As Integer
                If mEngine.SnaptoSpecificVectorOverlay(sOffsetFile, X, y, ifeature, True) Then
                    StoreSnappedFeatureForExtend(X, y)
                End If
            Case 70
                AddClickedLinearToPreview(X, y)
            Case 80
                SnapToAnyBackgroundFeature(X, y, True)
            Case 90
                FindPointFeatureToConnectTo(X, y)
            Case 101
                ' Map clicks act as simulated fixes: bearing from the last fix to the click,
                ' accuracy 0.8, 8 satellites, speed -1, so speed zoom is skipped. The full SetGPS
                ' path runs, including pending next-GPS actions.
                Dim ptLast As pelritoMaths.dPT = mEngine.GetLastGPS()
                Dim brg As Double = pelritoMaths.GetBearing(ptLast.X, ptLast.Y, X, y)
                SetGPS(X, y, 0, brg, 0.8, 8, -1, 0)
            Case 100
                ' A "No" discards the click. A "Yes" stores a point feature of the first SCHEMA
                ' class.
                If MessageBox.Show("Accept manually added location", "Mobile", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.No Then Exit Sub
                SaveRapidCollectionPoint(X, y)
            Case 110
                ' The area comes from entering mode 110 and the line from the current selection.
                ' On success the original area is selected and the host is told through
                ' DELETEMAPFEATURE.
                If Not RememberCurrentlySelectedLine() Then Exit Sub
                SaveUndo()
                If SplitArea(_featureSelectedArea, _featureSelectedLine) Then
                    mEngine.SetSelectedFeature(_featureSelectedArea)
                    RaiseEvent eProgress("DELETEMAPFEATURE")
                End If
                SetClickMode(0)
            Case 120
                ' The click only decides the sign of the stored offset. A return of 0, from a
                ' failed chainage or a zero offset, keeps the mode so the user can click again.
                _dNewLineOffset = DecideDirecrion(_featureSelectedLine, _dNewLineOffset, New pelritoMaths.dPT3d(X, y, 0))
                If _dNewLineOffset = 0 Then
                    MessageBox.Show("Unable to decide side, try again")
                    Exit Sub
                End If
                Dim oNewFeature As New List(Of pelritoMaths.dPT3d)
                SaveUndo()
                If pelritoMaths.ApplyOffset(_featureSelectedLine.NodeList, _dNewLineOffset, oNewFeature) Then
                    Dim sWKT As String = pelritoMaths.PolyLinetoWKT(oNewFeature, False)
                    RaiseEvent eStoreConstructionLine(sWKT, "", _featureSelectedLine.sCLASS)
                End If
                SetClickMode(0)
            Case 130
                ' Each circle centre has to snap, to the job or to the background. The first one
                ' clears the preview and sets circle type 3 before adding centre 1.
                If Not SnapToJobThenAnyBackgroundFeature(X, y, bSnapedToJob) Then Exit Sub
                mEngine.AddPreviewNode(0, Nothing, True) 'Clear
                mEngine.AddPreviewNode(3, Nothing, True) 'Type 2DCircle
                mEngine.AddPreviewNode(1, New pelritoMaths.dPT3d(X, y, 0), True) 'Circle 1
                _frm2Dist.SetXYZ(1, X, y)
                SetClickMode(131)
            Case 131
                If Not SnapToJobThenAnyBackgroundFeature(X, y, bSnapedToJob) Then Exit Sub
                mEngine.AddPreviewNode(1, New pelritoMaths.dPT3d(X, y, 0), True) 'Circle 2
                _frm2Dist.SetXYZ(2, X, y)
                SetClickMode(132)
            Case 132
                ' The form returns the circle intersection nearest the click as the preview point.
                ' The mode stays 132, so further clicks can change the choice.
                If _frm2Dist Is Nothing Then Exit Sub
                Dim ptClose As pelritoMaths.dPT3d = _frm2Dist.GetClosestMatch(X, y)
                mEngine.SetPreviewPoint(ptClose)
            Case 140
                ' The line from mode 140 is shifted so it passes through the click. Too small or
                ' too large a move leaves the mode active.
                If _featureSelectedLine Is Nothing Then Exit Sub
                Dim newnodes As List(Of pelritoMaths.dPT3d) = MoveLineToPoint(_featureSelectedLine.NodeList, New pelritoMaths.dPT3d(X, y, 0))
                If newnodes Is Nothing Then Exit Sub
                SaveUndo()
                Dim sWKT As String = pelritoMaths.PolyLinetoWKT(newnodes, False)
                RaiseEvent eAcceptNewGeom(sWKT)
                SetClickMode(0)
        End Select
    End Sub
    Private Function MoveLineToPoint(ByVal nodeList As List(Of pelritoMaths.dPT3d), ByVal ptPivot As pelritoMaths.dPT3d) As List(Of pelritoMaths.dPT3d)
        ' Finds the line's foot point nearest ptPivot and shifts every node by pivot minus foot,
        ' keeping Z. Example: foot (5,0), click (5,3) shifts all nodes by (0,3). The shifted nodes
        ' also replace the preview.
        Dim newlist As New List(Of pelritoMaths.dPT3d)
        Dim dChn As Double
        Dim doffsetFound As Double
        If Not pelritoMaths.CalcChainageDownLine(nodeList, ptPivot, dChn, doffsetFound) Then Return Nothing
        Dim ptLinepivot As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(nodeList, dChn, 0)
        Dim distToDrag As Double = pelritoMaths.GetDist(ptLinepivot.X, ptLinepivot.Y, ptPivot.X, ptPivot.Y)
        ' A move of zero or more than 100 units is refused with Nothing.
        If distToDrag <= 0 Or distToDrag > 100 Then MessageBox.Show("To much/little movement") : Return Nothing
        Dim dX As Double = ptPivot.X - ptLinepivot.X
        Dim dY As Double = ptPivot.Y - ptLinepivot.Y
        mEngine.AddPreviewNode(0, Nothing, True)
        For Each ptline As pelritoMaths.dPT3d In nodeList
            Dim ptnew As New pelritoMaths.dPT3d(ptline.X + dX, ptline.Y + dY, ptline.Z)
            newlist.Add(ptnew)
            mEngine.AddPreviewNode(1, ptnew, True)
        Next
        Return newlist
    End Function
    Private Function DecideDirecrion(ByVal f As pelritoDataEngine.pelritoFeature, ByVal dOffset As Double, ByVal dptPicked As pelritoMaths.dPT3d) As Double
        ' Returns dOffset with its sign flipped when the picked point lies on the negative side of
        ' the line. Example: offset 2 and a click on the negative side give -2. Returns 0 when no
        ' chainage can be found.
        Dim oriDist As Double = 0
        Dim iChn As Double = 0
        If Not pelritoMaths.CalcChainageDownLine(f.NodeList, dptPicked, iChn, oriDist) Then Return 0
        If oriDist < 0 Then dOffset *= -1
        Return dOffset
    End Function
    Private Sub SaveRapidCollectionPoint(ByVal x As Double, ByVal y As Double)
        Dim dPT As New pelritoMaths.dPT3d(x, y, 0)
        Dim sWKT As String = pelritoMaths.PTtoWKT(dPT)
        Dim sClassList As String = pelritoUtils.GetConfigSetting("SCHEMA")
        ' Uses the first "+"-separated entry of the SCHEMA setting as the class of the new point.
        Dim sClass As String = pelritoUtils.getCSVField(0, sClassList, "+")
        RaiseEvent eStoreConstructionLine(sWKT, "", sClass)
    End Sub

    Private Sub ProcessCustomWMS(ByVal sWMSApp As String, ByVal sArg As String, ByVal iMapLevel As Integer)
        Dim sWMSFolder As String = pelritoUtils.GetMyMappingMobileFolder()
        If Not System.IO.Directory.Exists(sWMSFolder) Then Exit Sub
        ' Each .TXT file in the mapping root names a custom layer. One whose name occurs in the
        ' LEVELn entry for the current zoom starts the helper with the layer name added; this
        ' match is case-sensitive, unlike OverlayOn.
        Dim stxtFiles() As String = System.IO.Directory.GetFiles(sWMSFolder, "*.TXT")
        If stxtFiles.Length < 1 Then Exit Sub
        Dim sOLFile As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt"
        Dim sActiveOverlays As String = pelritoUtils.GetSetting("LEVEL" & iMapLevel.ToString, sOLFile)
        For Each s As String In stxtFiles
            Dim sLayer As String = System.IO.Path.GetFileNameWithoutExtension(s)
            If sActiveOverlays.Contains(sLayer) Then
                pelritoUtils.StartNewApp(sWMSApp, sArg & "," & sLayer, True, False, False)
            End If
        Next
    End Sub
    Public Sub InitiateWMScalls(ByVal bJustCurrent As Boolean)
        ' Centre and zoom are read before the active check. With bJustCurrent, nothing happens
        ' unless LIVEMOBILEWMS is on.
        Dim sCentreZoom As String = mEngine.GetCentre()
        ' The helper gets the engine level minus one, while ProcessCustomWMS gets the level
        ' itself. Example: level 4 passes ",3" to the helper and reads key LEVEL4.
        Dim iZoom As Integer = mEngine.GetZoomLevel() - 1
        If bJustCurrent And Not _bWMSActive Then Exit Sub

        Dim sApp As String = pelritoUtils.getAppPath() & "\pelritoWMS.exe"
        If Not System.IO.File.Exists(sApp) Then Exit Sub
        Dim sArg As String = pelritoUtils.getCSVField(0, sCentreZoom, ",") & "," & pelritoUtils.getCSVField(1, sCentreZoom, ",")
        If bJustCurrent Then sArg &= "," & iZoom.ToString
        ' Starts polling for WMSRedraw.TXT, which timerCheckWMS_Tick acts on. The timer is never
        ' switched off again here.
        timerCheckWMS.Enabled = True

        pelritoUtils.StartNewApp(sApp, sArg, True, False, False)

        ProcessCustomWMS(sApp, sArg, mEngine.GetZoomLevel())

    End Sub
    Private Sub mEngine_Progress(ByVal sMsg As String)
        ' ANNOFOUND shows the annotation toggle beside the scale bar. Finished drags and zooms
        ' request fresh WMS tiles for the new view.
        If sMsg = "ANNOFOUND" Then
            panelAnnoOn.Top = 0
            panelAnnoOn.Left = picScaleBar.Left + picScaleBar.Width
            panelAnnoOn.Height = picScaleBar.Height
            panelAnnoOn.Visible = True
        ElseIf sMsg = "DRAG COMPLETE" Or sMsg = "ZOOM COMPLETE" Then
            InitiateWMScalls(True)
        End If
    End Sub
    Public Sub SaveMapLocation()
        ' Saved as "X,Y,zoom", the form InitMapStuff passes back to Zoom. A centre string with
        ' "0.000,0.000" is not saved.
        Dim sLast As String = mEngine.GetCentre() & "," & mEngine.GetZoomLevel()
        If sLast.Contains("0.000,0.000") Then Exit Sub
        pelritoUtils.SetConfigSetting("LASTMAPZOOM", sLast)
    End Sub
    Private Sub InitMapStuff()
        'Initialise Map
        RemoveHandler mEngine.Refresh, AddressOf mEngine_RefreshRequest
        ' Each handler is removed before it is added, so repeated Activate calls leave one handler
        ' per event.
        AddHandler mEngine.Refresh, AddressOf mEngine_RefreshRequest
        RemoveHandler mEngine.ExpandMenu, AddressOf mEngine_ExpandMenu
        AddHandler mEngine.ExpandMenu, AddressOf mEngine_ExpandMenu
        RemoveHandler mEngine.eMapClick, AddressOf mEngine_MapClick
        AddHandler mEngine.eMapClick, AddressOf mEngine_MapClick
        RemoveHandler mEngine.eMapScaleUpdate, AddressOf mEngine_MapScaleUpdate
        AddHandler mEngine.eMapScaleUpdate, AddressOf mEngine_MapScaleUpdate
        RemoveHandler mEngine.eLockScreen, AddressOf mEngine_LockScreen
        AddHandler mEngine.eLockScreen, AddressOf mEngine_LockScreen
        RemoveHandler mEngine.eProgress, AddressOf mEngine_Progress
        AddHandler mEngine.eProgress, AddressOf mEngine_Progress
        Dim sRoot As String = pelritoUtils.GetMyMappingMobileFolder()
        mEngine.SetDataRoot(sRoot)
        Dim sLastCentre As String = pelritoUtils.GetConfigSetting("LASTMAPZOOM")
        ' A saved view at 0,0 counts as none. The next fallback is LASTEN, then a fixed
        ' coordinate, each with ",4" as zoom level.
        If sLastCentre.Contains("0.000,0.000") Then sLastCentre = ""
        If sLastCentre = "" Then 'First time use
            sLastCentre = pelritoUtils.GetConfigSetting("LASTEN")
            If sLastCentre = "" Then sLastCentre = "366000,343000" 'set to camberley
            sLastCentre &= ",4"
        End If
        mEngine.Zoom(sLastCentre)
        LoadZoomBarImage()
        picCanvas.Dock = DockStyle.Fill
        ' On a portrait screen the control is set to its non-full size. ToggleFullScreen does
        ' nothing on a PC.
        If Not pelritoUtils.isLandscape Then ToggleFullScreen(0, False)

        If _bFirstTime Then 'Thought that this might help KPM_MASTER loading
            _bFirstTime = False
            ' One-time setup: enable the engine, collapse the zoom bar, enlarge the indicators on
            ' a PC, load their images and read the config flags.
            mEngine.bEnable = True
            ExpandZoomBar(False)
            If pelritoUtils.isPC Then
                picScaleBar.Width = 90
                picScaleBar.Height = 48
                picGPSAcc.Width = 90
                picGPSAcc.Height = 48
                picGPSAcc.Left = Me.Width - picGPSAcc.Width
            End If
            Dim sScaleBarFile As String = pelritoUtils.GetMyMobileResourcesFile("Scalebar.png")
            If System.IO.File.Exists(sScaleBarFile) Then
                picScaleBar.Image = New System.Drawing.Bitmap(sScaleBarFile.Replace("\", "/"))
                picScaleBar.Visible = True
            End If
            sScaleBarFile = pelritoUtils.GetMyMobileResourcesFile("GPSacc.png")
            If System.IO.File.Exists(sScaleBarFile) Then
                picGPSAcc.Image = New System.Drawing.Bitmap(sScaleBarFile.Replace("\", "/"))
                picGPSAcc.Visible = True
            End If

            mEngine.setParentApp(True)
            ' Any LASERMODE containing "Audit" starts in audit mode, with its toggle panel beside
            ' the scale bar.
            If pelritoUtils.GetConfigSetting("LASERMODE").Contains("Audit") Then
                panelLaserAudit.Top = picScaleBar.Top
                panelLaserAudit.Left = picScaleBar.Left + picScaleBar.Width
                panelLaserAudit.Height = picScaleBar.Height
                panelLaserAudit.Visible = True
                _bLaserAuditingConfirmed = True
            End If
            ' These flags match the exact strings "True" or "False". Any other value leaves the
            ' default.
            If pelritoUtils.GetConfigSetting("DISABLEDBLCLICK") = "True" Then _bAllowDoubleClick = False
            If pelritoUtils.GetConfigSetting("SPEEDSENSITIVE") = "False" Then _bSpeedSensitive = False
            If pelritoUtils.GetConfigSetting("DYNOLENGTH") = "True" Then lblDynoDist.Visible = True
            If pelritoUtils.GetConfigSetting("RECORDNODES") = "True" Then _bRecordConstructionNodes = True
            If pelritoUtils.GetConfigSetting("PREVENTMANUALNODES") = "True" Then _bPreventManualLinearNodes = True
            If pelritoUtils.GetConfigSetting("IGNOREGPSWHENCENTRINGOFF") = "True" Then _bIgnoreGPSWhenCentringOFF = True
            ' Also decides _bWMSActive, so it has to run before the first drag or zoom can start
            ' WMS.
            ResetMasterMapStyle()

            PanelBirds.Top = picScaleBar.Top
            PanelBirds.Left = picScaleBar.Left + picScaleBar.Width
            PanelBirds.Height = picScaleBar.Height
            If pelritoUtils.isPC Then AddHandler lblAnnoOn.Click, AddressOf panelAnnoOn_Click
            FullMapRedraw()
        End If
    End Sub
    Private Sub picCanvas_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picCanvas.Resize
        ' Keeps the engine's drawing size equal to the canvas, which fills the control.
        Dim ww As Integer = picCanvas.Width
        Dim hh As Integer = picCanvas.Height
        mEngine.Resize(ww, hh)
    End Sub
    Private Sub SetScreenOrientation(ByVal bLandscape As Boolean)
        ' Landscape turns the screen only when it is at Angle0, so other rotations are kept.
        ' Portrait forces Angle0.
        If bLandscape Then
            If Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle0 Then
                Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle90
            End If
        Else    'Portrait
            If Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation <> Microsoft.WindowsCE.Forms.ScreenOrientation.Angle0 Then
                Microsoft.WindowsCE.Forms.SystemSettings.ScreenOrientation = Microsoft.WindowsCE.Forms.ScreenOrientation.Angle0
            End If
        End If
    End Sub
    Private Sub ToggleFullScreen(ByVal iMode As Integer, ByVal bLandscape As Boolean)
        ' Does nothing on a PC. -1 toggles according to the current Dock. Parent must be a Form,
        ' or the CType casts fail.
        If pelritoUtils.isPC Then Exit Sub
        If iMode = -1 Then
            If Dock = DockStyle.Fill Then iMode = 0 Else iMode = 1
        End If

        If Not pelritoUtils.isPC Then SetScreenOrientation(bLandscape)

        If iMode = 1 Then
            CType(Me.Parent, Form).WindowState = FormWindowState.Maximized
            Me.Dock = DockStyle.Fill
        Else
            ' Small mode fills the parent's width and leaves 92 scaled pixels at the bottom.
            CType(Me.Parent, Form).WindowState = FormWindowState.Normal
            Me.Dock = DockStyle.None
            Me.Top = 0
            Me.Left = 0
            Me.Height = Me.Parent.Height - pelritoUtils.pixels(92)
            Me.Width = Me.Parent.Width
        End If
        FullMapRedraw()
    End Sub
    Private Sub ExpandZoomBar(ByVal bMax As Boolean)
        ' Expanded, the bar sits at the top-left, 480 by 72 scaled pixels, and the collapse timer
        ' restarts. Collapsed, it is hidden, parked partly off-screen and the timer stops.
        If bMax Then
            picZoomBar.Top = 0
            picZoomBar.Left = 0
            picZoomBar.Height = pelritoUtils.pixels(72)
            picZoomBar.Width = pelritoUtils.pixels(480)
            picZoomBar.Visible = True
            picZoomBar.BringToFront()
            iCollapse = 0
            TimerCollapse.Enabled = True
        Else
            picZoomBar.Visible = False
            picZoomBar.Top = pelritoUtils.pixels(-72)
            picZoomBar.Left = pelritoUtils.pixels(160)
            picZoomBar.Height = pelritoUtils.pixels(105)
            picZoomBar.Width = pelritoUtils.pixels(145)
            TimerCollapse.Enabled = False
        End If
    End Sub
    Private Sub picZoomBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picZoomBar.MouseDown
        ' A bar narrower than 200 scaled pixels is treated as collapsed, so a press only expands
        ' it.
        If picZoomBar.Width < pelritoUtils.pixels(200) Then
            ExpandZoomBar(True)
            Exit Sub
        End If

        ' Six buttons, each 80 scaled pixels wide. Example: x=170 at scale 1 gives Floor(2.125)=2,
        ' total extents; presses beyond the sixth button do nothing.
        Dim iHit As Integer = CInt(Math.Floor(e.X / pelritoUtils.pixels(80)))
        Select Case iHit
            Case 0 'Out
                iCollapse = 0
                mEngine.Zoom("OUT")
            Case 1 'In
                iCollapse = 0
                mEngine.Zoom("IN")
            Case 2 'total
                mEngine.ZoomTotalExtents()
                ExpandZoomBar(False)
            Case 3 'Lock
                mEngine.SetAutoCentre(True)
                ExpandZoomBar(False)
            Case 4  'FullScreen
                ExpandZoomBar(False)
                RaiseEvent eFullScreenRequest()
            Case 5  'Open Layers Menu
                ExpandZoomBar(False)
                RaiseEvent eOverlayManager(mEngine.GetZoomLevel())
                mEngine.FullRedraw()
            Case Else
                Exit Sub
        End Select
    End Sub
    Private Function BestDistanceDescription(ByVal r As Double) As String
        ' Examples: 7500 gives "8Km", 2340 gives "2.3Km", 120.4 gives "120m" and 12.34 gives
        ' "12.3m". Exactly 5000 falls to the second rule and gives "5.0Km".
        If r > 5000 Then Return (r / 1000).ToString("0") & "Km"
        If r > 1000 Then Return (r / 1000).ToString("0.0") & "Km"
        If r > 50 Then Return r.ToString("0") & "m"
        Return r.ToString("0.0") & "m"
    End Function
    Private Sub RecordIfMovedSinceLastRecord(ByVal ptGPS As pelritoMaths.dPT3d)
        ' The static start is (0,0), so the first fix away from the origin is recorded. Later
        ' fixes are recorded only after moving more than _dAutoRecordDist from the last recorded
        ' one.
        Static ptLastGPS As New pelritoMaths.dPT3d(0, 0, 0)
        If pelritoMaths.GetDist(ptLastGPS.X, ptLastGPS.Y, ptGPS.X, ptGPS.Y) > _dAutoRecordDist Then
            ptLastGPS = ptGPS 'Static
            mEngine.AddPreviewNode(1, ptGPS, True)
            StoreConstructionNode(ptGPS)
        End If
    End Sub
    Public Sub SetJobFeatureList(ByVal flist As List(Of pelritoDataEngine.pelritoFeature))
        mEngine.SetJobFeatureList(flist)
    End Sub
    Public Sub SetOffsetValue(ByVal dOffset As Double, ByVal bDoDoubleOffsetNow As Boolean)
        ' Only stores the distance for mode 120, unless bDoDoubleOffsetNow. Then the selected line
        ' gets offset copies on both sides, after an undo copy.
        _dNewLineOffset = dOffset
        If bDoDoubleOffsetNow Then
            If Not RememberCurrentlySelectedLine() Then Exit Sub
            SaveUndo()
            Dim oNewFeature As New List(Of pelritoMaths.dPT3d)
            If pelritoMaths.ApplyOffset(_featureSelectedLine.NodeList, _dNewLineOffset, oNewFeature) Then
                Dim sWKT As String = pelritoMaths.PolyLinetoWKT(oNewFeature, False)
                RaiseEvent eStoreConstructionLine(sWKT, "", _featureSelectedLine.sCLASS)
            End If
            pelritoUtils.pauseForSecs(1)
            oNewFeature.Clear()
            If pelritoMaths.ApplyOffset(_featureSelectedLine.NodeList, -1 * _dNewLineOffset, oNewFeature) Then
                Dim sWKT As String = pelritoMaths.PolyLinetoWKT(oNewFeature, False)
                RaiseEvent eStoreConstructionLine(sWKT, "", _featureSelectedLine.sCLASS)
            End If
        End If
    End Sub
    Public Sub SetClickMode(ByVal iMode As Integer)
        _iClickMode = iMode
        ' Modes 0 and 11 clear the preview point. Entering 110, 120 and 140 captures the current
        ' selection, and 130 opens the two-distance form; modes without a case, such as 10, 12,
        ' 101 and 132, only set the mode.
        If _iClickMode = 11 Or _iClickMode = 0 Then mEngine.SetPreviewPoint(Nothing) 'clearpreview
        Select Case iMode
            Case 0
            Case 40 'start Abandon
                mEngine.ShowMessage("Select Pipe To Abandon")
            Case 41
                mEngine.ShowMessage("Select Abandonment Start")
            Case 42
                mEngine.ShowMessage("Select Abandonment End")
            Case 50
                mEngine.ShowMessage("Select Offset Feature")
            Case 51
                mEngine.ShowMessage("Select Extend Feature")
            Case 60
                mEngine.ShowMessage("Select Offset Feature for node")
            Case 61
                mEngine.ShowMessage("Select Extend Feature for node")
            Case 70
                mEngine.ShowMessage("Select Segments")
                mEngine.AddPreviewNode(0, Nothing, False) 'clear preview
            Case 80
                mEngine.ShowMessage("Select background feature")
            Case 90
                mEngine.ShowMessage("Select Connection Point")
            Case 100
                mEngine.ShowMessage("Rapid Collection Mode")
            Case 110
                mEngine.ShowMessage("Select split line")
                RememberCurrentlySelectedArea()
            Case 120
                mEngine.ShowMessage("Select offset side")
                RememberCurrentlySelectedLine()
            Case 130
                mEngine.ShowMessage("Select Point 1")
                Show2DistForm()
            Case 131
                mEngine.ShowMessage("Select Point 2")
            Case 140
                mEngine.ShowMessage("Select pivot point")
                RememberCurrentlySelectedLine()
        End Select
    End Sub
    Private Sub Show2DistForm()
        ' The form is made once, with one handler, and reset every time the circle workflow
        ' starts.
        If _frm2Dist Is Nothing Then
            _frm2Dist = New frm2Dist()
            AddHandler _frm2Dist.eRequest, AddressOf e2DistRequest
        End If
        _frm2Dist.myReset()
        If Not _frm2Dist.Visible Then _frm2Dist.Show()
    End Sub
    Public Sub Activate()
        ' Safe to call again: handlers are re-attached, the view is restored and the one-time
        ' setup is skipped.
        InitMapStuff()
    End Sub

    Public Sub ZoomToOverlay(ByVal sZoomToOverlay As String)
        ' Auto-centring is switched off first, so the next GPS fix does not pull the view away
        ' from the overlay.
        mEngine.SetAutoCentre(False)
        mEngine.Zoom(sZoomToOverlay)
    End Sub

    'GPS Stuff
    Private Sub SetGPSAccLabel(ByVal dAcc As Double, ByVal iSat As Integer, ByVal iFix As Integer)
        ' Accuracy text examples: 0.45 gives "45cm", 3.21 gives "3.2m" and 15 gives "15m".
        Dim sAcc As String
        If dAcc < 1 Then
            sAcc = (dAcc * 100).ToString("0") & "cm"
        ElseIf dAcc < 10 Then
            sAcc = dAcc.ToString("0.0") & "m"
        Else
            sAcc = dAcc.ToString("0") & "m"
        End If


        ' Draws straight onto picGPSAcc through CreateGraphics rather than in a Paint handler.
        Dim g As System.Drawing.Graphics = picGPSAcc.CreateGraphics()
        Dim rect1 As New System.Drawing.Rectangle(pelritoUtils.pixels(28), pelritoUtils.pixels(2), pelritoUtils.pixels(60), pelritoUtils.pixels(26))
        g.FillRectangle(New SolidBrush(Color.Black), rect1)
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        g.DrawString(sAcc, New System.Drawing.Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular), New SolidBrush(Color.White), rect1, sf)

        If iSat > 8 Then iSat = 8
        ' 6 pixels per satellite, capped at 8. Example: 5 satellites draw 30 pixels (green when
        ' fix > 1, else yellow) and blank the other 18.
        Dim iSatWidth As Integer = 6 * iSat
        If iSat > 0 Then
            Dim c As Color = Color.Yellow
            If iFix > 1 Then c = Color.Green
            Dim rect2 As New System.Drawing.Rectangle(pelritoUtils.pixels(34), pelritoUtils.pixels(34), pelritoUtils.pixels(iSatWidth), pelritoUtils.pixels(4))
            g.FillRectangle(New SolidBrush(c), rect2)
        End If
        If iSat < 8 Then
            Dim rect2 As New System.Drawing.Rectangle(pelritoUtils.pixels(34 + iSatWidth), pelritoUtils.pixels(34), pelritoUtils.pixels(48 - iSatWidth), pelritoUtils.pixels(4))
            g.FillRectangle(New SolidBrush(Color.Black), rect2)
        End If
        Dim cEllipse As Color = Color.White
        ' The dot shows auto-centring: white when on, red when off.
        If Not mEngine.GetAutoCentre Then cEllipse = Color.Red
        Dim rect3 As New System.Drawing.Rectangle(pelritoUtils.pixels(5), pelritoUtils.pixels(18), pelritoUtils.pixels(12), pelritoUtils.pixels(12))
        g.FillEllipse(New SolidBrush(cEllipse), rect3)
        g.Dispose()
    End Sub
    Private Sub mEngine_MapScaleUpdate(ByVal sScale As String)
        _sMapScale = sScale
        picScaleBar.Refresh()
    End Sub
    Private Sub mEngine_LockScreen()
        RaiseEvent eProgress("LOCK")
    End Sub
    Public Sub SetGPS(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal dBrg As Double, ByVal dAcc As Double, ByVal iSat As Integer, ByVal dSpeed As Double, ByVal iFix As Integer)
        'Set the position accuracy box
        Dim bAllowGPSToShow As Boolean = True
        Dim g As System.Drawing.Graphics = picCanvas.CreateGraphics()
        If _bIgnoreGPSWhenCentringOFF Then If Not mEngine.GetAutoCentre Then bAllowGPSToShow = False

        SetGPSAccLabel(dAcc, iSat, iFix)
        If dBrg > 0 Then _LastBrg = dBrg
        ' Accuracy above 900 updates only the label and bearing. Navigation, pending captures and
        ' speed zoom wait for a usable fix.
        If dAcc > 900 Then g.Dispose() : Exit Sub
        If bAllowGPSToShow Then mEngine.DrawGPS(g, dX, dY, dAcc, dBrg, iSat)
        If panelNavigate.Visible Then
            If _iNavigateMode = 1 And Not _NavigatePoint Is Nothing Then
                CalcNavigateToPointInstructions(dX, dY, dZ)
            ElseIf _iNavigateMode = 2 And Not _NavigateFeature Is Nothing Then
                CalcNavigateToFeatureInstructions(dX, dY)
            ElseIf (_iNavigateMode = 3 Or _iNavigateMode = 4 Or _iNavigateMode = 5 Or _iNavigateMode = 6 Or _iNavigateMode = 7) And Not _NavigateFeature Is Nothing Then
                CalcNavigateToGolfInstructions(dX, dY, dZ)
                ' Modes 6 and 7 set a preview line in their calculator, so the position is drawn
                ' again on top.
                If _iNavigateMode = 6 Or _iNavigateMode = 7 Then mEngine.DrawGPS(g, dX, dY, dAcc, dBrg, iSat)
            End If
            picNav.Refresh()
        End If
        g.Dispose()
        If _iNextGPSMode > 0 Then
            If _iNextGPSMode = 11 Then 'return next gps
                _iNextGPSMode = 0
                ' HandleLaserOffset changes dX, dY and dZ by reference, so the preview point and
                ' post-processing point are the laser target, unless audit mode or no pending
                ' reading.
                If _LaserObs.bProcessOnNextGPS Then HandleLaserOffset(dX, dY, dZ)
                mEngine.SetPreviewPoint(New pelritoMaths.dPT3d(dX, dY, dZ))
                RaiseEvent eCapturePointForPostPro(dX, dY, dZ)
                _sPreviewQA = dAcc.ToString("0.000")
            ElseIf _iNextGPSMode = 12 Then 'return next gps and add node
                _iNextGPSMode = 0
                ' With auto-recording set up, a single capture in mode 12 moves on to continuous
                ' recording in mode 13.
                If _dAutoRecordDist < 9999 Then _iNextGPSMode = 13
                If _LaserObs.bProcessOnNextGPS Then HandleLaserOffset(dX, dY, dZ)
                mEngine.AddPreviewNode(1, New pelritoMaths.dPT3d(dX, dY, dZ), True)
                StoreConstructionNode(New pelritoMaths.dPT3d(dX, dY, dZ))
                RaiseEvent eCapturePointForPostPro(dX, dY, dZ)
                _sPreviewQA = dAcc.ToString("0.000")
            ElseIf _iNextGPSMode = 13 Then 'recordif moved since last taken
                RecordIfMovedSinceLastRecord(New pelritoMaths.dPT3d(dX, dY, dZ))
            ElseIf _iNextGPSMode = 21 Then
                If _LaserObs.bProcessOnNextGPS Then HandleLaserOffset(dX, dY, dZ)
                _iNextGPSMode = 0
                mEngine.SetPreviewPoint(New pelritoMaths.dPT3d(dX, dY, dZ))
                _sPreviewQA = dAcc.ToString("0.000")
                RaiseEvent eCapturePointForPostPro(dX, dY, dZ)       'New Edit Live cp
                RaiseEvent eAcceptNewGPS()   'show edit attributes
            End If
        End If

        ' Example: faster than 5 while at zoom level 2 or below (4 on controls under 350 wide) and
        ' auto-centred, the level is saved and the map zooms to 6 at the fix. Below 2 the saved
        ' level is restored once. Speed -1 skips this.
        If dSpeed >= 0 And _bSpeedSensitive And bAllowGPSToShow Then
            'Do speed dependant zoom stuff here
            Dim iSpeedZoom As Integer = 2 'level 2 of 5
            If Me.Width < 350 Then iSpeedZoom = 4
            If dSpeed > 5 AndAlso mEngine.GetZoomLevel() <= iSpeedZoom AndAlso mEngine.GetAutoCentre Then
                _iOriginalZoom = mEngine.GetZoomLevel()
                Dim sZoomto As String = dX.ToString("0.000") & "," & dY.ToString("0.000") & ",6"
                mEngine.Zoom(sZoomto)
            ElseIf dSpeed < 2 And _iOriginalZoom >= 0 Then
                Dim sZoomto As String = dX.ToString("0.000") & "," & dY.ToString("0.000") & "," & _iOriginalZoom
                mEngine.Zoom(sZoomto)
                _iOriginalZoom = -1
            End If
        End If
    End Sub
    Public Function isWaitingForNextGPS() As Boolean
        If _iNextGPSMode = 21 Then Return True
        Return False
    End Function
    Private Sub StoreConstructionLaserLine(ByVal p1 As pelritoMaths.dPT3d, ByVal p2 As pelritoMaths.dPT3d, ByVal sConstructionJSN As String, ByVal sLaserType As String)
        ' Two-point line from p1 to p2, raised with the laser type as class name.
        Dim lLine As New List(Of pelritoMaths.dPT3d)
        lLine.Add(p1)
        lLine.Add(p2)
        Dim sWKT As String = pelritoMaths.PolyLinetoWKT(lLine, False)
        RaiseEvent eStoreConstructionLine(sWKT, sConstructionJSN, sLaserType)
    End Sub

    Public Function ReverseLaserObs() As Boolean
        ' Flips the sign of the stored slope distance. The return value tells whether a reading is
        ' still waiting.
        _LaserObs.SD *= -1
        If _LaserObs.bNewObs Then Return True
        Return False
    End Function
    Public Function SetFixedOccupiedLocation(ByVal sGEOM As String) As Boolean
        ' "?" only asks whether a fixed position is set, without changing it.
        If sGEOM <> "?" Then _sFixedOccLocation = sGEOM
        If _sFixedOccLocation <> "" Then Return True
        Return False
    End Function
    Public Sub HandleLaserOffset(ByRef dX As Double, ByRef dY As Double, ByRef dZ As Double)
        Dim bProcessing As Boolean = True
        If _bLaserAuditingConfirmed Then bProcessing = False

        Dim dX0 As Double = 0
        Dim dY0 As Double = 0
        Dim dZ0 As Double

        ' A fixed occupied position replaces the GPS position even when no reading is pending,
        ' since this runs before the bNewObs check.
        If _sFixedOccLocation <> "" Then
            Dim ptFixedOccupied As New pelritoMaths.dPT3d(pelritoMaths.WKTtoPT(_sFixedOccLocation))
            dX = ptFixedOccupied.X
            dY = ptFixedOccupied.Y
            dZ = ptFixedOccupied.Z
        End If
        If Not _LaserObs.bNewObs Then Exit Sub
        _LaserObs.bNewObs = False
        _LaserObs.bProcessOnNextGPS = False

        ' Va is measured from vertical, so the horizontal distance is SD·sin(Va). Example: SD 10
        ' at 60° gives 8.66; at 90° the full 10.
        Dim dRedX As Double = _LaserObs.SD * Math.Sin(_LaserObs.Va)
        'dX & dY = Offset
        pelritoMaths.BrgDistCalc2D(dX, dY, _LaserObs.Ha, dRedX, dX0, dY0)
        dZ0 = dZ

        'promote result to globals
        Dim sLaserType As String = "Laser"
        If _bLaserAuditingConfirmed Then sLaserType = "LaserAudit"
        ' The line from instrument to target is stored in both modes. Only outside audit mode does
        ' the caller's position become the target, with Z unchanged.
        StoreConstructionLaserLine(New pelritoMaths.dPT3d(dX, dY, dZ), New pelritoMaths.dPT3d(dX0, dY0, dZ0), "", sLaserType)

        If bProcessing Then
            dX = dX0
            dY = dY0
            dZ = dZ0
        End If
    End Sub
    Public Sub ZoomToPoint(ByVal pt As pelritoMaths.dPT3d, ByVal bResetZoomLevel As Boolean, ByVal bTurnCentringOff As Boolean)
        ' Sends "X,Y" to three decimals, with ",4" added to also set zoom level 4.
        Dim sZoomTo As String = pt.X.ToString("0.000") & "," & pt.Y.ToString("0.000")
        If bResetZoomLevel Then sZoomTo &= ",4"
        If bTurnCentringOff Then mEngine.SetAutoCentre(False)
        mEngine.Zoom(sZoomTo)

    End Sub

    'Navigating Stuff

    Private Sub ShowNavigatePanel()
        ' On a PC the panel becomes a grey square, a quarter of the control height, in the
        ' bottom-right corner. Click mode 101 then turns map clicks into simulated fixes.
        panelNavigate.Visible = True
        If pelritoUtils.isPC Then
            panelNavigate.BackColor = Color.Gray
            panelNavigate.Height = Me.Height / 4
            panelNavigate.Width = panelNavigate.Height
            panelNavigate.Top = Me.Height - panelNavigate.Height
            panelNavigate.Left = Me.Width - panelNavigate.Width
        End If
        panelNavigate.BringToFront()
        SetClickMode(101)
    End Sub
    Private Sub SetuNavPanel(ByVal bNormal As Boolean)
        ' Normal shows the arrow picture with the label under it. Otherwise the picture is hidden
        ' and the label takes the panel for multi-line readouts. Fixed orientation then moves the
        ' label below the picture either way.
        If bNormal Then
            picNav.Visible = True
            lblNavInstruction.Top = picNav.Top + picNav.Height + pelritoUtils.pixels(6)
        Else
            picNav.Visible = False
            lblNavInstruction.Top = picNav.Top
            lblNavInstruction.Height = panelNavigate.Height
            lblNavInstruction.Font = New System.Drawing.Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular)
        End If
        If _FixedOrient Then
            lblNavInstruction.Top = picNav.Top + picNav.Height - pelritoUtils.pixels(4)
            lblNavInstruction.Height = panelNavigate.Height - lblNavInstruction.Top
            lblNavInstruction.Font = New System.Drawing.Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular)
        End If
    End Sub
    Public Sub SetNavigationPoint(ByVal pt As pelritoMaths.dPT3d)
        If pelritoUtils.GetConfigSetting("FIXEDORIENTNAV") = "True" Then
            _FixedOrient = True
        Else
            _FixedOrient = False
        End If
        ' FIXEDORIENTNAV is re-read for each new point, so the readout style follows the current
        ' setting.
        _iNavigateMode = 1 'navigate to point
        SetuNavPanel(True)
        _NavigateFeature = Nothing
        _NavigatePoint = pt
        ShowNavigatePanel()
        Dim ptLast As pelritoMaths.dPT = mEngine.GetLastGPS()
        ' With no fix yet (0,0), the map zooms to the target at level 4 with centring off.
        ' Otherwise it frames both the last fix and the target.
        If ptLast.X = 0 And ptLast.Y = 0 Then
            ZoomToPoint(pt, True, True)
        Else
            mEngine.ZoomWindow(ptLast, New pelritoMaths.dPT(pt.X, pt.Y))
        End If
    End Sub
    Public Sub SetNavigationFeature(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal iFeatureMode As Integer)
        If pelritoUtils.GetConfigSetting("3DNav") = "True" Then
            _b3dNav = True
        Else
            _b3dNav = False
        End If
        _NavigatePoint = Nothing
        _NavigateFeature = pts 'NavigateTo
        _iNavigateMode = iFeatureMode '2 = CCL
        SetuNavPanel(True)
        ShowNavigatePanel()
        ' Modes 3 to 7 show text only, so the arrow picture is hidden.
        If _iNavigateMode = 3 Or _iNavigateMode = 4 Or _iNavigateMode = 5 Or _iNavigateMode = 6 Or _iNavigateMode = 7 Then
            SetuNavPanel(False)
        End If
    End Sub
    Public Sub SetNavigationFeatureEX(ByVal ptsFOGBOG As List(Of pelritoMaths.dPT3d), ByVal ptsGreen As List(Of pelritoMaths.dPT3d), ByVal iFeatureMode As Integer)
        If pelritoUtils.GetConfigSetting("3DNav") = "True" Then
            _b3dNav = True
        Else
            _b3dNav = False
        End If
        _NavigatePoint = Nothing
        _NavigateFeature = ptsFOGBOG 'NavigateTo
        _NavigateGreen = ptsGreen
        _iNavigateMode = iFeatureMode '2 = CCL
        SetuNavPanel(True)
        ShowNavigatePanel()
        ' In this variant only mode 6 hides the arrow picture.
        If _iNavigateMode = 6 Then
            SetuNavPanel(False)
        End If
    End Sub
    Private Sub CanelNavigateMode()
        ' Clears the target and hides the panel. SetClickMode(0) ends the simulated-fix mode 101
        ' started by ShowNavigatePanel.
        _iNavigateMode = 0
        _NavigateFeature = Nothing
        _NavigatePoint = Nothing
        panelNavigate.Visible = False
        SetClickMode(0) '(removes a dead thumbtack)
    End Sub
    Private Sub picNav_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picNav.Click
        CanelNavigateMode()
    End Sub
    Public Sub SaveNavInstruction()
        ' Mode 0 deletes the Nav, Bot, Fog and FogR cache files.
        If _iNavigateMode = 0 Then
            pelritoUtils.DeleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\NavInstruction.TXT")
            pelritoUtils.DeleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\BotInstruction.TXT")
            pelritoUtils.DeleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogInstruction.TXT")
            pelritoUtils.DeleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogRInstruction.TXT")
        Else
            Dim sMsg As String = lblNavInstruction.Text
            'BoT:\r\n0.00y (Fog-0.12y)\r\nFoG:\r\n0.00y (Fog+0.23y)\r\nBoG:\r\n0.00y (Fog-0.58y)\r\nEdge:\r\n-0.12 (-0.12 x)
            If _iNavigateMode = 1 Or _iNavigateMode = 2 Then
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\NavInstruction.TXT", sMsg)
            ElseIf _iNavigateMode = 3 Or _iNavigateMode = 4 Or _iNavigateMode = 5 Then
                ' The label's new lines become commas and its headers are removed, so values land
                ' on odd fields. Example: "BoT:\nA\nFoG:\nB" becomes ",A,,B", so field 1 is A and
                ' field 3 is B.
                sMsg = sMsg.Replace(Environment.NewLine, ",").Replace("FoG:", "").Replace("FoG-L:", "").Replace("BoT:", "").Replace("FoG-R:", "")
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\BotInstruction.TXT", pelritoUtils.getCSVField(1, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogInstruction.TXT", pelritoUtils.getCSVField(3, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogRInstruction.TXT", pelritoUtils.getCSVField(5, sMsg, ","))
            ElseIf _iNavigateMode = 6 Then
                ' ",FoG,,BoG,,Edge" after the same clean-up gives fields 1, 3 and 5.
                sMsg = sMsg.Replace(Environment.NewLine, ",").Replace("FoG:", "").Replace("BoG:", "").Replace("Edge:", "")
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogInstruction.TXT", pelritoUtils.getCSVField(1, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\BogInstruction.TXT", pelritoUtils.getCSVField(3, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\EdgeInstruction.TXT", pelritoUtils.getCSVField(5, sMsg, ","))
            ElseIf _iNavigateMode = 7 Then
                ' Mode 7 lines are "FoG:v", "FL:v", "FR:v", "BoT:v", so after clean-up fields 0 to
                ' 3 hold the values in that order.
                sMsg = sMsg.Replace(Environment.NewLine, ",").Replace("BoT:", "").Replace("FoG:", "").Replace("FL:", "").Replace("FR:", "")
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogCInstruction.TXT", pelritoUtils.getCSVField(0, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogLInstruction.TXT", pelritoUtils.getCSVField(1, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\FogRInstruction.TXT", pelritoUtils.getCSVField(2, sMsg, ","))
                pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\BotInstruction.TXT", pelritoUtils.getCSVField(3, sMsg, ","))
            End If
        End If
    End Sub
    Public Sub RotateArrow(ByRef nList As Point(), ByVal brg As Double)
        ' Rotates each point about the origin by brg radians, rounded to whole pixels. p is a copy
        ' of the element, so the new Y uses the original X.
        Dim ss As Double = Math.Sin(brg)
        Dim cc As Double = Math.Cos(brg)
        Dim i As Integer
        Dim p As Point
        For i = 0 To nList.Length - 1
            p = nList(i)
            nList(i).X = p.X * cc - p.Y * ss
            nList(i).Y = p.Y * cc + p.X * ss
        Next
    End Sub
    Private Sub DrawFilledCircle(ByVal g As System.Drawing.Graphics, ByVal c As Color, ByVal pixPt As System.Drawing.Point, ByVal iDiamater As Integer)
        ' The position is the circle's centre, not its corner.
        g.FillEllipse(New SolidBrush(c), CInt(pixPt.X - iDiamater / 2), CInt(pixPt.Y - iDiamater / 2), iDiamater, iDiamater)
    End Sub
    ''' <summary>
    ''' An arrow turned by dArrowBrg (0 points up, the way of travel), or a bullseye on the target
    ''' with the position as a blue dot; the outer ring is the course tolerance.
    ''' </summary>
    Private Sub picNav_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As System.Drawing.Graphics = e.Graphics
        Dim cen As New System.Drawing.Point(picNav.Width \ 2, picNav.Height \ 2)
        ' Radius fits the smaller half of picNav, with a 2-pixel margin.
        Dim r As Integer = Math.Min(cen.X, cen.Y) - 2
        If _myNavigateInfo.bShowArrow Then
            ' Tip at (0,-r) points up before rotation, with a head 1.2r wide and a shaft 0.5r wide
            ' down to y=r.
            Dim ar() As Point = {New Point(0, -r), New Point(r * 0.6, -r * 0.2), New Point(r * 0.25, -r * 0.2), New Point(r * 0.25, r), _
                                 New Point(-r * 0.25, r), New Point(-r * 0.25, -r * 0.2), New Point(-r * 0.6, -r * 0.2)}
            RotateArrow(ar, _myNavigateInfo.dArrowBrg)
            For i As Integer = 0 To ar.Length - 1
                ar(i).Offset(cen.X, cen.Y)
            Next
            g.FillPolygon(New SolidBrush(Color.Red), ar)
            g.DrawPolygon(New Pen(Color.Black), ar)
        Else
            ' Rings of diameter 2r, 4r/3 and 2r/3 make the bullseye. The outer edge stands for
            ' _dCourseTol.
            DrawFilledCircle(g, Color.Red, cen, r * 2)
            DrawFilledCircle(g, Color.White, cen, r * 4 \ 3)
            DrawFilledCircle(g, Color.Red, cen, r * 2 \ 3)
            ' Example: r=40 and tolerance 5 give k=8, so deltas (2,-1) put the dot at centre +
            ' (16,8). Y is subtracted because screen Y grows downwards.
            Dim k As Double = r / _dCourseTol
            DrawFilledCircle(g, Color.Blue, New Point(cen.X + _myNavigateInfo.dptRotatedDeltas.X * k, cen.Y - _myNavigateInfo.dptRotatedDeltas.Y * k), r \ 3)
        End If
    End Sub

    Private Function GetNavDist(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double)
        ' Has no declared return type, so callers wrap the result in CDbl.
        If _b3dNav Then  'VerticalNavigation
            Return pelritoMaths.GetDist3d(x1, y1, z1, x2, y2, z2)
        End If
        Return pelritoMaths.GetDist(x1, y1, x2, y2)
    End Function

    Private Sub CalcNavigateToPointInstructions(ByVal dX As Double, ByVal dY As Double, ByVal dz As Double)
        Dim brg As Double = pelritoMaths.GetBearing(dX, dY, _NavigatePoint.X, _NavigatePoint.Y)
        Dim dist As Double = CDbl(GetNavDist(dX, dY, dz, _NavigatePoint.X, _NavigatePoint.Y, _NavigatePoint.Z))
        ' Example: 12 away with tolerance 5 shows the arrow at target bearing minus heading, so 0
        ' means straight ahead. Fixed orientation beyond 5 raises the tolerance to 500 and sets
        ' north-up.
        _dCourseTol = 5
        If _FixedOrient And dist > 5 Then _dCourseTol = 500 : _dBullsEyeOrientation = 0

        If dist > _dCourseTol Then 'turn arrow to point
            _myNavigateInfo.bShowArrow = True
            _myNavigateInfo.dArrowBrg = brg - _LastBrg
            If _FixedOrient Then
                _myNavigateInfo.dptRotatedDeltas.Y = dY - _NavigatePoint.Y
                _myNavigateInfo.dptRotatedDeltas.X = dX - _NavigatePoint.X
            End If
        Else 'centre and point bullseye to nose
            _myNavigateInfo.bShowArrow = False
            If _dBullsEyeOrientation = -1 Then _dBullsEyeOrientation = _LastBrg
            Dim ss As Double = Math.Sin(_dBullsEyeOrientation)
            Dim cc As Double = Math.Cos(_dBullsEyeOrientation)
            Dim dx2 As Double = dX - _NavigatePoint.X
            Dim dy2 As Double = dY - _NavigatePoint.Y
            ' Rotates current-minus-target by _dBullsEyeOrientation, so the dot is placed relative
            ' to that heading.
            _myNavigateInfo.dptRotatedDeltas.Y = dx2 * ss + dy2 * cc
            _myNavigateInfo.dptRotatedDeltas.X = dx2 * cc - dy2 * ss
        End If
        If Not _FixedOrient Then
            Me.lblNavInstruction.Text = BestDistanceDescription(dist) & " to go"
        Else
            Me.lblNavInstruction.Text = NavigateNSInstruction()
        End If
    End Sub
    Private Function NavigateNSInstruction() As String
        ' Deltas are current minus target. Example: (3,-12) gives "N:12.0m" and "W:3.0m", the
        ' directions to move.
        Dim s As String = "N"
        Dim e As String = "E"
        If _myNavigateInfo.dptRotatedDeltas.Y > 0 Then s = "S"
        If _myNavigateInfo.dptRotatedDeltas.X > 0 Then e = "W"

        Return s & ":" & BestDistanceDescription(Math.Abs(_myNavigateInfo.dptRotatedDeltas.Y)) & Environment.NewLine & e & ":" & BestDistanceDescription(Math.Abs(_myNavigateInfo.dptRotatedDeltas.X))
    End Function
    Private Sub CalcNavigateToFeatureInstructions(ByVal dX As Double, ByVal dY As Double)
        Dim iChn As Double
        Dim dDist As Double
        Dim sAdd As String
        ' Within 25 of the line it gives side guidance; otherwise it points to the nearest node.
        ' The statics persist across calls, and across navigation sessions too.
        Dim iInverchnage As Double = -10.0
        Static bInverted As Boolean = False
        Static iOldChn As Double = 0
        _myNavigateInfo.bShowArrow = True
        Dim dptCurrent As New pelritoMaths.dPT3d(dX, dY, 0)
        If pelritoMaths.CalcChainageDownLine(_NavigateFeature, dptCurrent, iChn, dDist) And Math.Abs(dDist) < 25 Then 'we are on the line
            ' Direction is re-judged only after the chainage moves more than 2. Example: from 100,
            ' a reading of 101.5 changes nothing, while 97 marks travel as reversed and flips the
            ' side.
            If Math.Abs(iOldChn - iChn) > 2 Then
                If iChn < iOldChn Then
                    bInverted = True
                Else
                    bInverted = False
                End If
                iOldChn = iChn
            End If
            If bInverted Then dDist *= -1
            sAdd = " To Right"
            ' The arrow points sideways: -π/2 when the line is to the right, π/2 when to the left.
            ' The label shows only the distance, plus " (rev)" when reversed.
            _myNavigateInfo.dArrowBrg = -Math.PI / 2
            If dDist < 0 Then
                dDist *= -1
                sAdd = " To Left"
                _myNavigateInfo.dArrowBrg = Math.PI / 2
            End If
            Me.lblNavInstruction.Text = BestDistanceDescription(dDist)
            If bInverted Then lblNavInstruction.Text &= " (rev)"
        Else 'not on the line go go to the closest node (ultimate solution to go to nearest intersection? or make them draw a spur road)
            Dim dptClosest As pelritoMaths.dPT3d = pelritoMaths.FindClosestNode(_NavigateFeature, dptCurrent)
            Dim brg As Double = pelritoMaths.GetBearing(dX, dY, dptClosest.X, dptClosest.Y)
            Dim dist As Double = pelritoMaths.GetDist(dX, dY, dptClosest.X, dptClosest.Y)
            _myNavigateInfo.dArrowBrg = brg - _LastBrg
            Me.lblNavInstruction.Text = BestDistanceDescription(dist) & " to node"
        End If

    End Sub
    Private Function ImperialLevelDescription(ByVal dDist As Double) As String
        Dim s As String = ""
        ' Example: 1.5 gives 4.92 ft and "+4.9ft"; -4 gives -13.12 and "-13ft"; 0 gives "+0.0ft".
        dDist *= 3.2808399  'convert to feet
        If Math.Abs(dDist) < 10 Then
            s = dDist.ToString("0.0") & "ft"
        Else
            s = dDist.ToString("0") & "ft"
        End If
        If dDist >= 0 Then s = "+" & s
        Return s
    End Function
    Private Function asYards(ByVal dDist As Double) As String
        Dim s As String = ""
        ' Example: 5 gives 5.47 yards and "5.47y"; 100 gives 109.36 and "109.4y". The sign is
        ' kept, as "-" only.
        dDist *= 1.0936133 'convert to yards
        If Math.Abs(dDist) < 10 Then
            s = dDist.ToString("0.00") & "y"
        Else
            s = dDist.ToString("0.0") & "y"
        End If
        Return s
    End Function
    Private Sub CalcNavigateToGolfInstructions(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
        Dim dFrontDist As Double = 0
        Dim dBackDist As Double = 0
        Dim dFigRDist As Double = 0
        Dim dFigLDist As Double = 0

        ' Each level reading is current Z minus the target node's Z, so "+" means the target is
        ' lower.
        If _iNavigateMode = 3 Then 'Navigate BottomFeature to Top of Green (RedStart)
            dFrontDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.First.X, _NavigateFeature.First.Y, _NavigateFeature.First.Z))
            dBackDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.Last.X, _NavigateFeature.Last.Y, _NavigateFeature.Last.Z))
            lblNavInstruction.Text = "BoT:" & Environment.NewLine & asYards(dFrontDist) & ImperialLevelDescription(dZ - _NavigateFeature.First.Z) _
            & Environment.NewLine & "FoG:" & Environment.NewLine & asYards(dBackDist) & ImperialLevelDescription(dZ - _NavigateFeature.Last.Z)
        ElseIf _iNavigateMode = 4 Then
            dFrontDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.First.X, _NavigateFeature.First.Y, _NavigateFeature.First.Z))
            ' Mode 4 reads the first, second-last and last nodes, so the list needs at least two
            ' nodes.
            dFigLDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.Item(_NavigateFeature.Count - 2).X, _NavigateFeature.Item(_NavigateFeature.Count - 2).Y, _NavigateFeature.Item(_NavigateFeature.Count - 2).Z))
            dFigRDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.Last.X, _NavigateFeature.Last.Y, _NavigateFeature.Last.Z))
            lblNavInstruction.Text = "BoT:" & Environment.NewLine & asYards(dFrontDist) & ImperialLevelDescription(dZ - _NavigateFeature.First.Z) _
             & Environment.NewLine & "FoG-L:" & Environment.NewLine & asYards(dFigLDist) & ImperialLevelDescription(dZ - _NavigateFeature.Item(_NavigateFeature.Count - 2).Z) _
             & Environment.NewLine & "FoG-R:" & Environment.NewLine & asYards(dFigRDist) & ImperialLevelDescription(dZ - _NavigateFeature.Last.Z)
        ElseIf _iNavigateMode = 5 Then  'Navigate Distance to TopOfGreen
            dFrontDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature.First.X, _NavigateFeature.First.Y, _NavigateFeature.First.Z))
            lblNavInstruction.Text = "BoT:" & Environment.NewLine & asYards(dFrontDist) & ImperialLevelDescription(dZ - _NavigateFeature.First.Z)
        ElseIf _iNavigateMode = 6 Then 'Nav into green (dFOG=dist first node, dBOG=dist last node, dEdge=exact dist front (hitting front edge))
            Dim dChnGPS As Double = 0
            Dim dAcrossGPS As Double = 0
            Dim dLastNodePolyline As Double
            Dim dGreenLength As Double
            Dim ptGPS As New pelritoMaths.dPT3d(dX, dY, dZ)
            ' Straight length from first to last node. The chainage below is measured along that
            ' chord.
            dLastNodePolyline = pelritoMaths.GetDist(_NavigateFeature.First.X, _NavigateFeature.First.Y, _NavigateFeature.Last.X, _NavigateFeature.Last.Y)
            pelritoMaths.CalcChainageBetween2points(ptGPS, _NavigateFeature.First, _NavigateFeature.Last, dChnGPS, dAcrossGPS)
            ' The position must be between the two ends along the chord and within 100 across it.
            ' Otherwise the label says which check failed.
            If dChnGPS < 0 Then
                lblNavInstruction.Text = "Not on Green(1)"
                Exit Sub
            End If
            If dChnGPS > dLastNodePolyline Then
                lblNavInstruction.Text = "Not on Green(2)"
                Exit Sub
            End If
            If Math.Abs(dAcrossGPS) > 100 Then
                lblNavInstruction.Text = "Not on Green(3)"
                Exit Sub
            End If

            ' Distance still to go to the last node along the chord.
            dGreenLength = dLastNodePolyline - dChnGPS
            Dim dptStart As New pelritoMaths.dPT3d
            Dim dptEnd As New pelritoMaths.dPT3d
            Dim dptInterSect As New pelritoMaths.dPT3d
            dptStart = pelritoMaths.CalcXYDownLine(_NavigateFeature, dChnGPS, 0)
            ' A ray 100 units long, square to the line on the side the position lies, is cut by
            ' the green boundary. Its farthest crossing is the edge point.
            Dim dEdgeSign As Double = 100
            If dAcrossGPS < 0 Then dEdgeSign *= -1
            dptEnd = pelritoMaths.CalcXYDownLine(_NavigateFeature, dChnGPS, dEdgeSign)
            Dim dEdgeDistance As Double = -999
            If Not (_NavigateGreen Is Nothing) Then
                If FindLastIntersection(_NavigateGreen, dptStart, dptEnd, dptInterSect) Then
                    Dim featurePreview As New List(Of pelritoMaths.dPT3d)
                    featurePreview.Add(_NavigateFeature.First)
                    featurePreview.Add(dptStart)
                    featurePreview.Add(dptInterSect)
                    mEngine.SetPreviewWKT(pelritoMaths.PolyLinetoWKT(featurePreview, False))
                    dEdgeDistance = pelritoMaths.GetDist(dX, dY, dptInterSect.X, dptInterSect.Y)
                Else
                    lblNavInstruction.Text = "No Intersect"
                    Exit Sub
                End If
            End If
            ' Example: chainage 20 m and chord 35 m show "20.00y"→"21.9y" as FoG and 15 m, 16.40
            ' y, as BoG. Without a green, Edge shows -999 as yards.
            lblNavInstruction.Text = "FoG:" & Environment.NewLine & asYards(dChnGPS) & Environment.NewLine & "BoG:" & Environment.NewLine & asYards(dGreenLength) & Environment.NewLine & "Edge:" & Environment.NewLine & asYards(dEdgeDistance)
        ElseIf _iNavigateMode = 7 Then  'Nav to Cup at End of a Line, showing 2 edges
            Dim ptGPS As New pelritoMaths.dPT3d(dX, dY, dZ)
            ' Mode 7 needs at least four nodes: 0 is shown as BoT, 1 as FoG, 2 as FL and 3 as FR.
            dFrontDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature(0).X, _NavigateFeature(0).Y, _NavigateFeature(0).Z))
            dBackDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature(1).X, _NavigateFeature(1).Y, _NavigateFeature(1).Z))
            dFigLDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature(2).X, _NavigateFeature(2).Y, _NavigateFeature(2).Z))
            dFigRDist = CDbl(GetNavDist(dX, dY, dZ, _NavigateFeature(3).X, _NavigateFeature(3).Y, _NavigateFeature(3).Z))
            Dim sNav As String = ""
            sNav &= "FoG:" & asYards(dBackDist) & ImperialLevelDescription(dZ - _NavigateFeature(1).Z) & Environment.NewLine
            sNav &= "FL:" & asYards(dFigLDist) & ImperialLevelDescription(dZ - _NavigateFeature(2).Z) & Environment.NewLine
            sNav &= "FR:" & asYards(dFigRDist) & ImperialLevelDescription(dZ - _NavigateFeature(3).Z) & Environment.NewLine
            sNav &= "BoT:" & asYards(dFrontDist) & ImperialLevelDescription(dZ - _NavigateFeature(0).Z) & Environment.NewLine
            lblNavInstruction.Text = sNav
            ' The preview alternates target and position, so four rays meet at the current fix.
            Dim nodes As New List(Of pelritoMaths.dPT3d)
            nodes.Add(_NavigateFeature(0))
            nodes.Add(ptGPS)
            nodes.Add(_NavigateFeature(1))
            nodes.Add(ptGPS)
            nodes.Add(_NavigateFeature(2))
            nodes.Add(ptGPS)
            nodes.Add(_NavigateFeature(3))
            mEngine.SetPreviewWKT(pelritoMaths.PolyLinetoWKT(nodes, False))
        End If
    End Sub
    Public Function GetDigitisedGeom() As String
        ' WKT of whatever the engine holds as preview, from clicks, GPS or SetPreviewGeom.
        Return mEngine.GetPreviewWKT()

    End Function
    Public Function GetDigitisedGeomAttribute() As String
        Return mEngine.GetPreviewGeomAttributes()
    End Function
    Public Function GetGeomQA() As String
        Return _sPreviewQA
    End Function
    Public Sub SetNextGPSFunction(ByVal iFunc As Integer)
        ' Mode 13 reads AUTORECDIST, and a value of 0 or less becomes 1.5. Mode 0 turns
        ' auto-recording off and drops any pending laser reading; other values only set the mode.
        If iFunc = 13 Then
            _dAutoRecordDist = pelritoUtils.ToDouble(pelritoUtils.GetConfigSetting("AUTORECDIST"))
            If _dAutoRecordDist <= 0 Then _dAutoRecordDist = 1.5
        End If
        If iFunc = 0 Then _dAutoRecordDist = 9999.9 : _LaserObs.bNewObs = False
        _iNextGPSMode = iFunc

    End Sub
    Public Sub SetPreviewGeom(ByVal sFunc As String)
        ' "CLEAR" empties preview nodes and point. "CLEARCONSTRUCTION" resets the length label and
        ' node records. "UNDO" removes the last preview node and its record.
        If sFunc = "CLEAR" Then
            mEngine.AddPreviewNode(0, Nothing, True)
            mEngine.SetPreviewPoint(Nothing)
        ElseIf sFunc = "CLEARCONSTRUCTION" Then
            lblDynoDist.Text = "---"
            _sListOfConstructionsNodes.Clear()
        ElseIf sFunc = "UNDO" Then
            mEngine.AddPreviewNode(-1, Nothing, True)
            If _sListOfConstructionsNodes.Count > 0 Then _sListOfConstructionsNodes.RemoveAt(_sListOfConstructionsNodes.Count - 1)
        ElseIf sFunc.StartsWith("POLY") Or sFunc.StartsWith("LINE") Then 'set WKT
            ' The preview is rebuilt from WKT, typed as area for POLYGON. The view centres on the
            ' last node without changing zoom or centring.
            mEngine.AddPreviewNode(0, Nothing, True)
            If sFunc.StartsWith("POLYGON") Then mEngine.AddPreviewNode(2, Nothing, True)
            Dim oList As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sFunc, oList)
            For Each pt As pelritoMaths.dPT3d In oList
                mEngine.AddPreviewNode(1, pt, False)
            Next
            If oList.Count > 0 Then ZoomToPoint(oList(oList.Count - 1), False, False)
        ElseIf sFunc.StartsWith("POINT") Then 'set WKT
            Dim pt As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sFunc)
            ZoomToPoint(pt, False, False)
            mEngine.SetPreviewPoint(pt)
        End If
    End Sub
    Public Function GetConstructionNodeChunk() As String
        ' Each record is wrapped in braces and followed by a comma and new line, including the
        ' last one. An empty list gives "".
        Dim sList As String = ""
        For Each c As String In _sListOfConstructionsNodes
            sList &= "{" & c & "}," & Environment.NewLine
        Next
        Return sList
    End Function
    Public Function GetSelectedFeature() As pelritoDataEngine.pelritoFeature
        Return mEngine.GetSelectedFeature()
    End Function
    Public Function GetLastFeatureAdded() As pelritoDataEngine.pelritoFeature
        Return mEngine.GetLastFeature()
    End Function
    Public Sub FeaturePreview(ByRef pic As PictureBox, ByVal iSym As Integer, ByVal pt As Point, ByVal c As Color)
        mEngine.PreviewSymbol(pic, iSym, pt, c)
    End Sub
    ''' <summary>
    ''' Extend (2) and offset (3) use the reading at once as a horizontal distance and ignore dBrg.
    ''' Any other value stores the reading as radians for the next GPS fix. Extend and offset then
    ''' set _iNextLaserFunction back to 1.
    ''' </summary>
    Public Sub IncomingLaserMeasurement(ByVal dBrg As Double, ByVal dVA As Double, ByVal dDist As Double, ByVal bProcessNow As Boolean)
        ' Distances use the horizontal part dDist·sin(dVA), with dVA in degrees from vertical.
        ' Example: dVA 90 uses dDist as is.
        If _iNextLaserFunction = 2 Then 'extend
            Dim dHD As Double = dDist * Math.Sin(pelritoMaths.asRads(dVA))
            CalculateLaserExtend(dHD)
            _iNextLaserFunction = 1
            Exit Sub
        End If
        If _iNextLaserFunction = 3 Then 'offset
            Dim dOffset As Double = dDist * Math.Sin(pelritoMaths.asRads(dVA))
            CalculateLaserOffset(dOffset)
            _iNextLaserFunction = 1
            Exit Sub
        End If
        ' The flags are set even without bProcessNow. With it, click mode 11, 12 or 0 arms
        ' next-GPS mode 11, 12 or 21; other click modes leave the GPS mode as it is.
        _LaserObs.bNewObs = True
        _LaserObs.bProcessOnNextGPS = True
        _LaserObs.Ha = pelritoMaths.asRads(dBrg)
        _LaserObs.Va = pelritoMaths.asRads(dVA)
        _LaserObs.SD = dDist
        If bProcessNow Then
            _LaserObs.bProcessOnNextGPS = True
            If _iClickMode = 11 Then SetNextGPSFunction(11)
            If _iClickMode = 12 Then SetNextGPSFunction(12)
            If _iClickMode = 0 Then SetNextGPSFunction(21)
        End If
    End Sub

    Private Sub btnLaserSim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLaserSim.Click
        ' Vertical angle fixed at 90, so the typed distance is used as horizontal.
        IncomingLaserMeasurement(pelritoUtils.ToDouble(cboBearing.Text), 90, pelritoUtils.ToDouble(cboDist.Text), True)
    End Sub
    Public Sub ToggleLaserOptions()
        If panelLaser.Visible = False Then
            ' Centres the laser panel across the control's width.
            panelLaser.Left = (Me.Width - panelLaser.Width) / 2
            panelLaser.Visible = True
        Else
            panelLaser.Visible = False
        End If
    End Sub
    Public Sub ZoomJobExtents()
        mEngine.ZoomTotalExtents()
    End Sub
    Public Sub ForceGPStracking(ByVal iLevel As Integer)
        mEngine.ForceGPSTracking(iLevel)
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        panelLaser.Visible = False
    End Sub
    Public Function GetClickedPt() As pelritoMaths.dPT3d
        Return _ptClicked
    End Function
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent eProgress("TOGGLENMEA")
    End Sub
    Public Sub SetFullScreenMode(ByVal iMode As Integer)
        ' 0 is the small window, 1 full screen portrait and 2 full screen landscape. Other values
        ' do nothing.
        If iMode = 0 Then ToggleFullScreen(0, False) 'force small
        If iMode = 1 Then ToggleFullScreen(1, False) 'force Full Portrait
        If iMode = 2 Then ToggleFullScreen(1, True) 'force Full Landscape
    End Sub

    Private Sub picZoomBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picZoomBar.MouseMove
    End Sub

    Private Sub panelNavigate_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelNavigate.GotFocus
    End Sub

    Private Sub panelNavigate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panelNavigate.MouseUp
        CanelNavigateMode()
    End Sub

    Private Sub menuWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuWindow.Click
        mEngine.SetZoomMode(1)
    End Sub
    Public Sub toggleZoomMode()
        mEngine.SetZoomMode(-1)
    End Sub
    Private Sub menuPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuPan.Click
        mEngine.SetZoomMode(0)
    End Sub

    Private Sub picScaleBar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picScaleBar.Click
        ExpandZoomBar(True)
    End Sub
    Private Sub picScaleBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picScaleBar.Paint
        If Not picScaleBar.Visible Then Exit Sub
        Dim g As System.Drawing.Graphics = e.Graphics()
        If g Is Nothing Then Exit Sub

        Dim rect1 As New System.Drawing.Rectangle(pelritoUtils.pixels(2), pelritoUtils.pixels(2), pelritoUtils.pixels(60), pelritoUtils.pixels(26))
        g.FillRectangle(New SolidBrush(Color.Black), rect1)
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        g.DrawString(_sMapScale, New System.Drawing.Font("Tahoma", pelritoUtils.FixedFontSize(8), FontStyle.Regular), New SolidBrush(Color.White), rect1, sf)
    End Sub

    Private Sub picGPSAcc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picGPSAcc.Click
        ' Offers to drop a fixed occupied position. Auto-centring is toggled whatever the answer.
        If _sFixedOccLocation <> "" Then
            If MessageBox.Show("Cancel Occupied Location", "Laser Offsets", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                _sFixedOccLocation = ""
            End If
        End If
        mEngine.ToggleAutoCentring()
    End Sub

    Public Sub SetBackgroundSnap(ByVal bON As Boolean)
        _bSnappingToBackground = bON
    End Sub
    Private Sub panelLock_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Public Sub Zoom(ByVal iDirection As Integer)
        ' Positive zooms in, negative zooms out, and 0 toggles auto-centring.
        If iDirection > 0 Then mEngine.Zoom("IN")
        If iDirection < 0 Then mEngine.Zoom("OUT")
        If iDirection = 0 Then mEngine.ToggleAutoCentring()
    End Sub
    Public Function GetClickMode() As Integer
        Return _iClickMode
    End Function
    Private Sub panelLaserAudit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelLaserAudit.Click
        ' The label shows the mode now in force: "Audit" keeps the GPS fix, "Offset" moves it to
        ' the laser target.
        _bLaserAuditingConfirmed = Not _bLaserAuditingConfirmed
        If _bLaserAuditingConfirmed Then lblAuditMode.Text = "Audit"
        If Not _bLaserAuditingConfirmed Then lblAuditMode.Text = "Offset"
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

    End Sub
    Public Sub AddToGPSTrace(ByVal dx As Double, ByVal dy As Double)
        mEngine.AddPreviewNode(1, New pelritoMaths.dPT3d(dx, dy, 0), True)

    End Sub
    Public Sub ResetMasterMapStyle()
        ' Also re-reads LIVEMOBILEWMS, which decides whether drags and zooms start the WMS helper.
        mEngine.ResetMasterMapStyle()
        If pelritoUtils.GetConfigSetting("LIVEMOBILEWMS") = "True" Then
            _bWMSActive = True
        Else
            _bWMSActive = False
        End If
    End Sub
    Private Sub ToggleAnno()
        Dim bOn As Boolean = False
        ' The label text holds the state: "ABC" means on. MAINTAINJOBANNO keeps the first flag on,
        ' while the second still carries the user's choice.
        If lblAnnoOn.Text = "ABC" Then
            lblAnnoOn.Text = "off"
            bOn = False
        Else
            lblAnnoOn.Text = "ABC"
            bOn = True
        End If
        Dim bToggle As Boolean = bOn
        If pelritoUtils.GetConfigSetting("MAINTAINJOBANNO") = "True" Then bOn = True
        mEngine.SetAnno(bOn, bToggle)
        mEngine.FullRedraw()
    End Sub
    Private Sub panelAnnoOn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelAnnoOn.Click
        ToggleAnno()
    End Sub
    Public Sub SetSelectedFeature(ByVal f As pelritoDataEngine.pelritoFeature)
        mEngine.SetSelectedFeature(f)
    End Sub
    Private Sub panelAnnoOn_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelAnnoOn.GotFocus

    End Sub
    Public Sub SetRecordingFeatureInfo(ByVal sClass As String, ByVal sFOID As String)
        _sCurrentlyRecordingClass = sClass
        _sCurrentlyRecordingFoid = sFOID

    End Sub
    Public Function GetSelectedBackgroundPoint(ByRef pt As pelritoMaths.dPT3d) As Boolean
        pt = mEngine.GetLastSnappedBackgroundNode
        ' A node at (0,0) is reported as no snapped background point.
        If pt.X = 0 And pt.Y = 0 Then Return False
        Return True
    End Function
    Public Sub SnapToBackgroundNetwork(ByVal dPT As pelritoMaths.dPT3d, ByRef sAttribs As String)
        'If attributes is "?" then extract attribites cback fromActive network(on Change)
        'Otherwise send in attributes or "" to deselect
        Dim sLiveNetwork As String = pelritoUtils.GetMyMappingMobileFolder() & "\MiscVector\CLNetwork\Network.GRP"

        If mEngine Is Nothing Then Exit Sub
        ' The network is always read from MiscVector\CLNetwork\Network.GRP. sAttribs goes to the
        ' engine by reference.
        mEngine.SnapToBackgroundNetwork(dPT, sLiveNetwork, sAttribs)
    End Sub

    Private Sub ContextMenu1_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles ContextMenu1.Popup

    End Sub

    Private Sub menuContextAcceptGeomEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuContextAcceptGeomEdit.Click
        RaiseEvent eDigitiseAccept()
    End Sub

    Private Sub timerCheckWMS_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckWMS.Tick
        ' WMSRedraw.TXT is read and deleted on each sighting. "REDRAW" and "REDRAWDONE" both
        ' redraw, while "DONE" and other text do nothing.
        Dim sCheckWMSFile As String = pelritoUtils.GetTempFolder & "\WMSRedraw.TXT"
        If Not System.IO.File.Exists(sCheckWMSFile) Then Exit Sub
        Dim instruct As String = pelritoUtils.ReadCompleteFile(sCheckWMSFile)
        pelritoUtils.DeleteFile(sCheckWMSFile)
        If instruct = "REDRAW" Then
            mEngine.FullRedraw()
        ElseIf instruct = "REDRAWDONE" Then
            mEngine.FullRedraw()
        ElseIf instruct = "DONE" Then
        End If
    End Sub
    Public Sub ShowToDo(ByVal bShowOnlyNotDone As Boolean)
        ' The filter takes effect in the full redraw that follows.
        mEngine.ShowOnlyNotDone(bShowOnlyNotDone)
        mEngine.FullRedraw()
    End Sub
    Public Sub SetSingleDrawableFeature(ByVal sFOID As String, ByVal bZoomTo As Boolean)
        ' Restricts drawing to one feature, zooming to it when asked, then redraws.
        mEngine.ShowSingleFeature(sFOID, bZoomTo)
        mEngine.FullRedraw()
    End Sub
End Class
