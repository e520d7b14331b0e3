''' <summary>
''' Renders a map view into an off-screen buffer bitmap and handles the pen and mouse input on it.
''' DrawMapOnBuffer clears the buffer and draws in layers: tiled raster images listed in index
''' files, vector overlay files through the vector renderer, then the job features. DrawMap copies
''' that buffer to the caller's Graphics and draws the transient overlays on top: preview geometry,
''' snapped lines, selected features, the scale dot and timed messages. The shared view state is the
''' centre _dCen in map units, _dScaleppm in map units per pixel and _bmpCen at half the buffer
''' size, and m2p and p2m convert between map and screen with them. Resize must run before any
''' drawing, because it creates the buffer, and SetDataRoot and SetJobFeatureList supply the data.
''' MouseDown, MouseMove and MouseUp turn input into panning, zoom or select windows, snapping and
''' node editing, and the Refresh event asks the host to repaint.
''' </summary>
Public Class pelritoMapEngine

  Public Event DebugMessage(ByVal sMsg As String)
  Public Event eMapScaleUpdate(ByVal sMsg As String)
  ''' <summary>
  ''' Raised whenever the buffer or an overlay has changed; the host is expected to repaint by
  ''' calling DrawMap.
  ''' </summary>
  Public Event Refresh()
  Public Event ExpandMenu()
  ''' <summary>
  ''' Raised from MouseUp with the map position of the click, which SnapToFeature may already have
  ''' moved onto a feature, and whether that snap succeeded.
  ''' </summary>
  Public Event eMapClick(ByVal X As Double, ByVal y As Double, ByVal bSnapedToJob As Boolean)
  Public Event eLockScreen()
  ''' <summary>
  ''' Carries status words such as "ANNOFOUND", "DRAG COMPLETE" and "ZOOM COMPLETE" rather than free
  ''' text.
  ''' </summary>
  Public Event eProgress(ByVal sMsg As String)
  ''' <summary>
  ''' Raised by FinishPolyMove with the WKT of the moved and rotated preview geometry.
  ''' </summary>
  Public Event eGeomEditComplete(ByVal sNewGEOM As String)
  Public Event eAppendingLengthUpdate(ByVal sMouseMessage)

  ''' <summary>
  ''' Master switch: DrawMap, both DrawMapOnBuffer overloads and MouseMove do nothing while this is
  ''' False.
  ''' </summary>
  Public bEnable As Boolean = False
  ''' <summary>
  ''' When True, the snap and select tolerance is a fixed 16 pixels instead of pixels(25).
  ''' </summary>
  Public bDesktopApp As Boolean = False
  ''' <summary>
  ''' When True, DrawJobOnBuffer skips every feature that isFeatureEditted reports as edited.
  ''' </summary>
  Private _bShowOnlyNoEdittedField As Boolean = False

  ''' <summary>
  ''' Map coordinates of the point shown at the centre of the buffer.
  ''' </summary>
  Private _dCen As New pelritoMaths.dPT
  ''' <summary>
  ''' Map units per screen pixel, so a larger value shows more ground; GetScaleForLevel normally
  ''' sets it from _iScale.
  ''' </summary>
  Private _dScaleppm As Double = 2.5
  ''' <summary>
  ''' Zoom level index used with GetScaleForLevel; lower numbers are closer, and Zoom keeps it
  ''' between 0 and 12.
  ''' </summary>
  Private _iScale As Integer = 10

  ''' <summary>
  ''' Last tile image loaded; together with _sTileLoaded it lets repeated draws of the same tile
  ''' file skip reloading.
  ''' </summary>
  Private _bmp As Bitmap
  ''' <summary>
  ''' Half the buffer width and height, so _bmpCen.X * 2 and _bmpCen.Y * 2 are used throughout as
  ''' the screen size.
  ''' </summary>
  Private _bmpCen As Point
  Private _pixPenDown As Point
  Private _pixPenCurrent As Point
  ''' <summary>
  ''' Off-screen image that holds the background and job features; it is created only in Resize, so
  ''' Resize must run before any draw.
  ''' </summary>
  Private _bmpBuffer As Bitmap
  ''' <summary>
  ''' Copy of the buffer onto which translucent areas are drawn before it is blended back;
  ''' DrawJobOnBuffer rebuilds it on every job redraw.
  ''' </summary>
  Private _bmpFillBuffer As Bitmap = Nothing

  ''' <summary>
  ''' True from the first move past the drag threshold until MouseUp; DrawMap and DrawGPS draw
  ''' nothing while it is set.
  ''' </summary>
  Private _Dragging As Boolean = False

  Private _sTileLoaded As String
  Private _DataRoot As String
  Private _RootInx As String

  ''' <summary>
  ''' Last GPS position drawn; an X above 1 is taken throughout as meaning a real fix exists.
  ''' </summary>
  Private _LastGPS As New pelritoMaths.dPT(0, 0)
  Private _bAutoCentre As Boolean = True

  ''' <summary>
  ''' Holds the caller's own list, not a copy, so changes made by the data engine show on the next
  ''' redraw.
  ''' </summary>
  Private _jobFeatures As List(Of pelritoDataEngine.pelritoFeature)
  ''' <summary>
  ''' Used both for drawing highlights and as scratch space by SnapToFeature and
  ''' SelectFeaturesInWindow, which clear it before filling it.
  ''' </summary>
  Private _SelectedFeatures As New List(Of pelritoDataEngine.pelritoFeature)
  Private _PreviewPoint As pelritoMaths.dPT3d = Nothing
  Private _PreviewLinear As List(Of pelritoMaths.dPT3d) = Nothing
  Private _SnappedLinear As List(Of pelritoMaths.dPT3d) = Nothing
  Private _PreviewIsPolyGon As Boolean = False
  ''' <summary>
  ''' Cached stroke list for the last symbol number above 1000 that was drawn, keyed by
  ''' _iLoadedSymbolNumber.
  ''' </summary>
  Private _myLoadedSymbol As List(Of pelritoSymbolLines)
  Private _iLoadedSymbolNumber As Integer = -1

  ''' <summary>
  ''' Vector overlay renderer, created on first need by CreateRender.
  ''' </summary>
  Private _mmRender As pelritoRender.clsVectorRender

  Private _sBMPfolder As String
  Private _sMapTemp As String

  Private _bAllowAdditionalOverlays As Boolean = True
  Private _bLog As Boolean = False

  Private _dCurrentBufferZone As Double = 0

  ''' <summary>
  ''' Negative means no GPS reading yet, in which case DrawGPSAccWindow draws nothing; DrawGPS
  ''' stores each reading here.
  ''' </summary>
  Private _dGPSAcc As Double = -1
  Private _iGPSSats As Integer = 0
  ''' <summary>
  ''' Text shown by DrawDynamicBits for five seconds after the time in _dtDynmicMsgShowTime.
  ''' </summary>
  Private _sDynamicMsg As String
  Private _dtDynmicMsgShowTime As DateTime
  Private _bFullScreenXhair As Boolean = False
  Private _bSnapOn As Boolean = True

  Private _bZoomWindow As Boolean = False
  Private _bSelectWindow As Boolean = False

  Private _bAllowCloseZoom As Boolean = False
  Private _bAllowVeryVeryCloseZoom As Boolean = False
  Private _bisKmobile As Boolean = False
  ''' <summary>
  ''' Tile that holds the view centre, found while the root index is drawn and used as the anchor
  ''' for placing MapTiles tiles; it is reset after each dataset folder.
  ''' </summary>
  Private tileCentreScreenTile As TileInfo = Nothing

  Private _bLookoutForSwipe As Boolean = False
  Private _bEnhancedSelectionDisplay As Boolean = True
  Private _bSelectAreasByInternalClick As Boolean = True

  ''' <summary>
  ''' Extra divisor for level 0: zooming in past level 0 doubles it and zooming out halves it back
  ''' to 1.
  ''' </summary>
  Private _dLevel0Factor As Double = 1
  Private _iMaxAnnoLevel As Integer = 8
  Private _bIncludesAnno As Boolean = False
  Private _bAnnoON As Boolean = True
  ''' <summary>
  ''' Set when annotation is switched off for the current pass because there are too many points on
  ''' screen or the zoom level is too far out.
  ''' </summary>
  Private _bTooManyToAnno As Boolean = False
  Private _ipixJobTextAnnoHgt As Integer = 6

  Private _bPreviewAsPoints As Boolean = False
  Private _bPreviewAsCircles As Boolean = False
  Private _dRadPreview1 As Double = 0
  Private _dRadPreview2 As Double = 0
  Private _sSuppressewdLayers As New List(Of String)
  Private _dLastSnappedBackgroundNode As New pelritoMaths.dPT3d

  ''' <summary>
  ''' Thirteen scales for levels 0 to 12, read by LoadCustomZoomLevels and used instead of the
  ''' built-in table once loaded.
  ''' </summary>
  Private _dCustomScales(12) As Double
  Private _bStandardZoomLevels As Boolean = True

  Private _sEdittingGeom As String = ""
  ''' <summary>
  ''' Edit state for MouseUp: 0 is normal clicking, 11 waits to pick a preview node, 12 moves the
  ''' picked node, and 13 appends nodes.
  ''' </summary>
  Private _iInternalClickMode As Integer = 0
  Private _iSelectedPreviewNode As Integer = -1
  Private _bPreviewHighlihghtNodes As Boolean = False
  Private _bExtraLargeMapIcons As Boolean = False
  Private _sSingleDrawableFOID As String = ""

  Private _bLimitExtents As Boolean = False
  Private _bDynamidPreviewHighlihghtDraw As Boolean = False
  ''' <summary>
  ''' Rotation in radians applied by FinishPolyMove; MoveAndRotatePoly resets it to 0.
  ''' </summary>
  Private _dDynamicRot As Double = pelritoMaths.asRads(10)
  Private _iControlKeyDownPix As Integer = 0

  ''' <summary>
  ''' Triples polyline pen widths in DrawPolyLine; SavePNGs sets it for the length of its export.
  ''' </summary>
  Private _bFatPens As Boolean = False

  ''' <summary>
  ''' When False, MouseUp skips SnapToFeature and reports the raw click.
  ''' </summary>
  Property SnapOn() As Boolean
    Get
      Return _bSnapOn
    End Get
    Set(ByVal value As Boolean)
      _bSnapOn = value
    End Set
  End Property

#Region "Coodinate Conversions"
  ''' <summary>
  ''' Map to pixel: X grows right, and Y is flipped because map Y grows up while screen Y grows
  ''' down. With _bmpCen (200,150), _dCen (1000,2000) and 2.5 units per pixel, the point (1100,1900)
  ''' lands at pixel (240,190). Results are rounded to whole pixels.
  ''' </summary>
  Private Function m2p(ByVal p As pelritoMaths.dPT) As System.Drawing.Point
    m2p = New System.Drawing.Point
    m2p.X = _bmpCen.X + ((p.X - _dCen.X) / _dScaleppm)
    m2p.Y = _bmpCen.Y - ((p.Y - _dCen.Y) / _dScaleppm)
  End Function
  Private Function m2p(ByVal p As pelritoMaths.dPT3d) As System.Drawing.Point
    Return m2p(New pelritoMaths.dPT(p.X, p.Y))
  End Function
  ''' <summary>
  ''' Inverse of m2p; with the same figures, pixel (240,190) gives back (1100,1900).
  ''' </summary>
  Private Function p2m(ByVal p As Point) As pelritoMaths.dPT
    p2m = New pelritoMaths.dPT
    p2m.X = _dCen.X + ((p.X - _bmpCen.X) * _dScaleppm)
    p2m.Y = _dCen.Y - ((p.Y - _bmpCen.Y) * _dScaleppm)
  End Function
  ''' <summary>
  ''' Converts a pixel length into map units, for example 25 px at 0.5 units per pixel gives 12.5.
  ''' </summary>
  Private Function p2m(ByVal pix As Integer) As Double
    p2m = pix * _dScaleppm
  End Function
  ''' <summary>
  ''' Converts a map length into whole pixels, for example 10 units at 2.5 per pixel gives 4.
  ''' </summary>
  Private Function m2p(ByVal dM As Double) As Double
    m2p = CInt(dM / _dScaleppm)
  End Function
#End Region

  ''' <summary>
  ''' Writes only when New found the log file at start-up; the "***" marker deletes the old log so
  ''' each run starts a fresh file.
  ''' </summary>
  Private Sub Addlog(ByVal sMsg As String)
    If Not _bLog Then Exit Sub
    If sMsg = "***" Then pelritoUtils.DeleteFile("\map.txt")
    Dim w As New System.IO.StreamWriter("\map.txt", True)
    w.WriteLine(sMsg)
    w.Close()
  End Sub


  ''' <summary>
  ''' Draws a chain of screen points either as a line or as a closed area. No points draws nothing,
  ''' and a single point draws a control-point dot (symbol 4), so callers never need to check for
  ''' short lists.
  ''' </summary>
  Private Sub DrawPolyLine(ByVal g As Graphics, ByVal bIsPolygon As Boolean, ByVal bAddClosingVertex As Boolean, ByVal c As Color, ByVal iStyle As Integer, ByVal pixArray() As Point)
    If pixArray.Length = 0 Then Exit Sub
    If pixArray.Length = 1 Then
      DrawSymbol(g, 4, c, pixArray(0))
      Exit Sub
    End If

    ' Line width is 3 px, or 1 on a PC; style 2 (used for highlights) widens it to 5 and style 3
    ' gives a 1 px dash. _bFatPens then triples whatever was chosen.
    If bIsPolygon = False Then
      Dim r As Single = 3
      If pelritoUtils.isPC Then r = 1.0!

      If iStyle = 2 Then r = 5.0!
      If iStyle = 3 Then r = 1.0!

      If _bFatPens Then r *= 3.0!

      Dim p As New Pen(c, r)
      If iStyle = 3 Then
        p.DashStyle = Drawing2D.DashStyle.Dash
      Else
        ' Solid lines get a black underlay 2 px wider, which shows as a dark outline; dashed lines
        ' are drawn without it.
        g.DrawLines(New Pen(Drawing.Color.Black, p.Width + 2), pixArray)
      End If

      g.DrawLines(p, pixArray)

      ' bAddClosingVertex draws a thin return edge for open previews that represent polygons; it
      ' needs three or more points to make an area.
      If bAddClosingVertex And pixArray.Length > 2 Then
        g.DrawLine(New Pen(c, 1), pixArray(pixArray.Length - 1).X, pixArray(pixArray.Length - 1).Y, pixArray(0).X, pixArray(0).Y)
      End If
    Else
      ' Area styles 1 and 3 fill first, and the outline is then forced to black; other styles give
      ' an unfilled outline in the feature colour.
      If iStyle = 1 Or iStyle = 3 Then
        ' Puts &H64 in the alpha byte above the RGB bytes, so the fill lets the map show through.
        Dim c1 As UInteger = &H64000000 + (c.R * 256 * 256 + c.G * 256 + c.B)
        Dim b As New SolidBrush(Color.FromArgb(c1))
        g.FillPolygon(b, pixArray)
        c = Color.Black
      End If
      Dim p As New Pen(c, 3)

      g.DrawLines(p, pixArray)
      ' Polygon lists are not closed by the caller, so the edge from the last point back to the
      ' first is drawn here.
      g.DrawLine(p, pixArray(pixArray.Length - 1).X, pixArray(pixArray.Length - 1).Y, pixArray(0).X, pixArray(0).Y)
    End If

  End Sub

  ''' <summary>
  ''' Draws the overlays that change without a buffer redraw, straight onto the caller's Graphics
  ''' after the buffer copy: the preview crosshair, preview line or node dots, preview circles, the
  ''' snapped line, highlighted selection and the timed message.
  ''' </summary>
  Private Sub DrawDynamicBits(ByVal g As Graphics)
    Dim i As Integer
    Dim pixArray() As Point

    If Not _PreviewPoint Is Nothing Then DrawStaticCrossHair(g, m2p(New pelritoMaths.dPT(_PreviewPoint.X, _PreviewPoint.Y)), pelritoUtils.GetHeroColor, 30, 1)
    If Not _PreviewLinear Is Nothing Then
      If _bPreviewAsPoints Then
        For i = 0 To _PreviewLinear.Count - 1
          Dim pix As Point = m2p(_PreviewLinear(i))
          DrawSymbol(g, 4, pelritoUtils.GetHeroColor, pix)
        Next
      Else
        ReDim pixArray(_PreviewLinear.Count - 1)
        For i = 0 To _PreviewLinear.Count - 1
          pixArray(i) = m2p(_PreviewLinear(i))
          If _bPreviewHighlihghtNodes Then DrawSymbol(g, 4, pelritoUtils.GetHeroColor, pixArray(i))
        Next
        DrawPolyLine(g, False, _PreviewIsPolyGon, pelritoUtils.GetHeroColor, 1, pixArray)
        ' The last preview node gets a small dot so the point the next node will join to is
        ' visible.
        If _PreviewLinear.Count > 0 Then DrawSymbol(g, 3, pelritoUtils.GetHeroColor, pixArray(_PreviewLinear.Count - 1))
      End If

      ' Circle mode reads the first two preview nodes as centres, with radii stored by
      ' AddPreviewNode function 4, so it needs at least two nodes.
      If _bPreviewAsCircles Then
        Dim pix1 As Point = m2p(_PreviewLinear(0))
        DrawPreviewCircle(g, pix1, _dRadPreview1)
        Dim pix2 As Point = m2p(_PreviewLinear(1))
        DrawPreviewCircle(g, pix2, _dRadPreview2)
      End If
    End If

    If Not _SnappedLinear Is Nothing Then
      ReDim pixArray(_SnappedLinear.Count - 1)
      For i = 0 To _SnappedLinear.Count - 1
        pixArray(i) = m2p(_SnappedLinear(i))
      Next
      ' A snapped list with a single node shows only its end dot, since DrawPolyLine would turn
      ' one point into a control-point symbol.
      If _SnappedLinear.Count > 1 Then DrawPolyLine(g, False, False, Color.Cyan, 1, pixArray)
      If _SnappedLinear.Count > 0 Then DrawSymbol(g, 3, pelritoUtils.GetHeroColor, pixArray(_SnappedLinear.Count - 1))
    End If

    If _SelectedFeatures.Count > 0 Then
      Dim f As pelritoDataEngine.pelritoFeature
      ' Selected features are drawn with bHighLight True, which swaps their colour for the hero
      ' colour and thickens lines.
      For Each f In _SelectedFeatures
        If f.iFeaturetype = 1 Then
          DrawMapPoint(g, f, True)
        Else
          DrawMapPolyLine(g, f, True, False)
        End If
      Next
    End If

    If _sDynamicMsg <> "" Then
      ' Once five seconds have passed the message is cleared and one more Refresh is raised so the
      ' next repaint removes the box.
      If Date.Now.Subtract(_dtDynmicMsgShowTime).TotalSeconds < 5 Then
        ' The box is placed 180 px in from the right edge, since _bmpCen.X * 2 is the screen
        ' width, and 58 px down.
        Dim r As New Rectangle(_bmpCen.X * 2 - pelritoUtils.pixels(180), pelritoUtils.pixels(58), pelritoUtils.pixels(160), pelritoUtils.pixels(20))
        g.FillRectangle(New SolidBrush(Color.White), r)
        g.DrawRectangle(New Pen(Color.DarkOrange), r)
        DrawMapAnnotationText(g, _sDynamicMsg, Color.DarkOrange, r.Left + pelritoUtils.pixels(2), r.Top + pelritoUtils.pixels(2), 5)
      Else
        _sDynamicMsg = ""
        RaiseEvent Refresh()
      End If
    End If

  End Sub

  ''' <summary>
  ''' Puts the translucent-area layer back over the main buffer: on a PC the fill copy is drawn over
  ''' the whole buffer with DrawImage, and elsewhere the platform alpha-blend call is used.
  ''' </summary>
  Private Sub AppendAlphaBlendFills()
    If _bmpFillBuffer Is Nothing Then Exit Sub
    Dim g As Graphics = Graphics.FromImage(_bmpBuffer)
    If pelritoUtils.isPC Then
      Dim r As New Rectangle(0, 0, _bmpBuffer.Width, _bmpBuffer.Height)
      g.DrawImage(_bmpFillBuffer, r, r, GraphicsUnit.Pixel)
    Else
      pelrito.PlatformAPI.Imaging.AlphaBlend.DrawAlpha(g, _bmpFillBuffer, 80, 0, 0)
    End If
    g.Dispose()
  End Sub

  ''' <summary>
  ''' Picks units and precision by size: 12345 gives "12Km", 2500 gives "2.5Km", 12.3 gives "12m",
  ''' 2.34 gives "2.3m" and 0.42 gives "42cm".
  ''' </summary>
  Private Function BestDistanceDescription(ByVal r As Double) As String
    If r > 5000 Then Return (r / 1000).ToString("0") & "Km"
    If r > 1000 Then Return (r / 1000).ToString("0.0") & "Km"
    If r > 5 Then Return r.ToString("0") & "m"
    If r >= 1 Then Return r.ToString("0.0") & "m"
    Return (r * 100).ToString("0") & "cm"
  End Function

  ''' <summary>
  ''' r is the screen width in map units, for example 480 px at 2.5 per pixel is 1200, shown as
  ''' "1.2Km". When _bisKmobile is set the text goes out through eMapScaleUpdate and nothing is
  ''' drawn.
  ''' </summary>
  Private Sub DrawMagicDot(ByVal g As Graphics)
    Dim r As Double = p2m(_bmpCen.X * 2)
    Dim sr As String = BestDistanceDescription(r)
    If _bisKmobile Then
      RaiseEvent eMapScaleUpdate(sr)
      Exit Sub
    End If
    Dim pix As Integer = pelritoUtils.pixels(15)
    Dim pixW As Integer = pelritoUtils.pixels(40)
    g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(pix, pix, pixW, pixW))
    g.DrawEllipse(New Pen(Color.Gray, 4), New Rectangle(pix, pix, pixW, pixW))
    Dim sf As New StringFormat()
    sf.Alignment = StringAlignment.Center
    sf.LineAlignment = StringAlignment.Center
    g.DrawString(sr, New Font("Tahoma", pelritoUtils.FixedFontSize(4), FontStyle.Regular), New SolidBrush(Color.White), New Rectangle(pix, pix, pixW, pixW), sf)
  End Sub

  ''' <summary>
  ''' Draws part of a ring as a polyline of iSegments points stepping one sixteenth of a turn from
  ''' bearing 0, so the point count sets how much of the ring shows. For example, 6 points give 5
  ''' chords covering 5/16 of the circle.
  ''' </summary>
  Private Sub drawGauge(ByVal g As Graphics, ByVal penRing As Pen, ByVal cenX As Integer, ByVal cenY As Integer, ByVal iRadius As Integer, ByVal iSegments As Integer)

    Dim fcenx As Double = CDbl(cenX)
    Dim fceny As Double = CDbl(cenY)
    Dim fRad As Double = CDbl(iRadius)
    Dim fSegStep As Double = 2 * Math.PI / 16

    Dim i As Integer
    Dim ptArray(iSegments - 1) As Point

    Dim fBrg As Double = 0

    For i = 0 To iSegments - 1
      Dim pX, pY As Double
      pelritoMaths.pixBrgDistCalc2D(cenX, cenY, fBrg, fRad, pX, pY)
      ptArray(i).X = CInt(pX)
      ptArray(i).Y = CInt(pY)
      fBrg += fSegStep
    Next

    g.DrawLines(penRing, ptArray)

  End Sub


  ''' <summary>
  ''' Draws a GPS badge at the top right: an orange outline, a gauge whose length grows with the
  ''' satellite count over 3, and the accuracy text when it is under 900. The gauge is light green
  ''' under 1, yellow under 900 and grey otherwise.
  ''' </summary>
  Private Sub DrawGPSAccWindow(ByVal g As Graphics)
    If _dGPSAcc < 0 Then Exit Sub
    Dim pad As Integer = pelritoUtils.pixels(15)
    Dim pixW As Integer = pelritoUtils.pixels(40)
    Dim x As Integer = _bmpCen.X * 2 - pixW - pelritoUtils.pixels(15)

    g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(x, pad, pixW, pixW))
    Dim penRing As New Pen(Color.Gray, 4)
    Dim penjust As New Pen(Color.DarkOrange, 2)

    If _dGPSAcc < 1 Then
      penRing.Color = Color.LightGreen
    ElseIf _dGPSAcc < 900 Then
      penRing.Color = Color.Yellow
    End If

    Dim r As New Rectangle(x, pad, pixW, pixW)
    g.DrawEllipse(penjust, r)
    ' Four satellites give 2 gauge points and each extra satellite adds two more; 3 or fewer draws
    ' no gauge.
    If _iGPSSats > 3 Then drawGauge(g, penRing, CInt(x + pixW / 2), CInt(pad + pixW / 2), CInt(pixW / 2), (_iGPSSats - 3) * 2)

    If _dGPSAcc < 900 Then
      Dim sr As String = BestDistanceDescription(_dGPSAcc)
      Dim sf As New StringFormat()
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Center
      g.DrawString(sr, New Font("Tahoma", pelritoUtils.FixedFontSize(4), FontStyle.Regular), New SolidBrush(Color.White), r, sf)
    End If

  End Sub


  ''' <summary>
  ''' Repaints the whole view from the buffer and then the overlays; while dragging it draws
  ''' nothing, because MouseMove paints the drag preview itself.
  ''' </summary>
  Public Sub DrawMap(ByVal g As Graphics)
    If bEnable = False Then Exit Sub
    If _Dragging Then Exit Sub

    Dim r As New Rectangle(0, 0, _bmpBuffer.Width, _bmpBuffer.Height)
    g.DrawImage(_bmpBuffer, r, r, GraphicsUnit.Pixel)

    DrawMagicDot(g)

    DrawDynamicBits(g)
  End Sub

  ''' <summary>
  ''' Copies only one rectangle of the buffer; DrawGPS uses it to erase the previous GPS marker
  ''' without repainting everything.
  ''' </summary>
  Private Sub DrawMap(ByVal g As Graphics, ByVal tlX As Integer, ByVal tlY As Integer, ByVal w As Integer, ByVal h As Integer)
    If bEnable = False Then Exit Sub
    If _Dragging Then Exit Sub
    Dim r As New Rectangle(tlX, tlY, w, h)
    g.DrawImage(_bmpBuffer, r, r, GraphicsUnit.Pixel)
  End Sub

  ''' <summary>
  ''' Draws every .GRP overlay in the folder at the current centre and scale through the vector
  ''' renderer, creating the renderer on first use.
  ''' </summary>
  Private Sub AddMasterMapToBuffer(ByVal sFolder As String)

    Dim s As String
    Dim grps() As String = IO.Directory.GetFiles(sFolder, "*.GRP")

    For Each s In grps
      If _mmRender Is Nothing Then
        CreateRender()
      End If

      _mmRender.DrawVectorOverlay(_bmpBuffer, s, _dCen.X, _dCen.Y, _dScaleppm, True)
    Next

  End Sub

  ''' <summary>
  ''' Applies the MAPSTYLE setting: "RoadSide" switches the renderer to road fill only, and any
  ''' other value switches it off. It has no effect until a renderer exists.
  ''' </summary>
  Public Sub ResetMasterMapStyle()
    Dim c As Boolean = False
    If pelritoUtils.GetConfigSetting("MAPSTYLE") = "RoadSide" Then c = True
    If _mmRender IsNot Nothing Then _mmRender.SetRoadFillOnly(c)
  End Sub

  Private Sub ClearBufferBMP()
    If _bmpBuffer Is Nothing Then Exit Sub
    Dim g As Graphics = Graphics.FromImage(_bmpBuffer)
    g.Clear(Color.White)
    g.Dispose()
  End Sub

  Private Sub DrawWMSMapOnBuffer(ByVal sWMS As String)
  End Sub

  ''' <summary>
  ''' Narrows a list of WMS level folders to one. The level is reduced by one, clamped at 0 and
  ''' forced down to an even number, so zoom level 5 looks for "WMS4" and level 4 for "WMS2". The
  ''' last folder whose path contains that text wins, and the list is left untouched when none
  ''' matches.
  ''' </summary>
  Private Sub AcceptSingleBestTileLevel(ByVal sTiles As List(Of String), ByVal iLevel As Integer)
    Dim sFind As String = ""
    iLevel -= 1
    If iLevel < 0 Then iLevel = 0
    If pelritoUtils.isOdd(iLevel) Then iLevel -= 1

    Dim s As String
    For Each s In sTiles
      If s.Contains("WMS" & iLevel.ToString) Then sFind = s
    Next
    If sFind = "" Then Exit Sub
    sTiles.Clear()
    sTiles.Add(sFind)
  End Sub

  ''' <summary>
  ''' Full rebuild of the buffer: it clears to white, re-reads the annotation and icon settings,
  ''' then draws each dataset listed for the current zoom level and finally the job features. The
  ''' LEVELn setting is a comma list of folder names under _DataRoot.
  ''' </summary>
  Public Sub DrawMapOnBuffer()
    If bEnable = False Then Exit Sub
    ClearBufferBMP()
    Dim sMaxLevel As String = pelritoUtils.GetConfigSetting("MAXMAPANNO")
    If sMaxLevel <> "" Then
      _iMaxAnnoLevel = pelritoUtils.ToInt(sMaxLevel)
    End If

    Dim sPixHgt As String = pelritoUtils.GetConfigSetting("MAPANNOPIXHGT")
    If sPixHgt <> "" Then
      _ipixJobTextAnnoHgt = pelritoUtils.ToInt(sPixHgt)
    End If

    If pelritoUtils.GetConfigSetting("EXTRALARGEMAPICONS") = "True" Then
      _bExtraLargeMapIcons = True
    Else
      _bExtraLargeMapIcons = False
    End If

    ' Only levels 1 to 10 have dataset lists, so levels 0, 11 and 12 reuse the lists for 1 and 10.
    Dim i As Integer = _iScale
    If i < 1 Then i = 1
    If i > 10 Then i = 10

    Dim sL As String = "LEVEL" & CStr(i)
    Dim sMapFolder As String = pelritoUtils.GetSetting(sL, pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt", -1)
    Dim sINX As String = ""

    Addlog("Drawing Level:" & _iScale & "=" & sMapFolder)

    System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
    If sMapFolder <> "" Then
      Dim bAborted As Boolean
      ' getCharCount counts commas, so the loop runs once per field: "A,B" has one comma and gives
      ' two passes.
      For i = 0 To pelritoUtils.getCharCount(sMapFolder, ",")
        bAborted = False
        Dim fld As String = pelritoUtils.getCSVField(i, sMapFolder, ",")
        If IO.Directory.Exists(_DataRoot & "\" & fld) And Not bAborted Then
          Addlog("DataSet:" & fld)
          ' _RootInx is set before the call because the index drawer only searches for the centre
          ' tile when it is handed the root index itself.
          _RootInx = _DataRoot & "\" & fld & "\index.inx"
          If IO.File.Exists(_RootInx) Then
            DrawMapOnBuffer(_RootInx)
          Else
            Dim sTiles As List(Of String) = IO.Directory.GetDirectories(_DataRoot & "\" & fld).ToList
            ' A folder made of WMS level subfolders is cut down to the single level that best
            ' suits the zoom.
            If sTiles.Count > 1 AndAlso sTiles.First.Contains("\WMS") Then AcceptSingleBestTileLevel(sTiles, _iScale)
            ' A folder holding .GRP files directly is drawn as one vector dataset, and its
            ' subfolders are ignored.
            If pelritoUtils.GetFileCount(_DataRoot & "\" & fld, "*.GRP") > 0 Then
              sTiles.Clear()
              sTiles.Add(_DataRoot & "\" & fld)
            End If

            Dim s As String

            Dim sCallFile As String = ""
            For Each s In sTiles
              _RootInx = s & "\index.inx"
              sCallFile = s & "\servercall.txt"
              If IO.File.Exists(_RootInx) Then
                'is K-Dataset so continue as normal....
                Addlog("K-DataSet:" & _RootInx)
                DrawMapOnBuffer(_RootInx)
              ElseIf IO.File.Exists(sCallFile) Then
                'is WMS
                Addlog("WMS-DataSet:" & _RootInx)
                DrawWMSMapOnBuffer(sCallFile)
              Else
                'is presumed masterMap or masterMap/Zoomstack or masterMap3
                Addlog("MM-DataSet:" & s)
                AddMasterMapToBuffer(s)
              End If
            Next
          End If
        End If
        ' Clearing the anchor tile here stops one dataset's tile positions from being used to
        ' place the next dataset.
        tileCentreScreenTile = Nothing
      Next
    End If

    ' Job features go on last so they sit above every background layer.
    DrawJobOnBuffer()

    System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

  End Sub

  ''' <summary>
  ''' Draws job features on the buffer. If any translucent areas were found (line style 5 or area
  ''' style 3), it copies the buffer, draws those areas onto the copy and blends the copy back, so
  ''' they show as tinted overlays.
  ''' </summary>
  Private Sub DrawJobOnBuffer()
    If _jobFeatures Is Nothing Then Exit Sub
    Dim bTransparentAreas As Boolean = False
    DrawJobOnBuffer(bTransparentAreas)
    If Not _bmpFillBuffer Is Nothing Then
      _bmpFillBuffer.Dispose()
      _bmpFillBuffer = Nothing
    End If
    If bTransparentAreas Then
      _bmpFillBuffer = New Bitmap(_bmpBuffer)
      DrawJobAreasOnBuffer()
      AppendAlphaBlendFills()
    End If
  End Sub

  ''' <summary>
  ''' Shifts every point by the origin in place; arrays are references, so the caller's array
  ''' changes.
  ''' </summary>
  Private Sub ptArrayMove(ByVal ptArray() As Point, ByVal pOrigin As Point)
    Dim i As Integer
    For i = 0 To ptArray.GetLength(0) - 1
      ptArray(i).X += pOrigin.X
      ptArray(i).Y += pOrigin.Y
    Next
  End Sub


  ''' <summary>
  ''' One stroke of a loaded symbol: a fill mode and pixel offsets from the symbol's anchor point.
  ''' </summary>
  Public Class pelritoSymbolLines
    Public iFillMode As Integer
    Public listNodes As List(Of Point)
    Public Sub New(ByVal iFillmode As Integer, ByVal listNodes As List(Of Point))
      Me.iFillMode = iFillmode
      Me.listNodes = listNodes
    End Sub
  End Class

  ''' <summary>
  ''' Reads Symbols\&lt;number&gt;.XYZ from the forms folder, one stroke per line written as a mode
  ''' word then x,y pairs. "SOLID,0,0,5,0,5,5" becomes mode 2 with three points, and an unknown word
  ''' gives mode 0. A missing file gives a 12 px cross made of two strokes.
  ''' </summary>
  Private Function ReadShapeDefinition(ByVal iSymbolNum As Integer) As List(Of pelritoSymbolLines)
    Dim mylines As New List(Of pelritoSymbolLines)
    Dim sDefFile As String = pelrito.pelritoUtils.GetMyDaldarixFormsFolder & "\Symbols\" & iSymbolNum & ".XYZ"

    If Not IO.File.Exists(sDefFile) Then
      ' no definition file - draw a default cross
      Dim lst1 As New List(Of System.Drawing.Point)
      lst1.Add(New System.Drawing.Point(-6, -6))
      lst1.Add(New System.Drawing.Point(6, 6))
      mylines.Add(New pelritoSymbolLines(0, lst1))
      Dim lst2 As New List(Of System.Drawing.Point)
      lst2.Add(New System.Drawing.Point(6, -6))
      lst2.Add(New System.Drawing.Point(-6, 6))
      mylines.Add(New pelritoSymbolLines(0, lst2))
      Return mylines
    End If

    Dim ai As List(Of String) = pelrito.pelritoUtils.ReadAllLines(sDefFile)
    Dim s As String
    For Each s In ai
      Dim iMode As Integer = 0
      Dim points As New List(Of System.Drawing.Point)
      Dim aPoints() As String = s.Split(",")

      Select Case aPoints(0)
        Case "OPEN" : iMode = 0
        Case "HOLLOW" : iMode = 1
        Case "SOLID" : iMode = 2
        Case "WHITE" : iMode = 3
        Case "FILLED" : iMode = 4
      End Select
      Dim i As Integer
      For i = 1 To aPoints.Length - 1 Step (2)
        points.Add(New System.Drawing.Point(CInt(pelrito.pelritoUtils.ToDouble(aPoints(i))), CInt(pelrito.pelritoUtils.ToDouble(aPoints(i + 1)))))
      Next
      mylines.Add(New pelritoSymbolLines(iMode, points))
    Next
    Return mylines
  End Function

  ''' <summary>
  ''' Draws a symbol from &lt;number&gt;.BMP in the symbols folder, keeping the last bitmap between
  ''' calls on this instance. It returns False when the file does not exist, after dropping the
  ''' cached bitmap, so DrawSymbol can fall back to a vector shape.
  ''' </summary>
  Private Function DrawRasterSymbol(ByVal gBuffer As Graphics, ByVal iSymbolNum As Integer, ByVal c As Color, ByVal p As Point) As Boolean
    Static iNoSymb As Integer = -1
    Static BMPcache As Bitmap = Nothing
    Static iBMPSizePix As Single = 22.0!
    Static bBMPwhiteBackGound As Boolean = False
    Static crBMPbackGroundColour As Color

    If iSymbolNum <> iNoSymb Then
      If Not BMPcache Is Nothing Then
        BMPcache.Dispose()
        BMPcache = Nothing
      End If
      iNoSymb = -1
      Dim FilePath As String = _sBMPfolder & "\" & iSymbolNum & ".BMP"

      If System.IO.File.Exists(FilePath) = False Then
        Return False
      Else
        BMPcache = New Bitmap(FilePath.Replace("\", "/"))
        iNoSymb = iSymbolNum
        ' The backing disc radius is half the bitmap's diagonal: a 20 px wide bitmap gives
        ' sqrt(800)/2 = 14 before scaling by pixels().
        iBMPSizePix = pelritoUtils.pixels(CInt(Math.Sqrt(BMPcache.Width * BMPcache.Width * 2) / 2))

        crBMPbackGroundColour = BMPcache.GetPixel(0, 0)
        ' The top-left pixel decides the style: if any channel is below 250, the disc is filled
        ' with that corner colour and no ring is drawn; otherwise a white disc and a coloured ring
        ' of width pixels(3) frame the image.
        If crBMPbackGroundColour.R < 250 Or crBMPbackGroundColour.G < 250 Or crBMPbackGroundColour.B < 250 Then
          bBMPwhiteBackGound = True
        Else
          bBMPwhiteBackGound = False
        End If

      End If
    End If

    If bBMPwhiteBackGound = False Then
      Dim newDim As Integer = pelritoUtils.pixels(BMPcache.Width)
      gBuffer.FillEllipse(New SolidBrush(Color.White), p.X - iBMPSizePix, p.Y - iBMPSizePix, iBMPSizePix * 2, iBMPSizePix * 2)
      gBuffer.DrawImage(BMPcache, New Rectangle(CInt(p.X - newDim / 2), CInt(p.Y - newDim / 2), newDim, newDim), New Rectangle(0, 0, BMPcache.Width, BMPcache.Height), GraphicsUnit.Pixel)
      gBuffer.DrawEllipse(New Pen(c, pelritoUtils.pixels(3)), p.X - iBMPSizePix, p.Y - iBMPSizePix, iBMPSizePix * 2, iBMPSizePix * 2)
    Else
      Dim newDim As Integer = pelritoUtils.pixels(BMPcache.Width)
      Dim forGetPix As Single = iBMPSizePix
      gBuffer.FillEllipse(New SolidBrush(crBMPbackGroundColour), p.X - forGetPix, p.Y - forGetPix, forGetPix * 2, forGetPix * 2)
      gBuffer.DrawImage(BMPcache, New Rectangle(CInt(p.X - newDim / 2), CInt(p.Y - newDim / 2), newDim, newDim), New Rectangle(0, 0, BMPcache.Width, BMPcache.Height), GraphicsUnit.Pixel)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Scales offsets in place about the origin and rounds to whole pixels, so it must run before
  ''' ptArrayMove adds the anchor.
  ''' </summary>
  Private Sub ScalePointarray(ByRef ptArray() As Point, ByVal dFactor As Double)
    Dim i As Integer
    For i = 0 To ptArray.Length - 1
      ptArray(i).X = ptArray(i).X * dFactor
      ptArray(i).Y = ptArray(i).Y * dFactor
    Next
  End Sub

  ''' <summary>
  ''' Fixed 12 px radius ring drawn around highlighted points when enhanced selection display is on.
  ''' </summary>
  Private Sub DrawRing(ByVal gBuffer As Graphics, ByVal c As Color, ByVal p As Point)
    Dim heroHalfPix As Single = 12
    gBuffer.DrawEllipse(New Pen(c, 3), p.X - heroHalfPix, p.Y - heroHalfPix, heroHalfPix * 2, heroHalfPix * 2)
  End Sub

  ''' <summary>
  ''' The radius is in map units and converted with m2p, so 5 units at 0.5 per pixel gives a 10 px
  ''' radius.
  ''' </summary>
  Private Sub DrawPreviewCircle(ByVal gBuffer As Graphics, ByVal p As Point, ByVal dRad As Double)
    Dim c As Color = Color.DarkOrange
    Dim heroHalfPix As Single = m2p(dRad)
    gBuffer.DrawEllipse(New Pen(c, 3), p.X - heroHalfPix, p.Y - heroHalfPix, heroHalfPix * 2, heroHalfPix * 2)
  End Sub

  ''' <summary>
  ''' Draws symbol number iSymbolNum centred or anchored at p, with offsets in pixels. A raster
  ''' number with no bitmap falls back to the pin (1). A bitmap that is found leaves the number
  ''' unchanged, so for numbers above 1000 the loaded vector strokes are also drawn over it.
  ''' </summary>
  Private Sub DrawSymbol(ByVal gBuffer As Graphics, ByVal iSymbolNum As Integer, ByVal c As Color, ByVal p As Point)
    'symbols above 31 are tried as raster first...

    If iSymbolNum > 31 Then
      Dim bDrawn As Boolean = False
      bDrawn = DrawRasterSymbol(gBuffer, iSymbolNum, c, p)
      If bDrawn = False Then iSymbolNum = 1
    End If

    Dim SymbolFactor As Double = 1.0#
    ' Offsets are halved when pixels() does not map 2 to 2, and extra large icons multiply by 1.4,
    ' for example 0.5 * 1.4 = 0.7.
    If pelritoUtils.pixels(2) <> 2 Then SymbolFactor = 0.5
    If _bExtraLargeMapIcons Then SymbolFactor *= 1.4

    If iSymbolNum = 1 Then

      Dim ar As Point()
      Dim ar2 As Point()
      ReDim ar(6)

      ar(0) = New Point(-12, -24)
      ar(1) = New Point(0, 0)
      ar(2) = New Point(12, -24)
      ar(3) = New Point(8, -28)
      ar(4) = New Point(0, -30)
      ar(5) = New Point(-8, -28)
      ar(6) = New Point(-12, -24)

      ' ar2 refers to the same array as ar, so scaling and moving change ar too; that is harmless
      ' because ar is rebuilt with ReDim before it is used again.
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar2)

      ' ReDim makes a new array for the outline, leaving the already filled pin head as drawn; the
      ' pin's tip is at the anchor and the head sits above it.
      ReDim ar(10)
      ar(0) = New Point(-12, -24)
      ar(1) = New Point(0, 0)
      ar(2) = New Point(12, -24)
      ar(3) = New Point(8, -20)
      ar(4) = New Point(0, -18)
      ar(5) = New Point(-8, -20)
      ar(6) = New Point(-12, -24)
      ar(7) = New Point(-8, -28)
      ar(8) = New Point(0, -30)
      ar(9) = New Point(8, -28)
      ar(10) = New Point(12, -24)
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      gBuffer.DrawLines(New Pen(Color.Black), ar2)


    ElseIf iSymbolNum = 2 Then ' SQUARE
      Dim hh As Single = 6
      ' Squares scale their half-size before building the corners, so they skip ScalePointarray.
      hh *= SymbolFactor

      Dim ar As Point()
      ReDim ar(4)
      ar(0) = New Point(hh, hh)
      ar(1) = New Point(-hh, hh)
      ar(2) = New Point(-hh, -hh)
      ar(3) = New Point(hh, -hh)
      ar(4) = New Point(hh, hh)

      ptArrayMove(ar, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar)

      gBuffer.DrawPolygon(New Pen(Color.Black), ar)


    ElseIf iSymbolNum = 3 Then
      Dim hh As Single = 3
      hh *= SymbolFactor
      gBuffer.FillEllipse(New SolidBrush(c), p.X - hh, p.Y - hh, hh * 2, hh * 2)

    ElseIf iSymbolNum = 4 Then ' CONTROL Pt
      Dim hh As Single = 5
      hh *= SymbolFactor

      gBuffer.FillEllipse(New SolidBrush(c), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      gBuffer.DrawEllipse(New Pen(Color.Black, 1), p.X - hh, p.Y - hh, hh * 2, hh * 2)

    ElseIf iSymbolNum = 5 Then ' ROADNODE
      Dim ar As Point()
      ReDim ar(4)
      ar(0) = New Point(-8, 0)
      ar(1) = New Point(0, -12)
      ar(2) = New Point(8, 0)
      ar(3) = New Point(0, 12)
      ar(4) = New Point(-8, 0)

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar2)

      gBuffer.DrawPolygon(New Pen(Color.Black), ar2)

    ElseIf iSymbolNum = 6 Then ' SPOT
      Dim ar As Point()
      ReDim ar(2)
      ar(0) = New Point(0, -8)
      ar(1) = New Point(8, 8)
      ar(2) = New Point(-8, 8)

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar2)

      gBuffer.DrawPolygon(New Pen(Color.Black), ar2)

    ElseIf iSymbolNum = 7 Then ' SPROUT
      Dim ar As Point()
      ReDim ar(13)
      ar(0) = New Point(-10, -3)
      ar(1) = New Point(-3, -3)
      ar(2) = New Point(-3, -10)
      ar(3) = New Point(3, -10)
      ar(4) = New Point(3, -3)
      ar(5) = New Point(10, -3)
      ar(6) = New Point(10, 3)
      ar(7) = New Point(3, 3)
      ar(8) = New Point(3, 10)
      ar(9) = New Point(-3, 10)
      ar(10) = New Point(-3, 10)
      ar(11) = New Point(-3, 3)
      ar(12) = New Point(-10, 3)
      ar(13) = New Point(-10, -3)

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar2)
      gBuffer.DrawPolygon(New Pen(Color.Black), ar2)


    ElseIf iSymbolNum = 8 Then   'SAWIL STAR
      ' Star of 11 vertices alternating radius 10 and 4 at one-tenth turn steps from bearing pi;
      ' the eleventh vertex returns to the first and closes the outline.
      Dim ar(10) As Point
      Dim dbrg As Double = Math.PI
      Dim diam As Double
      For i As Integer = 0 To 10
        If pelritoUtils.isOdd(i) Then
          diam = 4
        Else
          diam = 10
        End If
        pelritoMaths.BrgDistCalc2D(0, 0, dbrg, diam, ar(i).X, ar(i).Y)
        dbrg += 2 * Math.PI / 10
      Next

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)

      gBuffer.FillPolygon(New SolidBrush(c), ar2)
      gBuffer.DrawPolygon(New Pen(Color.Black), ar2)

    ElseIf iSymbolNum = 9 Then

    ElseIf iSymbolNum = 10 Then ' BM
      Dim hh As Single = 5
      hh *= SymbolFactor
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)

    ElseIf iSymbolNum = 11 Then ' TBM
      Dim hh As Single = 4
      hh *= SymbolFactor
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      ' Doubling hh gives a second ring at twice the radius, 4 and 8 px before the size factor.
      hh += hh
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)

    ElseIf iSymbolNum = 12 Then
      Dim hh As Single = 6
      hh *= SymbolFactor
      Dim ar As Point()
      ReDim ar(4)
      ar(0) = New Point(hh, hh)
      ar(1) = New Point(-hh, hh)
      ar(2) = New Point(-hh, -hh)
      ar(3) = New Point(hh, -hh)
      ar(4) = New Point(hh, hh)
      ptArrayMove(ar, p)
      gBuffer.DrawPolygon(New Pen(c, 2), ar)

    ElseIf iSymbolNum = 13 Then
      Dim hh As Single = 5
      hh *= SymbolFactor
      gBuffer.FillEllipse(New SolidBrush(c), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      hh = 7
      hh *= SymbolFactor

      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)
    ElseIf iSymbolNum = 14 Then ' STAR via RISER
      ' A filled disc of radius 11 with a white cross cut into it; the cross has no outline.
      Dim hh As Single = 11
      hh *= SymbolFactor

      gBuffer.FillEllipse(New SolidBrush(c), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      Dim ar As Point()
      ReDim ar(13)
      ar(0) = New Point(-8, -3)
      ar(1) = New Point(-3, -3)
      ar(2) = New Point(-3, -8)
      ar(3) = New Point(3, -8)
      ar(4) = New Point(3, -3)
      ar(5) = New Point(8, -3)
      ar(6) = New Point(8, 3)
      ar(7) = New Point(3, 3)
      ar(8) = New Point(3, 8)
      ar(9) = New Point(-3, 8)
      ar(10) = New Point(-3, 8)
      ar(11) = New Point(-3, 3)
      ar(12) = New Point(-8, 3)
      ar(13) = New Point(-8, -3)

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      gBuffer.FillPolygon(New SolidBrush(Color.White), ar2)

    ElseIf iSymbolNum = 15 Then ' STAR via SAWN
      Dim hh As Single = 10
      hh *= SymbolFactor
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)

      Dim ar As Point()
      ReDim ar(12)
      ar(0) = New Point(-8, -3)
      ar(1) = New Point(-3, -3)
      ar(2) = New Point(-3, -8)
      ar(3) = New Point(3, -8)
      ar(4) = New Point(3, -3)
      ar(5) = New Point(9, -3)
      ar(6) = New Point(9, 3)
      ar(7) = New Point(3, 3)
      ar(8) = New Point(3, 9)
      ar(9) = New Point(-3, 9)
      ar(10) = New Point(-3, 3)
      ar(11) = New Point(-8, 3)
      ar(12) = New Point(-8, -3)

      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      gBuffer.FillPolygon(New SolidBrush(c), ar2)

    ElseIf iSymbolNum = 16 Then ' UNDERWATER / TUNNEL

      Dim hh As Single = 4
      hh *= SymbolFactor
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)

    ElseIf iSymbolNum = 17 Then ' PIC + pic

      Dim hh As Single = 8
      hh *= SymbolFactor
      gBuffer.DrawLine(New Pen(c, 2), p.X - hh, p.Y - hh, p.X + hh, p.Y + hh)

      gBuffer.DrawLine(New Pen(c, 2), p.X - hh, p.Y + hh, p.X + hh, p.Y - hh)

      gBuffer.DrawLine(New Pen(c, 2), p.X, p.Y + hh, p.X, p.Y - hh)

      gBuffer.DrawLine(New Pen(c, 2), p.X - hh, p.Y, p.X + hh, p.Y)

    ElseIf iSymbolNum = 18 Then ' GAT
      Dim hh As Single = 8
      hh *= SymbolFactor
      gBuffer.DrawEllipse(New Pen(c, 2), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      Dim ar As Point()
      ReDim ar(4)
      ' The wedges are built from an unscaled 8 and scaled afterwards, while the circle used the
      ' scaled hh directly.
      hh = 8
      ar(0) = New Point(0, 0)
      ar(1) = New Point(0, -hh)  'Top
      ar(2) = New Point(hh / 2 + 3, -hh / 2)  '3 Oclock
      ar(3) = New Point(hh, 0)
      ar(4) = New Point(0, 0)
      Dim ar2 As Point()
      ar2 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      gBuffer.FillPolygon(New SolidBrush(c), ar2)

      ReDim ar(4)
      ar(0) = New Point(0, 0)
      ar(1) = New Point(0, hh)
      ar(2) = New Point(-hh / 2 - 3, hh / 2) '9 Oclock
      ar(3) = New Point(-hh, 0)
      ar(4) = New Point(0, 0)

      Dim ar3 As Point()
      ar3 = ar
      If SymbolFactor <> 1 Then ScalePointarray(ar3, SymbolFactor)
      ptArrayMove(ar3, p)
      gBuffer.FillPolygon(New SolidBrush(c), ar3)

    ElseIf iSymbolNum = 19 Then ' PIT
      Dim hh As Single = 8
      hh *= SymbolFactor
      gBuffer.FillEllipse(New SolidBrush(c), p.X - hh, p.Y - hh, hh * 2, hh * 2)
      gBuffer.DrawEllipse(New Pen(Color.Black), p.X - hh, p.Y - hh, hh * 2, hh * 2)
    ElseIf iSymbolNum = -1 Then ' ARROW
      Dim ar() As System.Drawing.Point
      ReDim ar(5)
      ar(0) = New Point(-25, -22)
      ar(1) = New Point(-10, -20)
      ar(2) = New Point(0, -10)
      ar(3) = New Point(0, 10)
      ar(4) = New Point(10, 20)
      ar(5) = New Point(25, 22)
      Dim ar2 As Point()
      ar2 = ar

      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      ' A 7 px black stroke under a 5 px coloured one gives the arrow a dark edge.
      gBuffer.DrawLines(New Pen(Drawing.Color.Black, 7), ar2)
      gBuffer.DrawLines(New Pen(c, 5), ar2)

    ElseIf iSymbolNum = -2 Then
      Dim ar() As System.Drawing.Point
      ReDim ar(10)
      ar(0) = New Point(0, -24)
      ar(1) = New Point(14, -18)
      ar(2) = New Point(18, 0)
      ar(3) = New Point(14, 18)
      ar(4) = New Point(0, 24)
      ar(5) = New Point(-14, 18)
      ar(6) = New Point(-9, 10)
      ar(7) = New Point(-6, 0)
      ar(8) = New Point(-9, -10)
      ar(9) = New Point(-14, -18)
      ar(10) = New Point(0, -24)

      Dim ar2 As Point()
      ar2 = ar

      If SymbolFactor <> 1 Then ScalePointarray(ar2, SymbolFactor)
      ptArrayMove(ar2, p)
      gBuffer.FillPolygon(New SolidBrush(c), ar2)
      gBuffer.DrawLines(New Pen(Drawing.Color.Black, 2), ar2)


    ElseIf iSymbolNum > 1000 Then
      ' The definition file is read only when the symbol number changes, so alternating between
      ' two high numbers rereads each time.
      If iSymbolNum <> _iLoadedSymbolNumber Then
        If Not _myLoadedSymbol Is Nothing Then _myLoadedSymbol = Nothing
        _myLoadedSymbol = ReadShapeDefinition(iSymbolNum)
        _iLoadedSymbolNumber = iSymbolNum
      End If

      ' Loaded strokes are not scaled by SymbolFactor. Modes 2 and 4 fill with the colour, mode 3
      ' fills white, mode 0 draws a closed outline, modes 1 and 4 draw lines plus a closing edge,
      ' and modes 2 and 3 have no outline.
      For Each s As pelritoSymbolLines In _myLoadedSymbol
        Dim arNodes() As System.Drawing.Point = s.listNodes.ToArray
        ptArrayMove(arNodes, p)
        If s.iFillMode = 2 Or s.iFillMode = 4 Then
          gBuffer.FillPolygon(New SolidBrush(c), arNodes)
        ElseIf s.iFillMode = 3 Then
          gBuffer.FillPolygon(New SolidBrush(Color.White), arNodes)
        End If

        If s.iFillMode = 0 Then
          gBuffer.DrawPolygon(New Pen(c), arNodes)
        ElseIf s.iFillMode = 1 Or s.iFillMode = 4 Then
          gBuffer.DrawLines(New Pen(c), arNodes)
          gBuffer.DrawLine(New Pen(c), arNodes(arNodes.Length - 1).X, arNodes(arNodes.Length - 1).Y, arNodes(0).X, arNodes(0).Y)
        End If

      Next
    End If

  End Sub

  Private Sub DrawMapAnnotationText(ByVal gBuffer As Graphics, ByVal sText As String, ByVal c As Color, ByVal x As Integer, ByVal y As Integer, ByVal iPixHgt As Integer)
    gBuffer.DrawString(sText, New Font("Tahoma", pelritoUtils.FixedFontSize(iPixHgt), FontStyle.Regular), New SolidBrush(c), x, y)
  End Sub

  ''' <summary>
  ''' Builds label text for a feature. The "Preview" entry of the class's form file lists field
  ''' names separated by commas, and the first iMapAnno of them are looked up in the feature's JSON.
  ''' With Preview "Name,Type", iMapAnno 2 and only Name = "A1" set, the result is "A1 " with its
  ''' trailing separator. It returns "" when there is no form or no Preview entry.
  ''' </summary>
  Private Function GetMapAnnoText(ByVal iMapAnno As Byte, ByVal sClass As String, ByVal sJSON As String, ByVal bSingleLine As Boolean) As String
    Dim sFormPath As String = pelrito.pelritoUtils.GetFormFilePath(sClass)
    If Not IO.File.Exists(sFormPath) Then Return ""
    Dim sFORM As String = pelrito.pelritoUtils.ReadCompleteFile(sFormPath)
    Dim sPreview As String = pelrito.pelritoUtils.ExtractJSONfield("Preview", sFORM)
    If sPreview = "" Then Return ""
    GetMapAnnoText = ""
    Dim i As Integer
    For i = 0 To iMapAnno - 1
      Dim sField As String = pelrito.pelritoUtils.getCSVField(i, sPreview, ",")
      ' An empty name ends the list early, so asking for more fields than Preview holds is
      ' harmless.
      If sField = "" Then Exit For
      Dim s As String = pelrito.pelritoUtils.ExtractJSONfield(sField, sJSON)
      If s <> "" Then GetMapAnnoText &= s & If(bSingleLine, " ", Environment.NewLine)
    Next
  End Function

  ''' <summary>
  ''' Counts point features whose first node lies inside the current screen, used to decide whether
  ''' labels would crowd the view.
  ''' </summary>
  Private Function EstimateDensity()
    Dim ptTL As pelritoMaths.dPT = p2m(New Point(0, 0))
    Dim ptBR As pelritoMaths.dPT = p2m(New Point(_bmpCen.X * 2, _bmpCen.Y * 2))
    Dim f As pelritoDataEngine.pelritoFeature
    Dim i As Integer = 0
    For Each f In _jobFeatures
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then
        If f.NodeList(0).X < ptTL.X Then Continue For
        If f.NodeList(0).Y > ptTL.Y Then Continue For
        If f.NodeList(0).X > ptBR.X Then Continue For
        If f.NodeList(0).Y < ptBR.Y Then Continue For
        i += 1
      End If
    Next
    Return i
  End Function

  ''' <summary>
  ''' Draws one point feature: style 0 means the control-point dot (4), and jobs with more than 1000
  ''' features drawn at levels above 5 use the small dot (3). It then adds the control point name
  ''' and annotation text when annotation is allowed.
  ''' </summary>
  Private Sub DrawMapPoint(ByVal gBuffer As Graphics, ByVal f As pelritoDataEngine.pelritoFeature, ByVal bHighLight As Boolean)
    Dim iSymb As Integer

    Dim c As Color = f.FeatureColor
    If bHighLight Then c = pelritoUtils.GetHeroColor

    Dim pt As New pelritoMaths.dPT(f.NodeList(0).X, f.NodeList(0).Y)
    Dim pix As Point = m2p(pt)

    iSymb = f.FeatureStyle
    If iSymb = 0 Then iSymb = 4

    If _iScale > 5 And _jobFeatures.Count > 1000 Then
      iSymb = 3
    End If

    DrawSymbol(gBuffer, iSymb, c, pix)
    If bHighLight = True AndAlso _bEnhancedSelectionDisplay Then DrawRing(gBuffer, c, pix)

    If _bAnnoON And Not _bTooManyToAnno Then
      If iSymb = 6 AndAlso f.sCLASS = "Control Point" Then
        Dim sCtrlPtJSON As String = f.GetFullSourceData()
        Dim sCPname As String = pelritoUtils.ExtractJSONfield("CPName", sCtrlPtJSON)
        If sCPname <> "" Then DrawMapAnnotationText(gBuffer, sCPname, c, pix.X + pelritoUtils.pixels(8), pix.Y - pelritoUtils.pixels(8), 6)
      End If


      If f.iMapAnno > 0 Then

        ' Reads as (_bIncludesAnno = True) = False, that is "not yet seen". The first annotated
        ' point switches labels off for this pass and raises ANNOFOUND, and the next
        ' DrawJobOnBuffer pass then decides from density and zoom level.
        If _bIncludesAnno = True = False Then
          _bIncludesAnno = True
          _bTooManyToAnno = True
          RaiseEvent eProgress("ANNOFOUND")
        Else
          Dim sFeatureJSON As String = f.GetFullSourceData()
          Dim s As String = GetMapAnnoText(f.iMapAnno, f.sCLASS, sFeatureJSON, True)
          ' The label is offset up and right by the text height plus 4 px so it clears the symbol.
          If s <> "" Then DrawMapAnnotationText(gBuffer, s, c, pix.X + (pelritoUtils.pixels(_ipixJobTextAnnoHgt + 4)), pix.Y - (pelritoUtils.pixels(_ipixJobTextAnnoHgt + 4)), _ipixJobTextAnnoHgt)
        End If
      End If

    End If
  End Sub

  ''' <summary>
  ''' Draws a two-stroke arrowhead whose tip is at the given pixel. It works in a Y-up copy of the
  ''' pixel position, steps 18 px back along the reversed bearing, and puts the barb ends 10 px
  ''' either side of that point before flipping Y back to draw.
  ''' </summary>
  Private Sub AddArrow(ByVal gBuffer As Graphics, ByVal c As Color, ByVal pixX As Integer, ByVal pixY As Integer, ByVal dBrg As Double)
    Dim dR1 As New pelritoMaths.dPT(pixX, 0 - pixY)
    Dim dR2 As New pelritoMaths.dPT(0, 0)
    Dim dR3 As New pelritoMaths.dPT(0, 0)
    Dim dR4 As New pelritoMaths.dPT(0, 0)
    Dim dLen As Double = 10
    dBrg -= (Math.PI)
    pelritoMaths.BrgDistCalc2D(dR1.X, dR1.Y, dBrg, dLen * 1.8, dR2.X, dR2.Y)
    pelritoMaths.BrgDistCalc2D(dR2.X, dR2.Y, dBrg - (Math.PI / 2), dLen, dR3.X, dR3.Y)
    pelritoMaths.BrgDistCalc2D(dR2.X, dR2.Y, dBrg + (Math.PI / 2), dLen, dR4.X, dR4.Y)
    gBuffer.DrawLine(New Pen(c, 3), pixX, pixY, CSng(dR3.X), CSng(0 - dR3.Y))
    gBuffer.DrawLine(New Pen(c, 3), pixX, pixY, CSng(dR4.X), CSng(0 - dR4.Y))
  End Sub

  ''' <summary>
  ''' Draws a line or area feature: style 0 becomes 1, and highlighting forces the hero colour and
  ''' the wide style 2. Styles 6 and 7 add node markers or direction arrows, and annotation goes
  ''' near the first node for lines or left of the centre for areas.
  ''' </summary>
  Private Sub DrawMapPolyLine(ByVal gBuffer As Graphics, ByVal f As pelritoDataEngine.pelritoFeature, ByVal bHighlight As Boolean, ByVal bPolygon As Boolean)
    Dim c As Color = f.FeatureColor
    Dim iWid As Integer
    Dim iStyle As Integer = f.FeatureStyle
    If iStyle = 0 Then iStyle = 1

    If bHighlight Then
      c = pelritoUtils.GetHeroColor
      iStyle = 2
    End If

    Dim ptArray(f.NodeList.Count - 1) As Point
    Dim i As Integer
    For i = 0 To f.NodeList.Count - 1
      ptArray(i) = m2p(f.NodeList(i))
    Next

    DrawPolyLine(gBuffer, bPolygon, False, c, iStyle, ptArray)

    ' Style 6 marks each node after the first with a black square (2 px half-size, 4 on a PC) and
    ' the first node with a control-point dot.
    If iStyle = 6 Then
      Dim j As Integer
      For j = 1 To f.NodeList.Count - 1
        Dim x As Integer = 2
        If pelritoUtils.isPC Then x = 4
        gBuffer.FillRectangle(New SolidBrush(Color.Black), New Rectangle(ptArray(j).X - x, ptArray(j).Y - x, x * 2, x * 2))
      Next
      DrawSymbol(gBuffer, 4, c, ptArray(0))
    End If

    ' Style 7 puts an arrow at each segment's midpoint pointing from the earlier node to the later
    ' one.
    If iStyle = 7 Then
      Dim j As Integer
      For j = 1 To f.NodeList.Count - 1
        Dim dBrg As Double = pelritoMaths.GetBearing(f.NodeList(j - 1).X, f.NodeList(j - 1).Y, f.NodeList(j).X, f.NodeList(j).Y)
        AddArrow(gBuffer, c, (ptArray(j - 1).X + ptArray(j).X) / 2, (ptArray(j - 1).Y + ptArray(j).Y) / 2, dBrg)
      Next
    End If

    iWid = 6
    If pelritoUtils.isPC Then iWid = 3

    If f.iMapAnno > 0 Then
      Dim sFeatureJSON As String = f.GetFullSourceData()
      ' Lines get single-line labels and areas multi-line ones, since areas have room around their
      ' centre.
      Dim s As String = GetMapAnnoText(f.iMapAnno, f.sCLASS, sFeatureJSON, Not bPolygon)
      Dim pTl As New Point(ptArray.First.X + pelritoUtils.pixels(iWid), ptArray.First.Y - pelritoUtils.pixels(iWid))
      If bPolygon Then
        pTl = m2p(pelritoMaths.PolyCentre(f.NodeList))
        pTl.X -= pelritoUtils.pixels(iWid * 4)
        pTl.Y -= pelritoUtils.pixels(iWid)
      End If

      If s <> "" Then DrawMapAnnotationText(gBuffer, s, Color.Black, pTl.X, pTl.Y, iWid)
    End If

  End Sub

  ''' <summary>
  ''' Draws a red outline at dOffset map units beside a line feature. It is skipped when that offset
  ''' is under 3 px on screen. The first pass offsets both ends of each segment to one side and the
  ''' second pass walks back, so the same relative side falls on the other flank and the loop
  ''' closes.
  ''' </summary>
  Private Sub DrawMapPolyLineBufferZone(ByVal gBuffer As Graphics, ByVal f As pelritoDataEngine.pelritoFeature, ByVal dOffset As Double, ByVal bFill As Boolean)
    Dim c As Color = f.FeatureColor
    c = Color.Red
    If m2p(dOffset) < 3 Then Exit Sub

    Dim i As Integer

    ' Gives 4*(n-1) slots for n nodes, two per segment per pass: 3 nodes give ((2*2)-1)*2+1 = 7,
    ' that is 8 points. A single node gives an empty array, which DrawPolyLine ignores.
    Dim arrSize As Integer = ((f.NodeList.Count - 1) * 2) - 1
    arrSize = arrSize * 2
    arrSize += 1
    Dim ptArray(arrSize) As Point
    Dim arrIndex As Integer = 0

    Dim dBrg As Double = 0
    Dim dR1 As Double = (Math.PI / 2)

    For i = 0 To f.NodeList.Count - 2
      Dim pt1 As New pelritoMaths.dPT3d(0, 0, 0)

      dBrg = pelritoMaths.GetBearing(f.NodeList(i).X, f.NodeList(i).Y, f.NodeList(i + 1).X, f.NodeList(i + 1).Y)
      pelritoMaths.BrgDistCalc2D(f.NodeList(i).X, f.NodeList(i).Y, dBrg - dR1, dOffset, pt1.X, pt1.Y)
      ptArray(arrIndex) = m2p(pt1)
      arrIndex += 1
      pelritoMaths.BrgDistCalc2D(f.NodeList(i + 1).X, f.NodeList(i + 1).Y, dBrg - dR1, dOffset, pt1.X, pt1.Y)
      ptArray(arrIndex) = m2p(pt1)
      arrIndex += 1
    Next

    For i = f.NodeList.Count - 1 To 1 Step -1
      Dim pt2 As New pelritoMaths.dPT3d(0, 0, 0)
      dBrg = pelritoMaths.GetBearing(f.NodeList(i).X, f.NodeList(i).Y, f.NodeList(i - 1).X, f.NodeList(i - 1).Y)
      pelritoMaths.BrgDistCalc2D(f.NodeList(i).X, f.NodeList(i).Y, dBrg - dR1, dOffset, pt2.X, pt2.Y)
      ptArray(arrIndex) = m2p(pt2)
      arrIndex += 1
      pelritoMaths.BrgDistCalc2D(f.NodeList(i - 1).X, f.NodeList(i - 1).Y, dBrg - dR1, dOffset, pt2.X, pt2.Y)
      ptArray(arrIndex) = m2p(pt2)
      arrIndex += 1
    Next

    ' Style 3 draws a dashed outline when not filling, or a translucent fill with a black edge
    ' when bFill is True.
    DrawPolyLine(gBuffer, bFill, False, c, 3, ptArray)

  End Sub

  Public Function isClassSuppressed(ByVal sClass As String) As Boolean
    If _sSuppressewdLayers.Contains(sClass) Then Return True
    Return False
  End Function

  ''' <summary>
  ''' A "Complete" value of "No" wins over any _EDITTED marker in the same data.
  ''' </summary>
  Private Function isFeatureEditted(ByVal f As pelritoDataEngine.pelritoFeature) As Boolean
    Dim sData As String = f.GetFullSourceData
    If sData.Contains("Complete:" & Chr(34) & "No" & Chr(34)) Then Return False
    If sData.Contains("_EDITTED") Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Draws every visible job feature onto the buffer and reports through bTransparentAreas whether
  ''' any translucent areas were seen. Style 3 areas are not drawn here at all and are left for
  ''' DrawJobAreasOnBuffer.
  ''' </summary>
  Private Sub DrawJobOnBuffer(ByRef bTransparentAreas As Boolean)
    Dim g As Graphics = Graphics.FromImage(_bmpBuffer)
    ' p2m of pixel (0,0) gives the smallest X and largest Y on screen and the far corner gives the
    ' opposite, which is why the tests below compare Y in reverse.
    Dim ptBL As pelritoMaths.dPT = p2m(New Point(0, 0))
    Dim ptTR As pelritoMaths.dPT = p2m(New Point(_bmpCen.X * 2, _bmpCen.Y * 2))

    Dim f As pelritoDataEngine.pelritoFeature
    Dim sCaches As String = pelrito.pelritoUtils.GetMyDaldarixFolder & "\Cache\BUFFER.TXT"
    ' The buffer distance for style 4 and 5 lines is re-read from the cache file on every job
    ' redraw, so a changed value shows on the next redraw.
    _dCurrentBufferZone = pelrito.pelritoUtils.ToDouble(pelrito.pelritoUtils.ReadCompleteFile(sCaches))

    _bTooManyToAnno = False
    If _bIncludesAnno And _bAnnoON Then
      ' Labels are dropped for the pass when more than 100 points are on screen (250 on a PC) or
      ' when the zoom level is above the annotation limit.
      Dim iMaxPtsPerView As Integer = 100
      Dim iEstimatedPointsPerView As Integer = EstimateDensity()
      If pelrito.pelritoUtils.isPC() Then iMaxPtsPerView = 250

      If iEstimatedPointsPerView > iMaxPtsPerView Then _bTooManyToAnno = True

      If _iScale > _iMaxAnnoLevel Then _bTooManyToAnno = True
    End If

    For Each f In _jobFeatures
      If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For
      If _bShowOnlyNoEdittedField = True Then
        If isFeatureEditted(f) Then Continue For
      End If

      ' An empty FOID filter shows everything; any other value shows only that feature.
      If _sSingleDrawableFOID <> "" AndAlso f.sFOID <> _sSingleDrawableFOID Then Continue For

      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then

        If f.NodeList(0).X < ptBL.X Then Continue For
        If f.NodeList(0).Y > ptBL.Y Then Continue For
        If f.NodeList(0).X > ptTR.X Then Continue For
        If f.NodeList(0).Y < ptTR.Y Then Continue For

        DrawMapPoint(g, f, False)

      ElseIf f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYLINE Then

        ' Lines and areas are tested by bounding box, so a feature whose box touches the screen is
        ' drawn even if no part of it shows.
        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(f.NodeList)

        If r.pUR.X < ptBL.X Then Continue For
        If r.pLL.Y > ptBL.Y Then Continue For
        If r.pLL.X > ptTR.X Then Continue For
        If r.pUR.Y < ptTR.Y Then Continue For

        DrawMapPolyLine(g, f, False, False)

        If f.FeatureStyle = 4 Then DrawMapPolyLineBufferZone(g, f, _dCurrentBufferZone, False)

        If f.FeatureStyle = 5 Then bTransparentAreas = True

      ElseIf f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYGON Then


        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(f.NodeList)

        If r.pUR.X < ptBL.X Then Continue For
        If r.pLL.Y > ptBL.Y Then Continue For
        If r.pLL.X > ptTR.X Then Continue For
        If r.pUR.Y < ptTR.Y Then Continue For

        If f.FeatureStyle = 3 Then
          bTransparentAreas = True
        Else
          DrawMapPolyLine(g, f, False, True)
        End If

      End If
    Next

    g.Dispose()
  End Sub

  ''' <summary>
  ''' Draws translucent areas onto the fill copy: style 5 lines get a filled buffer zone (only an
  ''' outline on a PC), and style 3 areas get a tinted fill. Suppressed classes are skipped here as
  ''' in the main pass.
  ''' </summary>
  Private Sub DrawJobAreasOnBuffer()
    Dim g As Graphics = Graphics.FromImage(_bmpFillBuffer)

    Dim ptBL As pelritoMaths.dPT = p2m(New Point(0, 0))
    Dim ptTR As pelritoMaths.dPT = p2m(New Point(_bmpCen.X * 2, _bmpCen.Y * 2))

    Dim f As pelritoDataEngine.pelritoFeature
    For Each f In _jobFeatures
      If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For

      Dim bMakeTransparent As Boolean
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYLINE And f.FeatureStyle = 5 Then
        bMakeTransparent = True

        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(f.NodeList)
        If r.pUR.X < ptBL.X Then Continue For
        If r.pLL.Y > ptBL.Y Then Continue For
        If r.pLL.X > ptTR.X Then Continue For
        If r.pUR.Y < ptTR.Y Then Continue For

        If pelritoUtils.isPC Then bMakeTransparent = False
        DrawMapPolyLineBufferZone(g, f, _dCurrentBufferZone, bMakeTransparent)

      ElseIf f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYGON And f.FeatureStyle = 3 Then

        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(f.NodeList)
        If r.pUR.X < ptBL.X Then Continue For
        If r.pLL.Y > ptBL.Y Then Continue For
        If r.pLL.X > ptTR.X Then Continue For
        If r.pUR.Y < ptTR.Y Then Continue For

        DrawMapPolyLine(g, f, False, True)

      End If
    Next
    g.Dispose()
  End Sub

  ''' <summary>
  ''' Copies a file into a mirror folder tree made by renaming one folder in its path, creating the
  ''' target folder first and overwriting any earlier copy.
  ''' </summary>
  Private Sub CopyToExtractLocation(ByVal sJPGToExtract As String)
    Dim sNewFolder As String = sJPGToExtract.Replace("\OS Data\", "\OS Data Extract\")
    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sNewFolder))
    IO.File.Copy(sJPGToExtract, sNewFolder, True)
  End Sub

  ''' <summary>
  ''' Copies flen bytes from offset fpos of the bag file into a temp file named after the bag and
  ''' the tile, then points sJPG at it. An existing temp file is reused without reading the bag
  ''' again. It returns False only when the bag is missing, leaving sJPG as it was.
  ''' </summary>
  Private Function ExtractFromBag(ByVal sBAG As String, ByRef sJPG As String, ByVal fpos As Integer, ByVal flen As Integer) As Boolean
    If IO.File.Exists(sBAG) = False Then Return False
    Dim sTmp As String = _sMapTemp & "\" & IO.Path.GetFileNameWithoutExtension(sBAG) & "-" & IO.Path.GetFileName(sJPG)
    If IO.File.Exists(sTmp) = False Then
      Dim fs As New IO.FileStream(sBAG, IO.FileMode.Open, IO.FileAccess.Read)
      Dim fd As New IO.FileStream(sTmp, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
      Dim b(flen) As Byte
      fs.Position = fpos
      fs.Read(b, 0, flen)
      fd.Write(b, 0, flen)
      fs.Close()
      fd.Close()
    End If
    sJPG = sTmp
    Return True
  End Function

  ''' <summary>
  ''' From level 2 outward, an Overview\index.inx beside the given index is used instead when it
  ''' exists.
  ''' </summary>
  Private Function ModifyInxForOverview(ByVal sINX As String) As String
    If _iScale < 2 Then Return sINX
    Dim sNewInx As String = System.IO.Path.GetDirectoryName(sINX) & "\Overview\index.inx"
    If System.IO.File.Exists(sNewInx) Then Return sNewInx
    Return sINX
  End Function

  ''' <summary>
  ''' Places a tile by grid offset from the anchor tile instead of by its own coordinates, so
  ''' neighbours meet without rounding gaps. The first two fields of each file name, split on "." or
  ''' "x", are the grid indices. For an anchor at 10,20 drawn from (100,50) to (356,306), tile 11,19
  ''' starts at (356,-206).
  ''' </summary>
  Private Sub ModifyTilePosition(ByVal tileCentreScreenTile As TileInfo, ByVal tileCurrentTile As TileInfo, ByRef ptTileTL As Point, ByRef ptTileBR As Point)
    Dim sCurTile As String = tileCurrentTile.sFile.Replace(".", "x")
    Dim sCentTile As String = tileCentreScreenTile.sFile.Replace(".", "x")
    Dim iXtilediff As Integer = pelritoUtils.getCSVFieldN(0, sCurTile, "x") - pelritoUtils.getCSVFieldN(0, sCentTile, "x")
    Dim iYtilediff As Integer = pelritoUtils.getCSVFieldN(1, sCurTile, "x") - pelritoUtils.getCSVFieldN(1, sCentTile, "x")
    Dim ptCtrTl As Point = m2p(tileCentreScreenTile.dptTopLeft)
    Dim ptCtrbr As Point = m2p(tileCentreScreenTile.dptBottomRight)
    ptTileTL.X = ptCtrTl.X + (iXtilediff * (ptCtrbr.X - ptCtrTl.X))
    ptTileTL.Y = ptCtrTl.Y + (iYtilediff * (ptCtrbr.Y - ptCtrTl.Y))
    ptTileBR.X = ptTileTL.X + (ptCtrbr.X - ptCtrTl.X)
    ptTileBR.Y = ptTileTL.Y + (ptCtrbr.Y - ptCtrTl.Y)
  End Sub

  ''' <summary>
  ''' Searches the index tree for the tile strictly containing the view centre: entries with a "."
  ''' are tiles and others are subfolders searched through their own index.inx. A copy of the first
  ''' match goes into tileCentreScreenTile. A centre exactly on a tile edge matches nothing, and
  ''' tiles are then placed from their own coordinates.
  ''' </summary>
  Private Function FindCentreTileAnyWhere(ByRef tileCentreScreenTile As TileInfo, ByRef lstTileInfo As List(Of TileInfo), ByVal sINX As String) As Boolean
    Dim tileInfo As TileInfo
    For Each tileInfo In lstTileInfo
      If _dCen.X > tileInfo.dptTopLeft.X And _dCen.X < tileInfo.dptBottomRight.X AndAlso _dCen.Y > tileInfo.dptBottomRight.Y And _dCen.Y < tileInfo.dptTopLeft.Y Then
        If tileInfo.sFile.Contains(".") Then
          tileCentreScreenTile = New TileInfo(tileInfo.sFile, tileInfo.dptTopLeft, tileInfo.dptBottomRight, tileInfo.fpos, tileInfo.flen)
          Return True
        Else
          Dim sINXb As String = System.IO.Path.GetDirectoryName(sINX) & "\" & tileInfo.sFile & "\index.inx"
          Dim lstTileInfob As New List(Of TileInfo)
          LoadMappingINX(sINXb, lstTileInfob)
          If FindCentreTileAnyWhere(tileCentreScreenTile, lstTileInfob, sINXb) Then Return True
        End If
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Draws one tile index. Each line gives a file, top-left and bottom-right map corners, and an
  ''' offset and length inside the folder's .BAG file. Entries off screen are skipped, image entries
  ''' are stretched to their screen rectangle, and folder entries are drawn by recursion. The return
  ''' value says whether anything was drawn.
  ''' </summary>
  Private Function DrawMapOnBuffer(ByVal sINX As String) As Boolean
    If bEnable = False Then Exit Function
    If _bmpBuffer Is Nothing Then Exit Function
    Dim bAllow3dot As Boolean = False
    Dim bSuccess As Boolean = False
    Dim bRelocateTile As Boolean = False
    sINX = ModifyInxForOverview(sINX)
    ' Only index paths containing "MapTiles" are placed from the anchor tile.
    If sINX.Contains("MapTiles") Then
      bAllow3dot = True
    End If

    Dim lstTileInfo As New List(Of TileInfo)
    LoadMappingINX(sINX, lstTileInfo)

    If bAllow3dot Then
      ' The anchor is searched only at the root index, so nested calls reuse the root's anchor and
      ' tiles in every subfolder line up on one grid.
      If sINX = _RootInx Then FindCentreTileAnyWhere(tileCentreScreenTile, lstTileInfo, sINX)
      If Not tileCentreScreenTile Is Nothing Then
        bRelocateTile = True
      End If
    End If

    Dim sINXpath As String = IO.Path.GetDirectoryName(sINX)
    Dim sBAG As String = sINXpath & "\" & IO.Path.GetFileName(sINXpath) & ".BAG"

    RaiseEvent DebugMessage("SCREENpix " & _bmpCen.X * 2 & " = " & _bmpCen.Y * 2)

    Dim ptScreenTL As pelritoMaths.dPT = p2m(New Point(0, 0))
    Dim ptScreenBR As pelritoMaths.dPT = p2m(New Point(_bmpCen.X * 2, _bmpCen.Y * 2))

    RaiseEvent DebugMessage("SCREENm " & ptScreenTL.X & "," & ptScreenTL.Y & " to " & ptScreenBR.X & "," & ptScreenBR.Y)
    RaiseEvent DebugMessage("SCREEN SIZEm " & ptScreenBR.X - ptScreenTL.X & "," & ptScreenTL.Y - ptScreenBR.Y)

    Dim g As Graphics = Graphics.FromImage(_bmpBuffer)

    Dim bTilesDrawn As Boolean = False
    Dim bDoExtracts As Boolean = False
    Dim tileCurrentTile As TileInfo

    For Each tileCurrentTile In lstTileInfo
      RaiseEvent DebugMessage("TEST " & IO.Path.GetFileName(tileCurrentTile.sFile) & " = " & tileCurrentTile.dptTopLeft.X & "," & tileCurrentTile.dptTopLeft.Y)
      ' Tiles that lie wholly left of, above, right of or below the screen are skipped, compared
      ' in map units where Y grows upward.
      If tileCurrentTile.dptBottomRight.X < ptScreenTL.X Then Continue For
      If tileCurrentTile.dptBottomRight.Y > ptScreenTL.Y Then Continue For
      If tileCurrentTile.dptTopLeft.X > ptScreenBR.X Then Continue For
      If tileCurrentTile.dptTopLeft.Y < ptScreenBR.Y Then Continue For      'world coords for tile
      If tileCurrentTile.sFile.Contains(".") Then
        Dim ptTL As Point = m2p(tileCurrentTile.dptTopLeft) 'work out screen coords for tile.. tl and br
        Dim ptBR As Point = m2p(tileCurrentTile.dptBottomRight)
        If bRelocateTile Then ModifyTilePosition(tileCentreScreenTile, tileCurrentTile, ptTL, ptBR)
        RaiseEvent DebugMessage("DRAW " & IO.Path.GetFileName(tileCurrentTile.sFile) & " = " & tileCurrentTile.dptTopLeft.X & "," & tileCurrentTile.dptTopLeft.Y)

        Dim sJPG As String = sINXpath & "\" & tileCurrentTile.sFile
        ' An image missing from disk is taken from the folder's bag file when one exists.
        If Not IO.File.Exists(sJPG) Then
          'can be in bag file
          ExtractFromBag(sBAG, sJPG, tileCurrentTile.fpos, tileCurrentTile.flen)
        End If

        If IO.File.Exists(sJPG) Then
          ' A tile that fails to load or draw is left blank, and the remaining tiles still draw.
          Try
            If bDoExtracts Then CopyToExtractLocation(sJPG)
            bTilesDrawn = True
            ' Reloading is skipped when the same file was the last one loaded, which only helps
            ' when a tile repeats.
            If _sTileLoaded <> sJPG Then
              If _bmp IsNot Nothing Then
                _bmp.Dispose()
                _bmp = Nothing
              End If
              _bmp = New Bitmap(sJPG.Replace("\", "/"))
              _sTileLoaded = sJPG
            End If

            RaiseEvent DebugMessage("DRAW " & ptTL.X & "," & ptTL.Y)
            If bSuccess Then
              g.DrawImage(_bmp, New Rectangle(ptTL.X, ptTL.Y, _bmp.Width, _bmp.Height), New Rectangle(0, 0, _bmp.Width, _bmp.Height), GraphicsUnit.Pixel)
            Else
              Dim w As Integer = ptBR.X - ptTL.X
              Dim h As Integer = ptBR.Y - ptTL.Y
              g.DrawImage(_bmp, New Rectangle(ptTL.X, ptTL.Y, w, h), New Rectangle(0, 0, _bmp.Width, _bmp.Height), GraphicsUnit.Pixel)
            End If


          Catch ex As Exception

          End Try

        End If
      Else
        Dim sNextLevelDown As String = System.IO.Path.GetDirectoryName(sINX) & "\" & tileCurrentTile.sFile & "\index.inx"
        If DrawMapOnBuffer(sNextLevelDown) = True Then bTilesDrawn = True
      End If
    Next

    If bDoExtracts And bTilesDrawn Then CopyToExtractLocation(sINX)
    g.Dispose()
    g = Nothing

    Return bTilesDrawn
  End Function


  ''' <summary>
  ''' Rebuilds the whole buffer and asks for a repaint.
  ''' </summary>
  Public Sub FullRedraw()
    DrawMapOnBuffer()
    RaiseEvent Refresh()
  End Sub

  ''' <summary>
  ''' Redraws only the job features over the existing buffer without clearing it, so earlier drawing
  ''' stays underneath; use FullRedraw after features move or are removed.
  ''' </summary>
  Public Sub JobRedraw()
    DrawJobOnBuffer()
    RaiseEvent Refresh()
  End Sub

  ''' <summary>
  ''' Centres on the map point under the pen-down position, then zooms in one level.
  ''' </summary>
  Public Sub MouseDblClick()
    Dim pt As pelritoMaths.dPT = p2m(_pixPenDown)
    _dCen = pt
    Zoom("IN")
  End Sub

  ''' <summary>
  ''' Moves a list of points so that their average lands on (dNewX,dNewY), then rotates them about
  ''' that point by dRot. A positive dRot turns clockwise in Y-up map coordinates: with dRot = pi/2,
  ''' a point 1 unit east of the centre ends up 1 unit south. Z values are kept.
  ''' </summary>
  Private Function TransposePoly(ByVal dptsOriginal As List(Of pelritoMaths.dPT3d), ByVal dNewX As Double, ByVal dNewY As Double, ByVal dRot As Double)
    Dim i As Integer
    Dim dSumX As Double = 0
    Dim dSumY As Double = 0
    Dim dptListMoved As New List(Of pelritoMaths.dPT3d)

    For i = 0 To dptsOriginal.Count - 1
      dSumX += dptsOriginal(i).X
      dSumY += dptsOriginal(i).Y
    Next

    ' The average divides by the preview list's count; FinishPolyMove passes that same list, so it
    ' is the mean of the points being moved.
    Dim dCurrentcentroid_X As Double = dSumX / _PreviewLinear.Count()
    Dim dCurrentcentroid_Y As Double = dSumY / _PreviewLinear.Count()

    Dim dDiffx As Double = dNewX - dCurrentcentroid_X
    Dim dDiffy As Double = dNewY - dCurrentcentroid_Y

    For i = 0 To dptsOriginal.Count - 1
      Dim dTempx As Double = dptsOriginal(i).X + dDiffx
      Dim dTempy As Double = dptsOriginal(i).Y + dDiffy
      Dim dX As Double = dTempx - dNewX
      Dim dY As Double = dTempy - dNewY

      Dim disX As Double = dNewX + (Math.Cos(dRot) * dX) + (Math.Sin(dRot) * dY)
      Dim disY As Double = dNewY + (Math.Cos(dRot) * dY) - (Math.Sin(dRot) * dX)

      dptListMoved.Add(New pelritoMaths.dPT3d(disX, disY, dptsOriginal(i).Z))

    Next

    Return dptListMoved

  End Function

  ''' <summary>
  ''' Builds a rectangle with positive width and height from any two opposite corners.
  ''' </summary>
  Private Function mkGoodRectangle(ByVal p1 As Point, ByVal p2 As Point) As Rectangle
    mkGoodRectangle = New Rectangle(p1.X, p1.Y, Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
    If p2.X < p1.X Then mkGoodRectangle.X = p2.X
    If p2.Y < p1.Y Then mkGoodRectangle.Y = p2.Y
  End Function

  ''' <summary>
  ''' Replaces the selection with features inside the window between two map corners, given in any
  ''' order. Points count when their node is inside, except style 9, and lines or areas count when
  ''' any node is inside, so one crossing the window with no node in it is missed.
  ''' </summary>
  Private Function SelectFeaturesInWindow(ByVal pt1 As pelritoMaths.dPT, ByVal pt2 As pelritoMaths.dPT) As Integer
    Dim pix As Integer = pelritoUtils.pixels(25)
    If bDesktopApp = True Then pix = 16

    Dim bIsInside As Boolean = False
    Dim ptTL As New pelritoMaths.dPT(Math.Min(pt1.X, pt2.X), Math.Max(pt1.Y, pt2.Y))
    Dim ptBR As New pelritoMaths.dPT(Math.Max(pt1.X, pt2.X), Math.Min(pt1.Y, pt2.Y))

    _SelectedFeatures.Clear()

    Dim f As pelritoDataEngine.pelritoFeature
    For Each f In _jobFeatures
      If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then
        If f.FeatureStyle = 9 Then Continue For
        If f.NodeList(0).X < ptTL.X Then Continue For
        If f.NodeList(0).Y > ptTL.Y Then Continue For
        If f.NodeList(0).X > ptBR.X Then Continue For
        If f.NodeList(0).Y < ptBR.Y Then Continue For
        _SelectedFeatures.Add(f)

      ElseIf f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYGON Or f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYLINE Then
        bIsInside = False
        Dim nd As pelritoMaths.dPT3d
        For Each nd In f.NodeList
          If nd.X < ptTL.X Then Continue For
          If nd.Y > ptTL.Y Then Continue For
          If nd.X > ptBR.X Then Continue For
          If nd.Y < ptBR.Y Then Continue For
          bIsInside = True
        Next
        If bIsInside Then _SelectedFeatures.Add(f)
      End If
    Next

    Return _SelectedFeatures.Count
  End Function

  ''' <summary>
  ''' Snaps a click to the nearest job feature within the pick tolerance and replaces X and Y with
  ''' the snap position; 25 px at 0.5 units per pixel gives 12.5 units. It returns False and leaves
  ''' X and Y alone when nothing is found. It also replaces the selection.
  ''' </summary>
  Private Function SnapToFeature(ByRef X As Double, ByRef Y As Double) As Boolean
    Dim pix As Integer = pelritoUtils.pixels(25)
    If bDesktopApp = True Then pix = 16
    Dim bMightSnap As Boolean = False
    Dim ptOk As New pelritoMaths.dPT3d(0, 0, 0)
    Dim dDistPix As Double = p2m(pix)
    Dim ptTL As New pelritoMaths.dPT(X - dDistPix, Y + dDistPix)
    Dim ptBR As New pelritoMaths.dPT(X + dDistPix, Y - dDistPix)

    _SelectedFeatures.Clear()

    Dim f As pelritoDataEngine.pelritoFeature
    ' First pass: points within tolerance and line or area nodes within tolerance, with the last
    ' match in list order setting the snap position. Style 3 "Laser" areas are not selected by
    ' their nodes.
    For Each f In _jobFeatures
      If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then
        If f.FeatureStyle = 9 Then Continue For
        If f.NodeList(0).X < ptTL.X Then Continue For
        If f.NodeList(0).Y > ptTL.Y Then Continue For
        If f.NodeList(0).X > ptBR.X Then Continue For
        If f.NodeList(0).Y < ptBR.Y Then Continue For
        Dim dDist As Double = pelritoMaths.GetDist(f.NodeList(0).X, f.NodeList(0).Y, X, Y)
        If dDist < dDistPix Then
          _SelectedFeatures.Add(f)
          ptOk = f.NodeList(0)
        End If
      ElseIf f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYGON Or f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYLINE Then
        Dim bSnapSucceed As Boolean = False
        Dim nd As pelritoMaths.dPT3d
        For Each nd In f.NodeList
          Dim dDist As Double = pelritoMaths.GetDist(nd.X, nd.Y, X, Y)
          If dDist < dDistPix Then
            bSnapSucceed = True
            ptOk = nd
          End If
        Next

        If bSnapSucceed Then
          If f.FeatureStyle = 3 Then
            If f.sCLASS = "Laser" Then bSnapSucceed = False
          End If
        End If

        If bSnapSucceed = True Then _SelectedFeatures.Add(f)
        ' Any line or area in the job allows the edge pass, whether or not it was near the click.
        bMightSnap = True
      End If

    Next

    ' Second pass: nearness to a segment rather than a node, using chainage along the line. The
    ' click must fall within the line's length and within tolerance of it sideways, and the snap
    ' position is then the click itself.
    If _SelectedFeatures.Count = 0 And bMightSnap Then
      Dim pt As New pelritoMaths.dPT3d(X, Y, 0)     'XY of click....
      For Each f In _jobFeatures
        If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For
        If f.iFeaturetype > pelritoDataEngine.eFeatureType.POINT Then
          Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(f.NodeList)
          r.pLL.X -= dDistPix : r.pLL.Y -= dDistPix
          r.pUR.X += dDistPix : r.pUR.Y += dDistPix
          If pelritoMaths.is_between(pt, r.pLL, r.pUR) Then
            Dim dTotalDist As Double = pelritoMaths.CalcTotalLength(f.NodeList, False)
            Dim dToDist As Double = 0
            Dim dFromDist As Double = 0
            If pelritoMaths.CalcChainageDownLine(f.NodeList, pt, dToDist, dFromDist) Then
              If dToDist >= 0 And dToDist <= dTotalDist Then
                If Math.Abs(dFromDist) < dDistPix Then
                  _SelectedFeatures.Add(f)
                  ptOk.clone(pt)
                End If
              End If
            End If
          End If
        End If
      Next
    End If

    ' Third pass: an area containing the click. When several contain it the smallest area wins, so
    ' clicking inside nested areas picks the innermost.
    If _SelectedFeatures.Count = 0 And _bSelectAreasByInternalClick Then   'select an area by clicking inside it...ray detection.....
      Dim pt As New pelritoMaths.dPT3d(X, Y, 0)     'XY of click....
      For Each f In _jobFeatures
        If _sSuppressewdLayers.Count > 0 AndAlso isClassSuppressed(f.sCLASS) Then Continue For
        If f.iFeaturetype = pelritoDataEngine.eFeatureType.POLYGON Then
          If pelritoMaths.PointInActualPolygon(pt, f.NodeList) = True Then
            If _SelectedFeatures.Count = 0 Then
              _SelectedFeatures.Add(f)
            Else
              Dim dlast As Double = pelritoMaths.CalcTotalArea(_SelectedFeatures.First.NodeList)
              Dim dNew As Double = pelritoMaths.CalcTotalArea(f.NodeList)
              If dNew < dlast Then
                _SelectedFeatures.Clear()
                _SelectedFeatures.Add(f)
              End If
            End If
            ptOk.clone(pt)
          End If
        End If
      Next
    End If

    If _SelectedFeatures.Count = 0 Then Return False

    X = ptOk.X : Y = ptOk.Y
    Return True
  End Function

  ''' <summary>
  ''' Shows a message in the top-right box for five seconds; DrawDynamicBits removes it after that.
  ''' </summary>
  Public Sub ShowMessage(ByVal sMsg As String)
    _sDynamicMsg = sMsg
    _dtDynmicMsgShowTime = Date.Now
    RaiseEvent Refresh()
  End Sub

  ''' <summary>
  ''' Finds the preview node nearest the map point within 10 px. It moves the preview crosshair onto
  ''' that node and returns its index, or -1 when none is that close.
  ''' </summary>
  Private Function SelectClosestPreviewNode(ByVal dp As pelritoMaths.dPT) As Integer
    SelectClosestPreviewNode = -1
    Dim dDist As Double = p2m(10)
    Dim i As Integer = 0
    If _PreviewLinear Is Nothing Then Return -1
    For Each pt As pelritoMaths.dPT3d In _PreviewLinear
      Dim dThisDist As Double = pelritoMaths.GetDist(dp.X, dp.Y, pt.X, pt.Y)
      If dThisDist < dDist Then
        SetPreviewPoint(pt)
        SelectClosestPreviewNode = i
        dDist = dThisDist
      End If
      i += 1
    Next
    If SelectClosestPreviewNode = -1 Then Return -1
    RaiseEvent Refresh()
  End Function

  ''' <summary>
  ''' Moves the picked node by changing the stored node object's X and Y; an index outside the list
  ''' is ignored.
  ''' </summary>
  Private Sub ReplaceClosestPreviewNode(ByVal dp As pelritoMaths.dPT)
    If _iSelectedPreviewNode < 0 Or _iSelectedPreviewNode >= _PreviewLinear.Count Then Exit Sub
    Dim pt As pelritoMaths.dPT3d = _PreviewLinear.Item(_iSelectedPreviewNode)
    pt.X = dp.X : pt.Y = dp.Y
    RaiseEvent Refresh()
  End Sub

  Private Sub AddNewPreviewNode(ByVal dp As pelritoMaths.dPT)
    AddPreviewNode(1, New pelritoMaths.dPT3d(dp.X, dp.Y, 0))
    RaiseEvent Refresh()
  End Sub


  ''' <summary>
  ''' Pen down: no drag yet. A press within 20 px of the left edge starts a swipe watch.
  ''' </summary>
  Public Sub MouseDown(ByVal X As Integer, ByVal Y As Integer)
    ' The current point starts equal to the down point so a click with no move gives a zero offset
    ' in MouseUp.
    _pixPenDown = New Point(X, Y)
    _pixPenCurrent = _pixPenDown
    _Dragging = False
    _bSelectWindow = False
    _bLookoutForSwipe = X < pelritoUtils.pixels(20)
  End Sub

  ''' <summary>
  ''' A move over 5 px from the pen-down point with a button held starts a drag, a select window
  ''' when Shift is held. DrawMap draws nothing while dragging, so the drag is drawn here: a window
  ''' as a box over the buffer, a pan as the buffer shifted with the pen.
  ''' </summary>
  Public Sub MouseMove(ByVal X As Integer, ByVal Y As Integer, ByVal Button As MouseButtons, ByVal g As Graphics)
    If Button = MouseButtons.None Or bEnable = False Then Exit Sub
    _pixPenCurrent = New Point(X, Y)
    If Not _Dragging Then
      If Math.Abs(X - _pixPenDown.X) <= pelritoUtils.pixels(5) And Math.Abs(Y - _pixPenDown.Y) <= pelritoUtils.pixels(5) Then Exit Sub
      _Dragging = True
      ' Shift is read only when the drag starts, so pressing or releasing it later does not switch
      ' between panning and window select.
      _bSelectWindow = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End If
    Dim r As New Rectangle(0, 0, _bmpBuffer.Width, _bmpBuffer.Height)
    If _bZoomWindow Or _bSelectWindow Then
      g.DrawImage(_bmpBuffer, r, r, GraphicsUnit.Pixel)
      g.DrawRectangle(New Pen(pelritoUtils.GetHeroColor, 2), mkGoodRectangle(_pixPenDown, _pixPenCurrent))
    Else
      Dim dx As Integer = X - _pixPenDown.X
      Dim dy As Integer = Y - _pixPenDown.Y
      g.DrawImage(_bmpBuffer, New Rectangle(dx, dy, r.Width, r.Height), r, GraphicsUnit.Pixel)
      ' The strips uncovered by the shifted image are painted white: with dx = -30, a 30 px strip
      ' at the right edge.
      g.FillRectangle(Brushes.White, If(dx > 0, 0, r.Width + dx), 0, Math.Abs(dx), r.Height)
      g.FillRectangle(Brushes.White, 0, If(dy > 0, 0, r.Height + dy), r.Width, Math.Abs(dy))
    End If
  End Sub

  ''' <summary>
  ''' Finishes a press: it handles corner taps and left-edge swipes, completes a pan or zoom window,
  ''' or else treats the release as a click that snaps, selects or edits, depending on the state set
  ''' by MouseDown and MouseMove.
  ''' </summary>
  Public Sub MouseUp(ByVal X As Integer, ByVal Y As Integer)

    ' Taps in the top 72 px act as buttons: the left corner raises ExpandMenu and the right corner
    ' toggles GPS centring.
    If _Dragging = False And Y < 72 Then
      If X < 72 Then
        RaiseEvent ExpandMenu() : Exit Sub
      ElseIf X > _bmpCen.X * 2 - 72 Then
        ToggleAutoCentring()
        Exit Sub
      End If
    End If
    Dim pixCurrent As New System.Drawing.Point(X, Y)
    ' A press that began at the left edge and ended past half the width locks the screen and
    ' counts as no movement.
    If _bLookoutForSwipe And X > _bmpBuffer.Width / 2 Then
      pixCurrent = _pixPenDown
      RaiseEvent eLockScreen()
    End If
    _bLookoutForSwipe = False
    Dim ptDown As pelritoMaths.dPT = p2m(_pixPenDown)

    Dim pix As New System.Drawing.Point(pixCurrent.X - _pixPenDown.X, pixCurrent.Y - _pixPenDown.Y)


    ' Centre that keeps the ground under the pen following it: dragging 100 px right at 2.5 units
    ' per pixel moves the centre 250 units west.
    Dim ptNewCen As pelritoMaths.dPT = p2m(New System.Drawing.Point(_bmpCen.X - pix.X, _bmpCen.Y - pix.Y))
    If _Dragging And Not _bSelectWindow Then
      If _bZoomWindow Then
        SetAutoCentre(False)
        ' A zoom window centres on the midpoint of the box and takes the level from CalcBestScale,
        ' then one level closer when above level 1.
        Dim ptFandUC As New System.Drawing.Point((_pixPenDown.X + X) / 2, (_pixPenDown.Y + Y) / 2)
        Dim i As Integer = CalcBestScale(p2m(_pixPenDown), p2m(pixCurrent))
        If i > 1 Then i -= 1
        _dCen = p2m(ptFandUC)
        _iScale = i
        _dScaleppm = GetScaleForLevel(_iScale)
      Else
        ' Pans longer than a quarter of the screen in either direction turn GPS auto-centring off,
        ' so the map is not pulled back.
        If Math.Abs(_pixPenDown.X - X) > _bmpCen.X / 2 Or Math.Abs(_pixPenDown.Y - Y) > _bmpCen.Y / 2 Then
          SetAutoCentre(False)
        End If

        _dCen = ptNewCen
      End If
      _Dragging = False
      FullRedraw()
      RaiseEvent eProgress("DRAG COMPLETE")
    Else
      Dim bSnapSucceed As Boolean = False
      If Not _jobFeatures Is Nothing Then
        If _bSelectWindow = False Then
          If _bSnapOn Then
            ' SnapToFeature changes ptDown in place, so both edit modes and eMapClick see the
            ' snapped position.
            If SnapToFeature(ptDown.X, ptDown.Y) Then bSnapSucceed = True
          End If
        Else
          'select window
          Dim x1 As pelritoMaths.dPT = p2m(New Point(_pixPenDown.X, _pixPenDown.Y))
          Dim x2 As pelritoMaths.dPT = p2m(New Point(X, Y))

          If SelectFeaturesInWindow(x1, x2) > 0 Then bSnapSucceed = True
          _Dragging = False
          _bSelectWindow = False
        End If
        RaiseEvent Refresh()
      End If


      ' Mode 11 picks a node and moves to mode 12 only when one was within reach; the click is not
      ' reported to the host.
      If _iInternalClickMode = 11 Then
        _iSelectedPreviewNode = SelectClosestPreviewNode(ptDown)
        If _iSelectedPreviewNode >= 0 Then
          _iInternalClickMode = 12
        End If
        Exit Sub
      End If

      ' Mode 12 drops the picked node at the click and returns to picking.
      If _iInternalClickMode = 12 Then
        ReplaceClosestPreviewNode(ptDown)
        _iInternalClickMode = 11
        _iSelectedPreviewNode = -1
        Exit Sub
      End If

      ' Mode 13 appends the click as a new node and still reports it, marked as not snapped.
      If _iInternalClickMode = 13 Then
        AddNewPreviewNode(ptDown)
        RaiseEvent eMapClick(ptDown.X, ptDown.Y, False)
        Exit Sub
      End If

      ' A pending move and rotate ends at the click, which becomes the new centre of the shape.
      If _bDynamidPreviewHighlihghtDraw Then
        _bDynamidPreviewHighlihghtDraw = False
        FinishPolyMove(ptDown.X, ptDown.Y)
      End If
      RaiseEvent eMapClick(ptDown.X, ptDown.Y, bSnapSucceed)
    End If
  End Sub

#Region "Draw Map routines"
  ''' <summary>
  ''' Reads an index file into tile records, one per line as name, top-left x,y, bottom-right x,y,
  ''' bag offset and length. A missing file adds nothing.
  ''' </summary>
  Private Sub LoadMappingINX(ByVal sINX As String, ByVal lstTileInfo As List(Of TileInfo))
    Dim lstTileInfoLine As List(Of String)
    Dim sTileInfo As String
    Dim tileInfo As TileInfo
    If Not System.IO.File.Exists(sINX) Then Return
    lstTileInfoLine = pelritoUtils.ReadAllLines(sINX)
    For Each sTileInfo In lstTileInfoLine
      tileInfo = New TileInfo(pelritoUtils.getCSVField(0, sTileInfo, ","), New pelritoMaths.dPT(pelritoUtils.getCSVFieldN(1, sTileInfo, ","), pelritoUtils.getCSVFieldN(2, sTileInfo, ",")), New pelritoMaths.dPT(pelritoUtils.getCSVFieldN(3, sTileInfo, ","), pelritoUtils.getCSVFieldN(4, sTileInfo, ",")), pelritoUtils.getCSVFieldI(5, sTileInfo, ","), pelritoUtils.getCSVFieldI(6, sTileInfo, ","))
      lstTileInfo.Add(tileInfo)
    Next
  End Sub

  ''' <summary>
  ''' Pans a fixed 250 map units in the given direction at every zoom level, then redraws.
  ''' </summary>
  Public Sub MoveMap(ByVal sDirection As String)
    Dim dMoveDist As Double = 250

    Select Case sDirection
      Case "UP" : _dCen.Y += dMoveDist
      Case "RIGHT" : _dCen.X += dMoveDist
      Case "DOWN" : _dCen.Y -= dMoveDist
      Case "LEFT" : _dCen.X -= dMoveDist
    End Select
    DrawMapOnBuffer()
    RaiseEvent Refresh()
  End Sub
#End Region
#Region "Zoom"
  ''' <summary>
  ''' Map units per pixel for a level. The built-in table runs from 0.075 at level 0 to 800 at level
  ''' 12, and any other level gets 200. Custom scales clamp the level to 0..12. Level 0 is then
  ''' divided by _dLevel0Factor, so a factor of 4 gives 0.075 / 4 = 0.01875.
  ''' </summary>
  Private Function GetScaleForLevel(ByVal iScale As Integer) As Double
    Dim dScale As Double = 200
    If _bStandardZoomLevels Then
      Select Case iScale
        Case 0 : dScale = 0.075
        Case 1 : dScale = 0.125
        Case 2 : dScale = 0.25
        Case 3 : dScale = 0.5
        Case 4 : dScale = 1.0
        Case 5 : dScale = 2.5
        Case 6 : dScale = 5.0
        Case 7 : dScale = 12.5
        Case 8 : dScale = 50
        Case 9 : dScale = 100
        Case 10 : dScale = 200
        Case 11 : dScale = 400
        Case 12 : dScale = 800
      End Select
    Else
      If iScale < 0 Then iScale = 0
      If iScale > 12 Then iScale = 12

      dScale = _dCustomScales(iScale)
    End If

    If iScale = 0 Then dScale /= _dLevel0Factor
    Return dScale
  End Function

  ''' <summary>
  ''' Takes fields 1 and 2 of the index's first line, the first tile's top-left corner, as the new
  ''' centre, at level 4.
  ''' </summary>
  Private Function GetINXExtents(ByVal sINX As String, ByRef dCen As pelritoMaths.dPT, ByRef iScale As Integer) As Boolean
    Dim sr As New System.IO.StreamReader(sINX)
    Dim s As String = sr.ReadLine()
    sr.Close()

    dCen.X = CDbl(pelritoUtils.getCSVField(1, s, ","))
    dCen.Y = CDbl(pelritoUtils.getCSVField(2, s, ","))
    iScale = 4

    Return True
  End Function

  Private Sub CreateRender()
    _mmRender = New pelritoRender.clsVectorRender
    ResetMasterMapStyle()
  End Sub

  ''' <summary>
  ''' Centres on the middle of the overlay's extents at level 4, and returns False when the renderer
  ''' cannot read them.
  ''' </summary>
  Private Function GetGRPExtents(ByVal sGRP As String, ByRef dCen As pelritoMaths.dPT, ByRef iScale As Integer) As Boolean
    If _mmRender Is Nothing Then
      CreateRender()
    End If

    Dim ptTL As New pelritoMaths.dPT(0, 0)
    Dim ptBR As New pelritoMaths.dPT(0, 0)
    If Not pelritoRender.clsVectorRender.GetOverlayExtents(sGRP, ptTL.X, ptTL.Y, ptBR.X, ptBR.Y) Then
      Return False
    End If
    dCen.X = (ptTL.X + ptBR.X) / 2
    dCen.Y = (ptTL.Y + ptBR.Y) / 2
    iScale = 4

    Return True
  End Function

  ''' <summary>
  ''' Accepts "IN", "OUT", a level of one or two digits, "x,y", "x,y,level", or a .GRP or .INX path
  ''' to centre on. It then recomputes the scale, rebuilds the buffer and raises Refresh and ZOOM
  ''' COMPLETE.
  ''' </summary>
  Public Sub Zoom(ByVal sDirection As String)
    If sDirection = "IN" Then
      ' Past level 0, zooming in keeps the level and doubles the level-0 divisor instead, and
      ' zooming out halves it back to 1 before the level rises again.
      If _iScale = 0 Then
        _dLevel0Factor *= 2
      End If
      If _iScale > 0 Then _iScale -= 1
    ElseIf sDirection = "OUT" Then
      If _iScale = 0 And _dLevel0Factor > 1.0# Then
        _dLevel0Factor /= 2
      ElseIf _iScale < 12 Then
        _iScale += 1
      End If
    ElseIf sDirection.Length <= 2 Then
      If pelritoUtils.ToInt(sDirection) > 0 Then _iScale = Convert.ToInt16(sDirection)
    ElseIf pelritoUtils.getCharCount(sDirection, ",") = 1 Then
      _dCen.X = CDbl(pelritoUtils.getCSVFieldN(0, sDirection, ","))
      _dCen.Y = CDbl(pelritoUtils.getCSVFieldN(1, sDirection, ","))
    ElseIf pelritoUtils.getCharCount(sDirection, ",") = 2 Then    '' center point....
      _dCen.X = CDbl(pelritoUtils.getCSVFieldN(0, sDirection, ","))
      _dCen.Y = CDbl(pelritoUtils.getCSVFieldN(1, sDirection, ","))
      _iScale = Convert.ToInt16(pelritoUtils.getCSVFieldN(2, sDirection, ","))

    ElseIf sDirection.ToUpper.EndsWith(".GRP") Then
      ' A path whose extents cannot be read leaves the view unchanged without redrawing.
      If GetGRPExtents(sDirection, _dCen, _iScale) = False Then Exit Sub
    ElseIf sDirection.ToUpper.EndsWith(".INX") Then
      If GetINXExtents(sDirection, _dCen, _iScale) = False Then Exit Sub
    End If

    _dScaleppm = GetScaleForLevel(_iScale)
    DrawMapOnBuffer()
    RaiseEvent Refresh()
    RaiseEvent eProgress("ZOOM COMPLETE")
  End Sub

  ''' <summary>
  ''' Zooms to fit the rectangle between two map corners given in any order, centring on its middle.
  ''' </summary>
  Public Sub ZoomWindow(ByVal p1 As pelritoMaths.dPT, ByVal p2 As pelritoMaths.dPT)
    Dim d As Double
    If p2.X < p1.X Then d = p1.X : p1.X = p2.X : p2.X = d
    If p2.Y < p1.Y Then d = p1.Y : p1.Y = p2.Y : p2.Y = d
    _iScale = CalcBestScale(p1, p2)
    _dCen.X = (p1.X + p2.X) / 2
    _dCen.Y = (p1.Y + p2.Y) / 2
    _dScaleppm = GetScaleForLevel(_iScale)

    DrawMapOnBuffer()
    RaiseEvent Refresh()
  End Sub
#End Region

  ''' <summary>
  ''' The centre is always updated, but the buffer is rebuilt only when its size changes; a new
  ''' buffer is transparent until a draw clears it.
  ''' </summary>
  Public Sub Resize(ByVal Width As Integer, ByVal Height As Integer)
    _bmpCen.X = Width / 2
    _bmpCen.Y = Height / 2
    If Not _bmpBuffer Is Nothing Then
      If _bmpBuffer.Width = Width And _bmpBuffer.Height = Height Then
        Exit Sub
      End If
      _bmpBuffer.Dispose()
      _bmpBuffer = Nothing
      GC.Collect()
    End If
    _bmpBuffer = New Bitmap(Width, Height)
  End Sub

  ''' <summary>
  ''' Creates a subfolder named after each .TXT file in the mapping folder, so each file has a
  ''' matching folder of the same name.
  ''' </summary>
  Private Sub BuildWMSCustomFolders(ByVal sMappingFolder As String)
    If Not IO.Directory.Exists(sMappingFolder) Then Exit Sub

    Dim ai() As String = IO.Directory.GetFiles(sMappingFolder, "*.TXT")
    If ai.Count < 1 Then Exit Sub

    Dim s As String
    For Each s In ai
      IO.Directory.CreateDirectory(sMappingFolder & "\" & IO.Path.GetFileNameWithoutExtension(s))
    Next
  End Sub

  Public Sub SetDataRoot(ByVal sFolder As String)
    _DataRoot = sFolder
    _RootInx = _DataRoot & "\index.inx"
    BuildWMSCustomFolders(sFolder)
  End Sub

  ''' <summary>
  ''' Turning centring on while a GPS fix exists recentres on it at once with a full redraw.
  ''' </summary>
  Public Sub SetAutoCentre(ByVal bON As Boolean)
    _bAutoCentre = bON
    If bON = True And _LastGPS.X > 1 Then
      _dCen = _LastGPS
      FullRedraw()
    End If
  End Sub

  Public Function GetAutoCentre() As Boolean
    Return _bAutoCentre
  End Function

  ''' <summary>
  ''' Always returns True, so DrawGPS uses the call itself to record that a recentre is needed.
  ''' </summary>
  Private Function ScrollMap(ByRef dNewGPS As pelritoMaths.dPT, ByVal dXscroll As Double, ByVal dYscroll As Double) As Boolean
    dNewGPS.X += dXscroll
    dNewGPS.Y += dYscroll
    Return True
  End Function

#Region "DrawRobe"

  ''' <summary>
  ''' Fills a four-point closed triangle with its tip at X,Y and base corners pixSize away at 145
  ''' degrees either side of the bearing.
  ''' </summary>
  Private Sub GenerateTriangle(ByVal ptArray() As Point, ByVal X As Integer, ByVal Y As Integer, ByVal pixSize As Integer, ByVal dBrg As Double)
    Dim nx, ny As Double
    ptArray(0).X = X : ptArray(0).Y = Y
    pelritoMaths.pixBrgDistCalc2D(X, Y, dBrg + pelritoMaths.asRads(145), pixSize, nx, ny)
    ptArray(1).X = nx : ptArray(1).Y = ny
    pelritoMaths.pixBrgDistCalc2D(X, Y, dBrg + pelritoMaths.asRads(-145), pixSize, nx, ny)
    ptArray(2).X = nx : ptArray(2).Y = ny
    ptArray(3) = ptArray(0)
  End Sub

  ''' <summary>
  ''' A circle of diameter pixSize with four arms running from 4 px off the centre out to pixSize,
  ''' leaving a gap at the middle.
  ''' </summary>
  Private Sub DrawStaticCrossHair(ByVal g As Graphics, ByVal p As Point, ByVal C As Color, ByVal pixSize As Integer, ByVal iPenWid As Integer)

    Dim pixHalfSize As Integer = pixSize / 2
    g.DrawEllipse(New Pen(C, 3 * iPenWid), p.X - pixHalfSize, p.Y - pixHalfSize, pixSize, pixSize)
    g.DrawLine(New Pen(C, iPenWid), p.X - pixSize, p.Y, p.X - 4, p.Y)
    g.DrawLine(New Pen(C, iPenWid), p.X + 4, p.Y, p.X + pixSize, p.Y)
    g.DrawLine(New Pen(C, iPenWid), p.X, p.Y - pixSize, p.X, p.Y - 4)
    g.DrawLine(New Pen(C, iPenWid), p.X, p.Y + 4, p.X, p.Y + pixSize)
  End Sub

  ''' <summary>
  ''' Draws the GPS marker on the caller's Graphics. It stores accuracy and satellites, repairs the
  ''' area under the previous marker from the buffer, redraws the overlays and then draws the new
  ''' marker. Accuracy above 999 only erases the old marker and leaves _LastGPS unchanged.
  ''' </summary>
  Public Sub DrawGPS(ByVal g As Graphics, ByVal X As Double, ByVal Y As Double, ByVal dAcc As Double, ByVal dBrg As Double, ByVal iSat As Integer)
    Dim dGPS As New pelritoMaths.dPT(X, Y)
    Dim pix As Point = m2p(dGPS)

    Dim pixLast As Point = m2p(_LastGPS)
    Dim pixRadSpot As Integer = pelritoUtils.pixels(20)
    Dim pixBorder As Integer = pelritoUtils.pixels(50)

    _dGPSAcc = dAcc
    _iGPSSats = iSat

    If _Dragging Then Exit Sub

    If dAcc > 999 Then
      DrawMap(g, pixLast.X - pixRadSpot - 4, pixLast.Y - pixRadSpot - 4, (pixRadSpot * 2) + 8, (pixRadSpot * 2) + 8)
      DrawDynamicBits(g)
      Exit Sub
    End If

    ' A marker within 50 px of an edge moves the view so the fix sits 55 px from the opposite
    ' edge. On a 480 px wide screen a fix near the left edge ends up at x = 425. That path redraws
    ' the buffer and returns before _LastGPS is updated.
    If _bAutoCentre Then
      Dim bCentred As Boolean = False
      If pix.X < pixBorder Then bCentred = ScrollMap(dGPS, -p2m(_bmpCen.X - (pixBorder + 5)), 0)
      If pix.X > _bmpCen.X * 2 - pixBorder Then bCentred = ScrollMap(dGPS, p2m(_bmpCen.X - (pixBorder + 5)), 0)
      If pix.Y < pixBorder Then bCentred = ScrollMap(dGPS, 0, p2m(_bmpCen.Y - (pixBorder + 5)))
      If pix.Y > _bmpCen.Y * 2 - pixBorder Then bCentred = ScrollMap(dGPS, 0, -p2m(_bmpCen.Y - (pixBorder + 5)))
      If bCentred Then
        _dCen = dGPS
        DrawMapOnBuffer()
        RaiseEvent Refresh()
        Exit Sub
      End If
    End If

    If _bFullScreenXhair Then
      DrawMap(g)
    Else
      DrawMap(g, pixLast.X - pixRadSpot - 4, pixLast.Y - pixRadSpot - 4, (pixRadSpot * 2) + 8, (pixRadSpot * 2) + 8)
    End If
    DrawDynamicBits(g)

    If _bFullScreenXhair Then
      g.DrawLine(New Pen(Color.Red, 2), pix.X, 0, pix.X, _bmpCen.Y * 2)
      g.DrawLine(New Pen(Color.Red, 2), 0, pix.Y, _bmpCen.X * 2, pix.Y)
    End If

    ' A bearing of zero or less counts as no heading and gives the plain crosshair; otherwise a
    ' disc with a heading line, a half-length cross line and a triangle at the heading end.
    If dBrg <= 0 Then
      DrawStaticCrossHair(g, pix, Color.Blue, pixRadSpot, 1)
    Else
      Dim pixHalfRadSpot As Integer = pixRadSpot / 2
      g.FillEllipse(New SolidBrush(Color.White), pix.X - pixHalfRadSpot, pix.Y - pixHalfRadSpot, pixRadSpot, pixRadSpot)
      g.DrawEllipse(New Pen(Color.Blue, 3), pix.X - pixHalfRadSpot, pix.Y - pixHalfRadSpot, pixRadSpot, pixRadSpot)

      Dim px2, py2 As Integer
      pelritoMaths.pixBrgDistCalc2D(pix.X, pix.Y, dBrg, pixRadSpot, px2, py2)
      Dim pdX As Integer = px2 - pix.X
      Dim pdY As Integer = py2 - pix.Y
      g.DrawLine(New Pen(Color.Blue, 1), pix.X - pdX, pix.Y - pdY, pix.X + pdX, pix.Y + pdY)
      pdX = pdX / 2 : pdY = pdY / 2
      ' (pdY, -pdX) is the heading vector turned a quarter turn, so this line crosses the heading
      ' line at right angles.
      g.DrawLine(New Pen(Color.Blue, 1), pix.X - pdY, pix.Y + pdX, pix.X + pdY, pix.Y - pdX)

      Dim arTriangle(3) As Point
      GenerateTriangle(arTriangle, px2, py2, pixHalfRadSpot + 2, dBrg)
      g.FillPolygon(New SolidBrush(Color.Blue), arTriangle)
    End If

    _LastGPS = dGPS
  End Sub

#End Region

  Public Function GetLastGPS() As pelritoMaths.dPT
    Return _LastGPS
  End Function

  ''' <summary>
  ''' Stores a reference to the data engine's list, so later edits to that list appear on the next
  ''' redraw.
  ''' </summary>
  Public Sub SetJobFeatureList(ByVal DataEngineJobFeatures As List(Of pelritoDataEngine.pelritoFeature))
    _jobFeatures = DataEngineJobFeatures
  End Sub

  Public Sub SetPreviewPoint(ByVal pt As pelritoMaths.dPT3d)
    _PreviewPoint = pt
    RaiseEvent Refresh()
  End Sub


  ''' <summary>
  ''' Each "|"-separated geometry becomes a temporary feature in the selection, named F1, F2 and so
  ''' on, so DrawDynamicBits draws them highlighted. Any earlier selection is cleared first.
  ''' </summary>
  Public Sub SetPreviewPolyLines(ByVal sGEOMLists As String)
    Dim aLines() As String = sGEOMLists.Split("|")
    Dim i As Integer = 1
    ClearSelectedFeature()

    For Each sl As String In aLines
      Dim fx As New pelritoDataEngine.pelritoFeature("CL", "F" & i, sl, "1,Red", -1)
      _SelectedFeatures.Add(fx)
      i += 1
    Next
    RaiseEvent Refresh()
  End Sub

  Public Function GetPreviewPoint() As pelritoMaths.dPT3d
    Return _PreviewPoint
  End Function

  ''' <summary>
  ''' No selection gives Nothing, and one feature or more than ten gives the first. Between two and
  ''' ten, each feature is offered in turn: Yes picks it, No moves on, and Cancel or refusing all
  ''' gives Nothing.
  ''' </summary>
  Public Function GetSelectedFeature() As pelritoDataEngine.pelritoFeature
    Dim f As pelritoDataEngine.pelritoFeature
    If _SelectedFeatures.Count = 0 Then Return Nothing
    If _SelectedFeatures.Count = 1 Then Return _SelectedFeatures.First
    If _SelectedFeatures.Count > 10 Then Return _SelectedFeatures.First

    For Each f In _SelectedFeatures
      Dim s As String = f.GetPreviewText(True, 1)
      Dim dlgResult As DialogResult = MessageBox.Show("Select " & f.sCLASS & " " & Environment.NewLine & f.sFOID & Environment.NewLine & s, "Multiple Records Selected", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
      If dlgResult = DialogResult.Cancel Then Return Nothing
      If dlgResult = DialogResult.Yes Then Return f
    Next
    Return Nothing
  End Function

  Public Function GetLastFeature() As pelritoDataEngine.pelritoFeature
    If _jobFeatures.Count = 0 Then Return Nothing
    Return _jobFeatures.Last
  End Function

  Public Function GetAllSelectedFeatures() As List(Of pelritoDataEngine.pelritoFeature)
    Return _SelectedFeatures
  End Function


  ''' <summary>
  ''' Same choice as GetSelectedFeature but over point features only; a single selected point is
  ''' returned without asking.
  ''' </summary>
  Public Function GetSelectedFeaturePointOnly() As pelritoDataEngine.pelritoFeature
    Dim f As pelritoDataEngine.pelritoFeature
    If _SelectedFeatures.Count = 0 Then Return Nothing
    Dim iNoPoints As Integer = 0
    For Each f In _SelectedFeatures
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then iNoPoints += 1
    Next
    For Each f In _SelectedFeatures
      If f.iFeaturetype = pelritoDataEngine.eFeatureType.POINT Then
        If iNoPoints = 1 Then Return f
        Dim dlgResult As DialogResult = MessageBox.Show("Select " & f.sCLASS & " " & f.sFOID, "Multiple Records Selected", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If dlgResult = DialogResult.Cancel Then Return Nothing
        If dlgResult = DialogResult.Yes Then Return f
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Function codes: 0 clears every preview, -1 removes the last node, 1 appends pt, 2 marks the
  ''' preview as a polygon, 3 shows nodes as dots, 4 shows two circles with radii pt.X and pt.Y, and
  ''' 100 empties the snapped line. It returns the node count, or 1 when no preview list exists.
  ''' </summary>
  Public Function AddPreviewNode(ByVal iFunc As Integer, ByVal pt As pelritoMaths.dPT3d, Optional ByVal bRefresh As Boolean = True) As Integer
    If iFunc = 0 Then
      _bPreviewAsPoints = False
      _bPreviewAsCircles = False
      _PreviewIsPolyGon = False
      _bPreviewHighlihghtNodes = False
      If Not _PreviewLinear Is Nothing Then
        _PreviewLinear.Clear()
        _PreviewLinear = Nothing
      End If
      SetPreviewPoint(Nothing)
    ElseIf iFunc = -1 Then 'remove last
      If _PreviewLinear Is Nothing Then Return 0
      If _PreviewLinear.Count = 0 Then Return 0
      _PreviewLinear.RemoveAt(_PreviewLinear.Count - 1)
    ElseIf iFunc = 1 Then
      If _PreviewLinear Is Nothing Then _PreviewLinear = New List(Of pelritoMaths.dPT3d)
      _PreviewLinear.Add(pt)
    ElseIf iFunc = 2 Then
      _PreviewIsPolyGon = True
    ElseIf iFunc = 3 Then
      _bPreviewAsPoints = True
    ElseIf iFunc = 4 Then
      _bPreviewAsPoints = True
      _bPreviewAsCircles = True
      _dRadPreview1 = pt.X
      _dRadPreview2 = pt.Y
    ElseIf iFunc = 100 Then
      _SnappedLinear.Clear()
    End If
    If bRefresh Then RaiseEvent Refresh()
    If Not _PreviewLinear Is Nothing Then Return _PreviewLinear.Count
    Return 1
  End Function

  Public Sub ClearSelectedFeature()
    _SelectedFeatures.Clear()
  End Sub

  Public Sub SetSelectedFeature(ByVal f As pelritoDataEngine.pelritoFeature)
    _SelectedFeatures.Clear()
    _SelectedFeatures.Add(f)
  End Sub

  Public Function GetPreviewWKT() As String
    If Not _PreviewLinear Is Nothing Then
      Return (pelritoMaths.PolyLinetoWKT(_PreviewLinear, _PreviewIsPolyGon))
    ElseIf Not _PreviewPoint Is Nothing Then
      Return pelritoMaths.PTtoWKT(_PreviewPoint)
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Only LINESTRING and POLYGON text is accepted. The preview is reset, then every parsed node is
  ''' appended, with refreshes held back.
  ''' </summary>
  Public Sub SetPreviewWKT(ByVal sGEOM As String)
    If sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
      Dim al As New List(Of pelritoMaths.dPT3d)
      pelritoMaths.WKTtoPTS(sGEOM, al)
      AddPreviewNode(0, al(0), False)
      For Each dpt As pelritoMaths.dPT3d In al
        AddPreviewNode(1, dpt, False)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Gives absolute area to one decimal and length to two, each quoted and followed by a comma, as
  ''' in Area:"12.5",Length:"14.20", with length including the closing edge for polygons. It returns
  ''' "" when there is no preview line.
  ''' </summary>
  Public Function GetPreviewGeomAttributes() As String
    Dim sAttrib As String = ""
    If Not _PreviewLinear Is Nothing Then
      sAttrib &= "Area:" & Chr(34) & Math.Abs(pelritoMaths.CalcTotalArea(_PreviewLinear)).ToString("0.0") & Chr(34) & ","
      sAttrib &= "Length:" & Chr(34) & pelritoMaths.CalcTotalLength(_PreviewLinear, _PreviewIsPolyGon).ToString("0.00") & Chr(34) & ","
    ElseIf Not _PreviewPoint Is Nothing Then
    End If
    Return sAttrib
  End Function

  Public Sub PreviewSymbol(ByVal pic As Windows.Forms.PictureBox, ByVal iSym As Integer, ByVal pt As Point, ByVal c As Color)
    Dim g As Graphics = pic.CreateGraphics
    DrawSymbol(g, iSym, c, pt)
    g.Dispose()
  End Sub

  ''' <summary>
  ''' Grows the corners to include the point; callers start them at huge opposite values so the
  ''' first point sets both.
  ''' </summary>
  Private Sub ModifyExtents(ByVal pt As pelritoMaths.dPT, ByRef dptBL As pelritoMaths.dPT, ByRef dptTR As pelritoMaths.dPT)
    If pt.X < dptBL.X Then dptBL.X = pt.X
    If pt.Y < dptBL.Y Then dptBL.Y = pt.Y
    If pt.X > dptTR.X Then dptTR.X = pt.X
    If pt.Y > dptTR.Y Then dptTR.Y = pt.Y
  End Sub

  ''' <summary>
  ''' Returns the closest level from 1 to 10 whose screen span covers the window both ways; 10 is
  ''' returned when none does. A 480 x 640 px screen and a 500 x 300 window give level 5, since 480
  ''' units at level 4 is too narrow.
  ''' </summary>
  Private Function CalcBestScale(ByVal dptBL As pelritoMaths.dPT, ByVal dptTR As pelritoMaths.dPT) As Integer
    Dim dWindWid As Double = Math.Abs(dptTR.X - dptBL.X)
    Dim dWindHgt As Double = Math.Abs(dptTR.Y - dptBL.Y)
    Dim dScrMPWid As Double = _bmpCen.X * 2
    Dim dScrMPHgt As Double = _bmpCen.Y * 2
    Dim i As Integer
    Dim dThisScaleFactor As Double
    For i = 1 To 10
      dThisScaleFactor = GetScaleForLevel(i)
      If dScrMPWid * dThisScaleFactor > dWindWid And dScrMPHgt * dThisScaleFactor > dWindHgt Then Return i
    Next
    Return 10
  End Function

  ''' <summary>
  ''' Fits the view to the first node of every feature, ignoring those with X near zero, and to the
  ''' GPS fix unless extents are limited. With nothing to fit it just redraws, and otherwise it
  ''' zooms to at least level 2, or exactly level 4 when limited.
  ''' </summary>
  Public Sub ZoomTotalExtents()
    Dim dptBL As New pelritoMaths.dPT(9999999, 9999999)
    Dim dptTR As New pelritoMaths.dPT(-9999999, -9999999)

    For Each f As pelritoDataEngine.pelritoFeature In _jobFeatures
      If f.NodeList.Count > 0 AndAlso Math.Abs(f.NodeList(0).X) > 1 Then ModifyExtents(New pelritoMaths.dPT(f.NodeList(0).X, f.NodeList(0).Y), dptBL, dptTR)
    Next
    If _LastGPS.X > 1 And _bLimitExtents = False Then
      ModifyExtents(_LastGPS, dptBL, dptTR)
    End If

    If dptTR.X < -999999 Then FullRedraw() : Exit Sub
    Dim iScale As Integer = CalcBestScale(dptBL, dptTR)
    If iScale < 2 Then iScale = 2
    If _bLimitExtents Then iScale = 4
    Dim tcen As New pelritoMaths.dPT((dptTR.X + dptBL.X) / 2, (dptTR.Y + dptBL.Y) / 2)
    Zoom(tcen.X.ToString("0.000") & "," & tcen.Y.ToString("0.000") & "," & iScale.ToString())
  End Sub

  ''' <summary>
  ''' Turns on centring and zooms to the given level on the GPS fix, or on the current centre when
  ''' there is none.
  ''' </summary>
  Public Sub ForceGPSTracking(ByVal iLevel As Integer)
    _bAutoCentre = True
    Dim tcen As New pelritoMaths.dPT3d(_dCen.X, _dCen.Y, 0)
    If _LastGPS.X > 1 Then tcen.X = _LastGPS.X : tcen.Y = _LastGPS.Y
    Zoom(tcen.X.ToString("0.000") & "," & tcen.Y.ToString("0.000") & "," & iLevel.ToString)
  End Sub

  Public Function GetCentre() As String
    Dim s As String = _dCen.X.ToString("0.000") & "," & _dCen.Y.ToString("0.000")
    Return s
  End Function

  ''' <summary>
  ''' The first corner holds the smaller X and Y and the second the larger, each half a screen from
  ''' the centre.
  ''' </summary>
  Public Function GetWindowExtents() As pelritoMaths.dRECT3d
    Dim wid As Double = p2m(_bmpCen.X)
    Dim hgt As Double = p2m(_bmpCen.Y)
    Dim dptTL As New pelritoMaths.dPT3d(_dCen.X - wid, _dCen.Y - hgt, 0)
    Dim dptBr As New pelritoMaths.dPT3d(_dCen.X + wid, _dCen.Y + hgt, 0)
    Dim dRect As New pelritoMaths.dRECT3d(dptTL, dptBr)
    Return dRect
  End Function

  Public Function GetZoomLevel() As Integer
    Return _iScale
  End Function

  ''' <summary>
  ''' Moves dX and dY onto the nearest snapped-line node within 9999 map units and returns True;
  ''' otherwise they are left as they are.
  ''' </summary>
  Public Function SelectClosestSnappedNode(ByRef dX As Double, ByRef dY As Double) As Boolean
    Dim dBestDist As Double = 9999
    Dim ptFound As pelritoMaths.dPT3d = Nothing
    Dim iPos As Integer = 0

    Dim pt As pelritoMaths.dPT3d
    For Each pt In _SnappedLinear
      If pelritoMaths.GetDist(dX, dY, pt.X, pt.Y) < dBestDist Then
        dBestDist = pelritoMaths.GetDist(dX, dY, pt.X, pt.Y)
        ptFound = pt
      End If
      iPos += 1
    Next
    If dBestDist < 9998 Then
      dX = ptFound.X : dY = ptFound.Y
      Return True
    End If
  End Function

  ''' <summary>
  ''' Asks the renderer to snap to the overlay near the point and copies the snapped line into
  ''' _SnappedLinear, which is emptied first. Passing -100 in iSnappedLineNum sends -100 as the
  ''' starting return code. A positive code means success, and the line number reported back is
  ''' whatever iLineNum holds afterwards.
  ''' </summary>
  Public Function SnaptoSpecificVectorOverlay(ByVal sOverlay As String, ByVal dX As Double, ByVal dY As Double, ByRef iSnappedLineNum As Integer, ByVal bToLineSegment As Boolean) As Boolean

    Dim iLineNum As Integer = -1
    If _SnappedLinear Is Nothing Then _SnappedLinear = New List(Of pelritoMaths.dPT3d)
    _SnappedLinear.Clear()

    If Not _mmRender Is Nothing Then
      Dim iReturnCode As Integer = 0
      If iSnappedLineNum = -100 Then iReturnCode = -100
      _mmRender.SnapVectorOverlay(sOverlay, dX, dY, iReturnCode, bToLineSegment)

      If iReturnCode > 0 Then
        Dim dPTs As List(Of pelritoRender.dPoint) = _mmRender.GetSnappedNodeList(iLineNum)
        Dim d As pelritoRender.dPoint
        For Each d In dPTs
          _SnappedLinear.Add(New pelritoMaths.dPT3d(d.dX, d.dY, 0))
          _dLastSnappedBackgroundNode = New pelritoMaths.dPT3d(d.dX, d.dY, 0)
        Next
        iSnappedLineNum = iLineNum
        RaiseEvent Refresh()
        Return True
      End If
    End If

    Return False
  End Function

  ''' <summary>
  ''' Pairs header names with row values. The header is cut after the first comma found from index 4
  ''' on, so "***,40,Name,Type" leaves "Name,Type", and the row "A , B" then gives "Name:A,Type:B,".
  ''' </summary>
  Private Function MakeKeyPairString(ByVal sHeader As String, ByVal s As String) As String
    Dim sRtn As String = ""

    Dim sPos As String = sHeader.IndexOf(",", 4)
    If sPos <= 0 Then Return ""
    Dim sHeaderx As String = sHeader.Substring(sPos + 1).Trim(" "c, ","c)
    sHeader = sHeaderx

    Dim i As Integer
    For i = 0 To pelritoUtils.getCharCount(sHeader, ",")
      sRtn &= pelritoUtils.getCSVField(i, sHeader, ",") & ":" & pelritoUtils.getCSVField(i, s, ",").Trim() & ","
    Next

    Return sRtn
  End Function

  ''' <summary>
  ''' Reads attributes for one overlay line from the .LAY file beside it. A "***" first line means
  ''' fixed-width rows, with the row size in field 1 and row 0 holding the header; otherwise the
  ''' file's line numbered iLineNum, counting the first line as 0, is returned. With bStore, each
  ''' name:value pair is also written to Cache\&lt;name&gt;.TXT.
  ''' </summary>
  Public Function GetVectorAttributes(ByVal sOverlay As String, ByVal iLineNum As Integer, ByVal bStore As Boolean) As String

    Dim sAttribs As String = ""
    Dim sLayFile As String = IO.Path.ChangeExtension(sOverlay, ".LAY")
    If Not IO.File.Exists(sLayFile) Then Return ""

    Dim sr As New System.IO.StreamReader(sLayFile)
    sAttribs = sr.ReadLine
    sr.Close()

    Dim bytepos As Integer
    Dim rowsize As Integer

    Try
      If sAttribs.StartsWith("***") Then
        rowsize = pelritoUtils.getCSVFieldI(1, sAttribs, ",")
        bytepos = rowsize * (iLineNum + 1)
        Dim sAttribsOld As String = sAttribs
        Dim fs As New System.IO.FileStream(sLayFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim br As New System.IO.BinaryReader(fs)
        br.BaseStream.Position = bytepos
        ' Reads rowsize - 2 characters from the start of row iLineNum + 1, dropping the row's last
        ' two bytes.
        Dim func() As Char = br.ReadChars(rowsize - 2)
        br.Close()
        fs.Close()
        sAttribs = MakeKeyPairString(sAttribsOld, New String(func))
      Else
        Dim ColReader As New System.IO.StreamReader(sLayFile)
        Dim r As Integer
        For r = 0 To iLineNum
          sAttribs = ColReader.ReadLine
        Next
        ColReader.Close()
      End If
    Catch ex As Exception
      sAttribs = ""
    End Try

    If sAttribs = "" Then Return ""


    If bStore Then
      Dim fields() As String = sAttribs.Split(",")
      For i As Integer = 0 To fields.Count - 1
        Dim sName As String = pelritoUtils.getCSVField(0, fields(i), ":")
        Dim sValue As String = pelritoUtils.getCSVField(1, fields(i), ":")
        If sName <> "" Then
          Dim sFilePath As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\" & sName & ".TXT"
          pelritoUtils.WriteCompleteFile(sFilePath, sValue)
        End If
      Next
    End If

    Return sAttribs
  End Function

  ''' <summary>
  ''' Trims the snapped line to the part between the chainages of p1 and p2, in either order. Nodes
  ''' before and after are removed, and the new ends are the points interpolated at those chainages.
  ''' The preview then shares the same list object as the snapped line.
  ''' </summary>
  Public Sub ShortenPreviewLinear(ByVal p1 As pelritoMaths.dPT3d, ByVal p2 As pelritoMaths.dPT3d)
    Dim dLen, dLine1, dLine2, dX1, dY1, dY2 As Double

    dLine1 = 0 : dLine2 = 0
    dX1 = 0 : dY1 = 0


    pelritoMaths.CalcChainageDownLine(_SnappedLinear, p1, dLine1, dX1)
    pelritoMaths.CalcChainageDownLine(_SnappedLinear, p2, dLine2, dY1)
    Dim dTmp As Double
    If dLine1 > dLine2 Then dTmp = dLine2 : dLine2 = dLine1 : dLine1 = dTmp
    Dim snd1 As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(_SnappedLinear, dLine1, 0)
    Dim snd2 As pelritoMaths.dPT3d = pelritoMaths.CalcXYDownLine(_SnappedLinear, dLine2, 0)

    dY2 = 0 : dLen = 0
    Dim iLine2, iLine1 As Integer

    Dim i As Integer
    ' Finds the first node at or past the start chainage, then the first at or past the end
    ' chainage; the counts removed from each end come from those two indices.
    Do
      i += 1
      If i >= _SnappedLinear.Count Then Exit Do
      pelritoMaths.CalcChainageDownLine(_SnappedLinear, _SnappedLinear(i), dY2, dLen)
    Loop Until dY2 >= dLine1
    iLine1 = i - 1
    Do
      iLine1 += 1
      If iLine1 >= _SnappedLinear.Count Then Exit Do
      pelritoMaths.CalcChainageDownLine(_SnappedLinear, _SnappedLinear(iLine1), dY2, dLen)
    Loop Until dY2 >= dLine2
    iLine2 = _SnappedLinear.Count - iLine1 - 1
    For j As Integer = 1 To iLine2
      _SnappedLinear.Remove(_SnappedLinear.Last)
    Next
    _SnappedLinear(_SnappedLinear.Count - 1) = snd2
    For j As Integer = 1 To i - 1
      _SnappedLinear.Remove(_SnappedLinear.First)
    Next
    _SnappedLinear(0) = snd1

    _PreviewLinear = _SnappedLinear
    RaiseEvent Refresh()

  End Sub

  ''' <summary>
  ''' Hands back the engine's own list, not a copy.
  ''' </summary>
  Public Sub GetSnappedNodeList(ByRef sNodes As List(Of pelritoMaths.dPT3d))
    sNodes = _SnappedLinear
  End Sub

  Public Sub SetZoomMode(ByVal iMode As Integer)
    '0=screen pan
    '1=zoomwindow
    '-1=toggle
    If iMode = 1 Then _bZoomWindow = True
    If iMode = 0 Then _bZoomWindow = False
    If iMode = -1 Then _bZoomWindow = Not _bZoomWindow
    If _bZoomWindow Then
      ShowMessage("Zoom Window Enabled")
    Else
      ShowMessage("Screen Pan Enabled")
    End If
  End Sub

  ''' <summary>
  ''' Needs at least 12 commas, that is 13 values for levels 0 to 12; fewer leaves the built-in
  ''' table in use.
  ''' </summary>
  Private Sub LoadCustomZoomLevels()
    Dim sFile As String = pelritoUtils.GetMyDaldarixFolder & "\K-CustomLevels.TXT"
    If Not System.IO.File.Exists(sFile) Then Exit Sub
    Dim sTxt As String = pelritoUtils.ReadCompleteFile(sFile)
    If pelritoUtils.getCharCount(sTxt, ",") < 12 Then Exit Sub
    Dim i As Integer
    For i = 0 To 12
      _dCustomScales(i) = pelritoUtils.getCSVFieldN(i, sTxt, ",")
    Next
    _bStandardZoomLevels = False
  End Sub

  ''' <summary>
  ''' Sets the symbol and temp folders, turns logging on when the log file already exists, and reads
  ''' the crosshair, zoom and custom level settings.
  ''' </summary>
  Public Sub New()
    _sBMPfolder = pelritoUtils.GetMyDaldarixFormsFolder & "\Symbols"
    _sMapTemp = pelritoUtils.GetTempFolder() & "\K-maps"
    IO.Directory.CreateDirectory(_sMapTemp)
    If System.IO.File.Exists("\map.txt") Then
      _bLog = True
      Addlog("***")
    End If

    If pelritoUtils.GetConfigSetting("GPSXHAIR") = "FullScreen" Then _bFullScreenXhair = True
    If pelritoUtils.GetConfigSetting("WORKFLOW") = "Plotbox" Then _bAllowCloseZoom = True

    If pelritoUtils.GetConfigSetting("CLOSEZOOM") = "True" Then _bAllowCloseZoom = True
    If pelritoUtils.GetConfigSetting("CLOSEZOOM") = "Very Close" Then _bAllowVeryVeryCloseZoom = True

    LoadCustomZoomLevels()
  End Sub

  ''' <summary>
  ''' Draws a red crosshair one twentieth of the image width across at the image centre.
  ''' </summary>
  Private Sub AddCentreMarker(ByVal bmp As Bitmap)
    Dim g As Graphics = Graphics.FromImage(bmp)
    DrawStaticCrossHair(g, New System.Drawing.Point(bmp.Width / 2, bmp.Height / 2), Color.Red, bmp.Width / 20, 3)
    g.Dispose()
  End Sub

  ''' <summary>
  ''' Renders the map into a large buffer (2000 x 2000, or the JPGPRINTSIZE "w,h" setting) at the
  ''' same centre and scale and saves it as JPEG, so the image covers more ground than the screen.
  ''' "SAVESCREEN" and "RESTORESCREEN" store and restore the screen size. With bResetAfterSave the
  ''' screen size is remembered and restored around the save.
  ''' </summary>
  Public Sub SaveJPG(ByVal sJPG As String, ByVal bHighlightCentre As Boolean, Optional ByVal bResetAfterSave As Boolean = True)

    Static bmpwidPreScreenshot As Integer = 0
    Static bmphgtPreScreenshot As Integer = 0

    If _bmpBuffer Is Nothing Then Exit Sub
    If sJPG = "" Then sJPG = pelritoUtils.GetTempFolder() & "\Print.JPG"
    If sJPG = "SAVESCREEN" Then
      bmpwidPreScreenshot = _bmpBuffer.Width
      bmphgtPreScreenshot = _bmpBuffer.Height
      Exit Sub
    End If

    If sJPG = "RESTORESCREEN" Then
      Resize(bmpwidPreScreenshot, bmphgtPreScreenshot)
      DrawMapOnBuffer()
      Exit Sub
    End If
    If bResetAfterSave Then
      bmpwidPreScreenshot = _bmpBuffer.Width
      bmphgtPreScreenshot = _bmpBuffer.Height
    End If
    Dim wid As Integer = 2000
    Dim hgt As Integer = 2000

    Dim setting As String = pelritoUtils.GetConfigSetting("JPGPRINTSIZE")
    If setting <> "" Then
      wid = pelritoUtils.getCSVFieldI(0, setting, ",")
      hgt = pelritoUtils.getCSVFieldI(1, setting, ",")
    End If

    Resize(wid, hgt)
    DrawMapOnBuffer()

    If bHighlightCentre Then AddCentreMarker(_bmpBuffer)

    _bmpBuffer.Save(sJPG, System.Drawing.Imaging.ImageFormat.Jpeg)
    If bResetAfterSave Then
      Resize(bmpwidPreScreenshot, bmphgtPreScreenshot)
      DrawMapOnBuffer()
    End If
  End Sub

  Public Sub ToggleAutoCentring()
    SetAutoCentre(Not _bAutoCentre)
    ShowMessage("GPS Centring " & If(_bAutoCentre, "on", "off"))
  End Sub

  ''' <summary>
  ''' When set, the scale text is sent to the host through eMapScaleUpdate instead of being drawn.
  ''' </summary>
  Public Sub setParentApp(ByVal bisKmobile As Boolean)
    _bisKmobile = bisKmobile
  End Sub

  Public Sub SetAnno(ByVal bAnno As Boolean, ByVal bAnnoBkground As Boolean)
    _bAnnoON = bAnno
    If Not _mmRender Is Nothing Then _mmRender.SetAnno(bAnnoBkground)
  End Sub

  ''' <summary>
  ''' "GET" returns the suppressed class names separated by commas; any other value replaces the
  ''' list with its comma fields.
  ''' </summary>
  Public Function SetSuppresssedLayers(ByVal sSupressedLayers As String) As String
    If sSupressedLayers = "GET" Then
      Dim sReturn As String = ""
      Dim s As String
      For Each s In _sSuppressewdLayers
        sReturn &= s & ","
      Next
      Return sReturn.Trim(","c)
    Else
      _sSuppressewdLayers.Clear()
      _sSuppressewdLayers = sSupressedLayers.Split(",").ToList
    End If
    Return ""
  End Function

  Public Function GetLastSnappedBackgroundNode() As pelritoMaths.dPT3d
    Return _dLastSnappedBackgroundNode
  End Function

  ''' <summary>
  ''' Snaps to the overlay and, when a line is found, returns its attributes and stores them in the
  ''' cache files. The -100 start value stays negative on failure, so the method exits early then.
  ''' </summary>
  Public Sub SnapToBackgroundNetwork(ByVal dPT As pelritoMaths.dPT3d, ByVal sOverlay As String, ByRef sAttribs As String)
    If _mmRender Is Nothing Then
      CreateRender()
    End If
    Dim iNewNodeIsPreSnappedNode As Integer = 0
    Dim bToLineSegment As Boolean = True
    Dim i As Integer = -100
    SnaptoSpecificVectorOverlay(sOverlay, dPT.X, dPT.Y, i, bToLineSegment)
    If i < 0 Then Exit Sub
    sAttribs = GetVectorAttributes(sOverlay, i, True)
  End Sub

#Region "Edit Poly"

  ''' <summary>
  ''' Starts node editing: the geometry becomes the preview with its nodes marked, and clicks then
  ''' pick and move nodes (mode 11), or add nodes (mode 13) when there is only one node.
  ''' </summary>
  Public Sub EditPoly(ByVal sGEOM As String)
    _sEdittingGeom = sGEOM
    _iInternalClickMode = 11
    _SelectedFeatures.Clear()
    AddPreviewNode(0, Nothing, False)

    SetPreviewWKT(sGEOM)
    _bPreviewHighlihghtNodes = True
    RaiseEvent Refresh()

    If _PreviewLinear.Count = 1 Then
      _iInternalClickMode = 13
    End If

  End Sub

  ''' <summary>
  ''' Loads the geometry as a preview that the next click moves, with its centre at the click, and
  ''' rotates by _dDynamicRot, which starts at 0.
  ''' </summary>
  Public Sub MoveAndRotatePoly(ByVal sGEOM As String)
    _sEdittingGeom = sGEOM
    _SelectedFeatures.Clear()
    AddPreviewNode(0, Nothing, False)

    SetPreviewWKT(sGEOM)
    _dDynamicRot = 0
    _iControlKeyDownPix = 0
    _bDynamidPreviewHighlihghtDraw = True

    If sGEOM.StartsWith("POLYGON") Then
      _PreviewIsPolyGon = True
    End If
    RaiseEvent Refresh()

  End Sub

  ''' <summary>
  ''' Only in modes 11 to 13 it returns the edited preview as WKT, polygon or line according to the
  ''' original geometry, and then clears the preview and edit mode.
  ''' </summary>
  Public Sub ForceGeomEditEnd(ByRef sGEOM As String)
    If _iInternalClickMode = 11 Or _iInternalClickMode = 12 Or _iInternalClickMode = 13 Then
      Dim bIsPoly As Boolean = False
      If _sEdittingGeom.StartsWith("POLYGON") Then bIsPoly = True
      sGEOM = pelritoMaths.PolyLinetoWKT(_PreviewLinear, bIsPoly)
      AddPreviewNode(0, Nothing, False)
      _iInternalClickMode = 0
    End If

  End Sub

  Private Sub PopUpMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
  End Sub

  Private Function myPopupMenu(ByVal sList As String) As String
  End Function

  ''' <summary>
  ''' Offers save and cancel while picking, and adds insert and delete while a node is picked or
  ''' being appended.
  ''' </summary>
  Public Sub RightClick()

    If _iInternalClickMode = 11 Then
      myPopupMenu("Save Changes,Cancel Changes")
    ElseIf _iInternalClickMode = 12 Or _iInternalClickMode = 13 Then
      myPopupMenu("Save Changes,Cancel Changes,Insert Node,Delete Node")
    End If
  End Sub

#End Region

  Public Sub ShowOnlyNotDone(ByVal bShowOnlyNotDone As Boolean)
    _bShowOnlyNoEdittedField = bShowOnlyNotDone
  End Sub

  ''' <summary>
  ''' Sets the one-feature filter and, when asked, centres on the first node of the last matching
  ''' feature without redrawing; an empty FOID shows all features.
  ''' </summary>
  Public Sub ShowSingleFeature(ByVal sFOID As String, ByVal bZoomTo As Boolean)
    _sSingleDrawableFOID = sFOID
    If bZoomTo = False Then Exit Sub
    Dim f As pelritoDataEngine.pelritoFeature
    For Each f In _jobFeatures
      If f.sFOID = _sSingleDrawableFOID And f.NodeList.Count > 0 Then
        _dCen.X = f.NodeList(0).X
        _dCen.Y = f.NodeList(0).Y
      End If
    Next
  End Sub

  ''' <summary>
  ''' Sets the renderer's explode layer for one full redraw, then clears it, so only that redraw
  ''' shows the layer exploded.
  ''' </summary>
  Public Sub ExplodeVector(ByVal sLayer As String)
    If _mmRender Is Nothing Then CreateRender()
    _mmRender.ExpolodeVectorLayer(sLayer)
    FullRedraw()
    _mmRender.ExpolodeVectorLayer("")
  End Sub

  ''' <summary>
  ''' Applies the pending move and rotation, reports the result through eGeomEditComplete, and
  ''' clears the preview and edit mode.
  ''' </summary>
  Private Sub FinishPolyMove(ByVal newX As Double, ByVal newY As Double)
    _bDynamidPreviewHighlihghtDraw = False
    Dim bisPolygon As Boolean = False
    If _sEdittingGeom.StartsWith("POLYGON") Then bisPolygon = True
    Dim NewXY As List(Of pelritoMaths.dPT3d) = TransposePoly(_PreviewLinear, newX, newY, _dDynamicRot)
    RaiseEvent eGeomEditComplete(pelritoMaths.PolyLinetoWKT(NewXY, bisPolygon))

    AddPreviewNode(0, Nothing, False)
    _iInternalClickMode = 0
    RaiseEvent Refresh()
  End Sub

  ''' <summary>
  ''' Exports job features as 1024 px PNG tiles at scale dNewScale over the area saved by
  ''' "SAVESCREEN", with wide pens. Tiles are centred on grid points starting at the saved view's
  ''' lower-left corner. A 480 x 640 view at 2.5 exported at 1.0 gives a 3 by 3 grid of 1024-unit
  ''' tiles.
  ''' </summary>
  Public Sub SavePNGs(ByVal sCommand As String, ByVal dNewScale As Double)
    Static dScreenCenX As Double
    Static dScreenCenY As Double
    Static dScreenScale As Double
    Static iBMPwid As Integer
    Static iBMPhgt As Integer
    If sCommand = "SAVESCREEN" Then
      iBMPwid = _bmpBuffer.Width
      iBMPhgt = _bmpBuffer.Height

      dScreenCenX = _dCen.X
      dScreenCenY = _dCen.Y
      dScreenScale = _dScaleppm
      Exit Sub
    End If

    If sCommand = "RESTORESCREEN" Then
      _dCen.X = dScreenCenX
      _dCen.Y = dScreenCenY
      _dScaleppm = dScreenScale
      Resize(iBMPwid, iBMPhgt)
      DrawMapOnBuffer()
      Exit Sub
    End If

    Dim sDir As String = sCommand
    IO.Directory.CreateDirectory(sDir)

    _dScaleppm = dScreenScale
    _dCen.X = dScreenCenX
    _dCen.Y = dScreenCenY

    ' Built from the saved size before any Resize; the first corner has the smallest X and Y.
    Dim ptTL As pelritoMaths.dPT = p2m(New Point(0, iBMPhgt))
    Dim ptBR As pelritoMaths.dPT = p2m(New Point(iBMPwid, 0))

    Dim dX = ptTL.X
    Dim dY = ptTL.Y

    Dim bmpWid As Integer = 1024
    Dim bmpHgt As Integer = 1024
    _dScaleppm = dNewScale

    _bFatPens = True

    Dim dM_wid As Double = (bmpWid * _dScaleppm)
    Dim dM_hgt As Double = (bmpHgt * _dScaleppm)

    Dim ibmpCount As Integer = 0
    While dY < ptBR.Y + dM_hgt
      dX = ptTL.X

      While dX < ptBR.X + dM_wid
        ' The buffer is dropped so Resize always builds a fresh one; it stays 1024 px square until
        ' "RESTORESCREEN".
        _bmpBuffer.Dispose()
        _bmpBuffer = Nothing

        Resize(bmpWid, bmpHgt)

        _dCen.X = dX
        _dCen.Y = dY

        Dim bContent As Boolean = False
        DrawJobOnBuffer(bContent)

        Dim sJPG As String = sDir & "\" & ibmpCount.ToString & ".PNG"

        _bmpBuffer.Save(sJPG, System.Drawing.Imaging.ImageFormat.Png)

        ' The .inf file records the tile's lower-left corner and its width and height in map
        ' units.
        Dim dptPackTL As Double = dX - (dM_wid / 2)
        Dim dptPackTR As Double = dY - (dM_hgt / 2)

        ' PNGs whose length equals 4194 bytes are deleted and get no .inf file; all others are
        ' kept.
        If pelritoUtils.GetFileLength(sJPG) = 4194 Then
          pelritoUtils.DeleteFile(sJPG)
        Else
          Dim s As String = dptPackTL.ToString("0.000") & "," & dptPackTR.ToString("0.000") & "," & dM_wid.ToString("0.000") & "," & dM_hgt.ToString("0.000")
          pelritoUtils.WriteCompleteFile(IO.Path.ChangeExtension(sJPG, ".inf"), s)
        End If
        dX += dM_wid
        ibmpCount += 1

      End While
      dY += dM_hgt
    End While

    _bFatPens = False
  End Sub

  ''' <summary>
  ''' One index entry: a tile file or subfolder name, its map corners, and its byte offset and
  ''' length inside the folder's bag file.
  ''' </summary>
  Public Class TileInfo
    Public sFile As String
    Public dptTopLeft As pelritoMaths.dPT
    Public dptBottomRight As pelritoMaths.dPT
    Public fpos As Integer
    Public flen As Integer
    Public Sub New(ByVal File As String, ByVal TopLeft As pelritoMaths.dPT, ByVal BottomRight As pelritoMaths.dPT, ByVal fpos As Integer, ByVal flen As Integer)
      sFile = File
      dptTopLeft = TopLeft
      dptBottomRight = BottomRight
      Me.fpos = fpos
      Me.flen = flen
    End Sub
  End Class

End Class
