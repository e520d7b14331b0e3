Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

' Map jobs run from k-mobile's start on map data the tests make: four raster tiles of
' 500 m (index.inx), a vector overlay Roads.GRP/.LAY and the fixed network overlays, with the
' datasets of each level in K-Overlay.txt.
Public Class MapJobsTests

    Private Shared ReadOnly TileColours As Color() = {Color.LightGreen, Color.Khaki, Color.LightBlue, Color.Pink}

    ' A new Daldarix folder, the map data under My Documents\OS Data and the job "Map Job" holding
    ' sJobLines.
    Private Shared Sub MakeMapData(ByVal sJobLines As String, ParamArray settings() As String)
        Dim sMap As String = pelritoUtils.GetMyDocsFolder() & "\OS Data"
        If Directory.Exists(sMap) Then Directory.Delete(sMap, True)
        For Each s As String In {"Tiles", "Vector", "MiscVector\LiveNetwork", "MiscVector\CLNetwork"}
            Directory.CreateDirectory(sMap & "\" & s)
        Next
        Dim sInx As String = ""
        For i As Integer = 0 To 3
            Dim x1 As Integer = 365500 + (i \ 2) * 500, y1 As Integer = 343500 - (i Mod 2) * 500
            Using b As New Bitmap(50, 50)
                Graphics.FromImage(b).Clear(TileColours(i))
                b.Save((sMap & "\Tiles\t" & i & ".png").Replace("\", "/"))
            End Using
            sInx &= "t" & i & ".png," & x1 & "," & y1 & "," & (x1 + 500) & "," & (y1 - 500) & ",0,0" & vbCrLf
        Next
        File.WriteAllText(sMap & "\Tiles\index.inx", sInx)
        File.WriteAllText(sMap & "\Vector\Roads.GRP", "LINE|Red|365800 343050,366200 343050|High Street" & vbCrLf & "AREA|Orange|365900 342600,366000 342600,366000 342700,365900 342700|Park" & vbCrLf)
        File.WriteAllText(sMap & "\Vector\Roads.LAY", "Name:High Street" & vbCrLf & "Name:Park" & vbCrLf)
        File.WriteAllText(sMap & "\MiscVector\LiveNetwork\LiveNetwork.GRP", "LINE|Purple|365700 342950,366300 342950|Main1" & vbCrLf)
        File.WriteAllText(sMap & "\MiscVector\LiveNetwork\LiveNetwork.LAY", "PIPEID:P1,Size:150" & vbCrLf)
        File.WriteAllText(sMap & "\MiscVector\CLNetwork\Network.GRP", "LINE|Green|365700 343150,366300 343150|CL1" & vbCrLf)
        File.WriteAllText(sMap & "\MiscVector\CLNetwork\Network.LAY", "ROAD:CL1,USRN:99" & vbCrLf)

        Dim sJob As String = pelritoUtils.GetJobPath("Map Job")
        FreshConfig({"COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "CURRENTJOB=" & sJob, "LASTMAPZOOM=366000,343000,4"}.Concat(settings).ToArray)
        Dim sLevels As String = ""
        For i As Integer = 1 To 10
            sLevels &= "LEVEL" & i & ":""" & If(i <= 6, "Tiles,Vector", "") & ""","
        Next
        File.WriteAllText(pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt", "{" & sLevels.TrimEnd(","c) & "}," & vbCrLf)
        Directory.CreateDirectory(Path.GetDirectoryName(sJob))
        File.WriteAllText(sJob, ("{Comment:""Map Job""}," & vbCrLf & sJobLines).Replace(vbCrLf, Environment.NewLine))
    End Sub

    Private Shared Function Engine(ByVal f As frmMain) As pelritoMapEngine
        Return CType(GetField(f.myMapView, "mEngine"), pelritoMapEngine)
    End Function

    ' The map buffer's pixel at a world point.
    Private Shared Function PixelAt(ByVal f As frmMain, ByVal x As Double, ByVal y As Double) As Color
        Dim p As Point = Pix(f, x, y)
        Return CType(GetField(Engine(f), "_bmpBuffer"), Bitmap).GetPixel(p.X, p.Y)
    End Function

    ' A map tap (or drag) on the canvas as the pen gives it: down, moves, up.
    Private Shared Sub Pen(ByVal f As frmMain, ByVal x1 As Integer, ByVal y1 As Integer, Optional ByVal x2 As Integer = -1, Optional ByVal y2 As Integer = -1)
        If x2 < 0 Then x2 = x1 : y2 = y1
        Invoke(f.myMapView, "picCanvas_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
        If x2 <> x1 Or y2 <> y1 Then Invoke(f.myMapView, "picCanvas_MouseMove", Nothing, New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
        Invoke(f.myMapView, "picCanvas_MouseUp", Nothing, New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
        Pump(0.2)
    End Sub

    ' The canvas pixel of a world point.
    Private Shared Function Pix(ByVal f As frmMain, ByVal x As Double, ByVal y As Double) As Point
        Dim e As pelritoMapEngine = Engine(f)
        Dim c As Point = CType(GetField(e, "_bmpCen"), Point)
        Dim cen As pelritoMaths.dPT = CType(GetField(e, "_dCen"), pelritoMaths.dPT)
        Dim s As Double = CDbl(GetField(e, "_dScaleppm"))
        Return New Point(CInt(c.X + (x - cen.X) / s), CInt(c.Y - (y - cen.Y) / s))
    End Function

    Private Shared Sub Tap(ByVal f As frmMain, ByVal x As Double, ByVal y As Double)
        Dim p As Point = Pix(f, x, y)
        Pen(f, p.X, p.Y)
    End Sub

    ' A key pressed on the focused control as the message loop hands it on: pre-processing (where
    ' dialog keys such as the arrows move the focus), then the control's own handling.
    Private Shared Sub Key(ByVal c As Control, ByVal k As Keys)
        Dim m As Message = Message.Create(c.Handle, &H100, New IntPtr(k), IntPtr.Zero)
        If c.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then Invoke(c, "WndProc", m)
        Pump(0.2)
    End Sub

    ' A GPS fix at grid E/N as the receiver sends it (GGA) to frmMain's NMEA control.
    Private Shared Sub Fix(ByVal f As frmMain, ByVal e As Double, ByVal n As Double)
        Dim dLat, dLng, dAlt As Double
        f.NMEA.ENToLatLng(e, n, 50, dLat, dLng, dAlt)
        Dim sBody As String = "GPGGA,120000.00," & Deg(dLat, 2) & "," & If(dLat < 0, "S", "N") & "," & Deg(dLng, 3) & "," & If(dLng < 0, "W", "E") & ",4,12,0.1,50.000,M,0.0,M,,"
        Dim cs As Integer = 0
        For Each ch As Char In sBody
            cs = cs Xor AscW(ch)
        Next
        f.NMEA.ProcessSentence("$" & sBody & "*" & cs.ToString("X2"), False)
        Pump(0.3)
    End Sub

    Private Shared Function Deg(ByVal d As Double, ByVal iDigits As Integer) As String
        d = Math.Abs(d)
        Dim iDeg As Integer = CInt(Math.Floor(d))
        Return iDeg.ToString(New String("0"c, iDigits)) & ((d - iDeg) * 60).ToString("00.00000000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Runs act on the dialog of type T once it is shown (ShowDialog keeps the caller waiting).
    Private Shared Sub OnDialog(Of T As Form)(ByVal act As Action(Of T))
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each fo As Form In Application.OpenForms
                                    Dim d As T = TryCast(fo, T)
                                    If d IsNot Nothing AndAlso d.Visible Then tm.Stop() : act(d) : Return
                                Next
                            End Sub
        tm.Start()
    End Sub

    ' A tap on row r, column c of the Map Manager grid (rows 40 px; name 240 px, zooms 40 px).
    Private Shared Sub GridTap(ByVal g As Control, ByVal r As Integer, ByVal c As Integer)
        Invoke(g, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, If(c = 0, 10, 250 + 40 * (c - 1)), 40 * r + 10, 0))
        Invoke(g, "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Function Grid(ByVal d As frmOverMan2) As Resco.Controls.SmartGrid.SmartGrid
        Return CType(GetField(d, "_gridOverlays"), Resco.Controls.SmartGrid.SmartGrid)
    End Function

    Private Shared Function RowOf(ByVal d As frmOverMan2, ByVal sName As String) As Integer
        For i As Integer = 0 To Grid(d).Rows.Count - 1
            If CStr(Grid(d).Rows(i)(0)) = sName Then Return i
        Next
        Return -1
    End Function

    ' The Layers button of the zoom bar.
    Private Shared Sub Layers(ByVal f As frmMain)
        Invoke(f.myMapView, "picScaleBar_Click", Nothing, EventArgs.Empty)
        Invoke(f.myMapView, "picZoomBar_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 440, 30, 0))
        Pump(0.3)
    End Sub

    ' The job's record lines of a class.
    Private Shared Function Records(ByVal sClass As String) As List(Of String)
        Return File.ReadAllLines(pelritoUtils.GetJobPath("Map Job")).Where(Function(s) s.Contains("_CLASS:""" & sClass & """")).ToList
    End Function

    ' The next message box (within 5 s) is answered with this button; the host, which closes boxes
    ' unanswered, waits meanwhile.
    Private Shared Sub Press(ByVal sButton As String)
        Dim host As Timer = CType(GetType(TestHost).GetField("_timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Timer)
        If host IsNot Nothing Then host.Stop()
        Dim tm As New Timer With {.Interval = 50}
        Dim iTicks As Integer = 0
        AddHandler tm.Tick, Sub()
                                iTicks += 1
                                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(fo) fo.GetType().Name = "MessageBoxForm")
                                If box Is Nothing And iTicks < 100 Then Return
                                tm.Stop()
                                If box IsNot Nothing Then box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = sButton).PerformClick()
                                If host IsNot Nothing Then host.Start()
                            End Sub
        tm.Start()
    End Sub

    ' The map's tiles lie on the form, apart; the map draws each level's datasets in order
    ' with the job on top; zoom in/out by menu and zoom bar, drag-pan, arrow keys, zoom to GPS and
    ' by window, the label toggle, and the position saved on exit is where the next start opens.
    <Fact>
    Public Sub MapViewDrawZoomPanAndPosition()
        MakeMapData("{_CLASS:""Hedge"",_FOID:""D1-1"",_GEOM:""LINESTRING(366000 342980 0,366000 343120 0)"",_STYLE:""Blue,1"",Type:""Native""}," & vbCrLf & _
                    "{_CLASS:""Tree"",_FOID:""D1-2"",_GEOM:""POINT(366100 343100 0)"",_STYLE:""Green,1,1"",Species:""Oak""}," & vbCrLf)
        Dim f As frmMain = StartMain()
        Dim tile As pelrito.mButton = f.myMenu.Controls.OfType(Of pelrito.mButton)().First(Function(b) b.lblCaption.Text = "Map View")
        Invoke(tile, "mButton_Click", tile, EventArgs.Empty)                ' as tapped: Home slides out
        Assert.True(WaitFor(Function() tile.lblCaption.Text = "Record", 5))
        Dim tiles As List(Of Rectangle) = f.myMenu.Controls.OfType(Of pelrito.mButton)().Where(Function(b) b.Visible).
            Select(Function(b) New Rectangle(f.myMenu.Left + b.Left, f.myMenu.Top + b.Top, b.Width, b.Height)).ToList()
        Assert.Equal(8, tiles.Count)
        Dim form As New Rectangle(0, 0, f.ClientSize.Width + 2, f.ClientSize.Height)   ' a column's tile ends at 118 of the 116 strip
        For Each r As Rectangle In tiles
            Assert.True(form.Contains(r), r.ToString() & " off " & form.ToString())
            Assert.Single(tiles, Function(o) o.IntersectsWith(r))
        Next
        Dim e As pelritoMapEngine = Engine(f)
        Assert.Equal(Color.LightGreen.ToArgb, PixelAt(f, 365900, 343100).ToArgb)
        Assert.Equal(Color.Pink.ToArgb, PixelAt(f, 366100, 342900).ToArgb)
        Assert.Equal(Color.Red.ToArgb, PixelAt(f, 365900, 343050).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelAt(f, 366000, 343050).ToArgb)
        Assert.True(f.myMapView.panelAnnoOn.Visible)

        Menu(f, "MapZoomIn")
        Assert.Equal(3, e.GetZoomLevel)
        Menu(f, "MapZoomOut")
        Invoke(f.myMapView, "picScaleBar_Click", Nothing, EventArgs.Empty)
        Invoke(f.myMapView, "picZoomBar_MouseDown", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 40, 30, 0))
        Assert.Equal(5, e.GetZoomLevel)
        Menu(f, "MapZoomIn")

        Dim c As Point = CType(GetField(e, "_bmpCen"), Point)
        Pen(f, c.X, c.Y, c.X + 100, c.Y)
        Assert.Equal("365900.000,343000.000", e.GetCentre)
        Assert.True(f.myMapView.Focused)
        Key(f.myMapView, Keys.Up)
        Assert.Equal("365900.000,343250.000", e.GetCentre)

        Menu(f, "GPS")
        Fix(f, 366010, 342990)
        Pen(f, c.X, c.Y, c.X - 300, c.Y)                            ' a long drag stops centring
        Menu(f, "MapZoomGPS")
        Assert.Equal("366010.000,342990.000", e.GetCentre)

        Menu(f, "MapZoomWindow")
        Dim p As Point = Pix(f, 365900, 342600)
        Pen(f, p.X, p.Y, p.X + 80, p.Y + 40)                        ' 80 x 40 m
        Assert.Equal(1, e.GetZoomLevel)
        Assert.Equal("365940.000,342580.000", e.GetCentre)

        Invoke(f.myMapView, "panelAnnoOn_Click", Nothing, EventArgs.Empty)
        Assert.Equal("off", f.myMapView.lblAnnoOn.Text)

        WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 10)   ' the start-up checks
        Answer(2)                                                   ' exit? No
        Menu(f, "Windows")
        f.Close()
        f = StartMain()
        Menu(f, "MapView")
        Assert.Equal("365940.000,342580.000", Engine(f).GetCentre)
        Assert.Equal(1, Engine(f).GetZoomLevel)
    End Sub

    ' The Map Manager switches a dataset on at a level, moves one to the top (drawn last),
    ' sets the map style, and zooms to a chosen sub-dataset.
    <Fact>
    Public Sub MapManagerLevelsOrderStyleAndZoom()
        MakeMapData("")
        Dim f As frmMain = StartMain()
        Menu(f, "MapView")
        Assert.Equal(Color.Red.ToArgb, PixelAt(f, 365900, 343050).ToArgb)
        OnDialog(Of frmOverMan2)(Sub(d)
                                     GridTap(Grid(d), RowOf(d, "Vector"), 2)
                                     GridTap(Grid(d), RowOf(d, "Tiles"), 0)
                                     While RowOf(d, "Tiles") > 0
                                         Invoke(d, "btnMoveUp_Click", Nothing, EventArgs.Empty)
                                     End While
                                     d.chkRoadSideView.Checked = True
                                     Invoke(d, "btnClose_Click", Nothing, EventArgs.Empty)
                                 End Sub)
        Layers(f)
        Dim sOverlay As String = pelritoUtils.GetMyDaldarixFolder() & "\K-Overlay.txt"
        Assert.Equal("Vector", pelritoUtils.GetSetting("LEVEL8", sOverlay))
        Assert.Equal("Vector,Tiles", pelritoUtils.GetSetting("LEVEL4", sOverlay))
        Assert.Equal("RoadSide", pelritoUtils.GetConfigSetting("MAPSTYLE"))
        Assert.Equal(Color.LightGreen.ToArgb, PixelAt(f, 365900, 343050).ToArgb)

        OnDialog(Of frmOverMan2)(Sub(d)
                                     GridTap(Grid(d), RowOf(d, "MiscVector"), 0)
                                     Invoke(d, "btnZoom_Click", Nothing, EventArgs.Empty)
                                     d.lstSubOverlays.SelectedItem = "LiveNetwork"
                                     Invoke(d, "btnZoomGo_Click", Nothing, EventArgs.Empty)
                                 End Sub)
        Layers(f)
        Assert.Equal("366000.000,342950.000", Engine(f).GetCentre)
        Assert.Equal(4, Engine(f).GetZoomLevel)
    End Sub

    ' A line by taps (undo, discard, accept, save); join segments and offset move; a point
    ' by GPS; a line by GPS nodes and auto record by distance; rapid record by tap.
    <Fact>
    Public Sub DigitiseByTapAndGps()
        MakeMapData("", "TARGETACC=5", "ABSTARGETACC=10", "AUTORECDIST=5")
        Dim f As frmMain = StartMain()
        WaitFor(Function() CInt(GetField(f, "_iTimerFunction")) = -1, 10)   ' the start-up checks
        Menu(f, "MapView")
        Menu(f, "DoRecord Hedge")
        f.myDataEntry.StartDigitiseProcess()
        Tap(f, 365900, 343100) : Tap(f, 366000, 343100) : Tap(f, 366100, 343000)
        Menu(f, "Undo Node")
        Assert.Equal("LINESTRING(365900.000 343100.000 0.000,366000.000 343100.000 0.000)", f.myMapView.GetDigitisedGeom)
        Menu(f, "Discard All")
        Assert.Equal("", f.myMapView.GetDigitisedGeom)
        Tap(f, 365900, 343100) : Tap(f, 366000, 343100) : Tap(f, 366100, 343000)
        Menu(f, "DigitiseAccept")
        f.myDataEntry.SetNewFieldValue("Type", "Native")
        Menu(f, "DataEntrySave")
        Assert.Contains("LINESTRING(365900.000 343100.000 0.000,366000.000 343100.000 0.000,366100.000 343000.000 0.000)", Records("Hedge").Single)

        Menu(f, "DoRecord Hedge")
        f.myDataEntry.StartDigitiseProcess()
        Menu(f, "Join Segments")
        Tap(f, 365910, 343100)
        Assert.Equal("LINESTRING(365900.000 343100.000 0.000,366000.000 343100.000 0.000,366100.000 343000.000 0.000)", f.myMapView.GetDigitisedGeom)
        Menu(f, "Offset move")
        Tap(f, 365950, 343120)
        Assert.Equal("LINESTRING(365900.000 343120.000 0.000,366000.000 343120.000 0.000,366100.000 343020.000 0.000)", f.myDataEntry.GetCurrentGeom)
        Answer(1)
        Menu(f, "DataEntryCancel")

        pelritoUtils.SetConfigSetting("PENRECORD", "Rapid")         ' read as the GPS starts
        Menu(f, "GPS")
        Fix(f, 366000, 343000)
        Menu(f, "DoRecord Tree")
        f.myDataEntry.StartDigitiseProcess()
        Menu(f, "DigitiseGPS")
        Fix(f, 366010, 343020)
        Menu(f, "DigitiseAccept")
        f.myDataEntry.SetNewFieldValue("Species", "Oak")
        Menu(f, "DataEntrySave")
        Assert.Contains("POINT(366010.000 343020.000 ", Records("Tree").Single)

        Menu(f, "DoRecord Hedge")
        f.myDataEntry.StartDigitiseProcess()
        Menu(f, "Discard All")
        For Each n As Integer In {0, 10}
            Menu(f, "DigitiseAddNode")
            Fix(f, 366000 + n, 343000)
        Next
        Menu(f, "AutoRecStart")
        For Each n As Integer In {20, 22, 26, 28}                  ' nodes 5 m (AUTORECDIST) apart
            Fix(f, 366000 + n, 343000)
        Next
        Menu(f, "AutoRecSuspend")
        Fix(f, 366040, 343000)
        Menu(f, "DigitiseAccept")
        f.myDataEntry.SetNewFieldValue("Type", "Mixed")
        Menu(f, "DataEntrySave")
        Assert.Matches("LINESTRING\(366000.000 343000.000 [^,]*,366010.000 343000.000 [^,]*,366020.000 343000.000 [^,]*,366026.000 343000.000 [^,]*\)", Records("Hedge").Last)

        Menu(f, "MapView")
        Menu(f, "MapRecord")                                        ' PENRECORD Rapid: Rapid:On
        Answer()
        Tap(f, 365950, 342950)
        Assert.Contains("POINT(365950.000 342950.000 ", Records("Tree").Last)
    End Sub

    ' Select from background (attributes cached), snap a new point's fields to the network,
    ' offset line and double offset, connect a line to a point, 2 Dist, split an area by a line.
    <Fact>
    Public Sub MapEditingTools()
        MakeMapData("{_CLASS:""Field"",_FOID:""D1-1"",_GEOM:""POLYGON((365900 342900 0,366100 342900 0,366100 343000 0,365900 343000 0))"",_STYLE:""Green,1""}," & vbCrLf & _
                    "{_CLASS:""Hedge"",_FOID:""D1-2"",_GEOM:""LINESTRING(366000 342850 0,366000 343050 0)"",_STYLE:""Blue,1"",Type:""Native""}," & vbCrLf & _
                    "{_CLASS:""Pipe"",_FOID:""D1-3"",_GEOM:""LINESTRING(365800 343300 0,366200 343300 0)"",_STYLE:""Blue,1""}," & vbCrLf & _
                    "{_CLASS:""Manhole"",_FOID:""D1-4"",_GEOM:""POINT(366250 343300 0)"",_STYLE:""Red,1""}," & vbCrLf & _
                    "{_CLASS:""Tree"",_FOID:""D1-5"",_GEOM:""POINT(365800 343400 0)"",_STYLE:""Green,1"",Species:""Ash""}," & vbCrLf & _
                    "{_CLASS:""Tree"",_FOID:""D1-6"",_GEOM:""POINT(365900 343400 0)"",_STYLE:""Green,1"",Species:""Ash""}," & vbCrLf)
        Dim sForms As String = pelritoUtils.GetMyDaldarixFormsFolder()
        File.WriteAllText(sForms & "\Gully.JSN", "{FeatureType:""Point""}," & vbCrLf & "{FieldName:""OnNetwork"",FieldDesc:""On network"",Default:""!CLOSESTBK""}," & vbCrLf & _
                          "{FieldName:""ROAD"",FieldDesc:""Road""}," & vbCrLf & "{FieldName:""USRN"",FieldDesc:""USRN""}," & vbCrLf)
        File.WriteAllText(sForms & "\Pipe.JSN", "{FeatureType:""Linear""}," & vbCrLf & "{FieldName:""DownstreamID"",FieldDesc:""Downstream""}," & vbCrLf)
        Dim f As frmMain = StartMain()
        Menu(f, "MapView")

        Menu(f, "Select from background")
        Press("OK")
        Tap(f, 365750, 342950)
        Assert.Equal("P1", pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\PIPEID.TXT"))

        Menu(f, "DoRecord Gully")
        f.myDataEntry.StartDigitiseProcess()
        Tap(f, 366000, 343140)
        Menu(f, "DigitiseAccept")
        Menu(f, "DataEntrySave")
        Assert.Contains("ROAD:""CL1"",USRN:""99""", Records("Gully").Single)

        Tap(f, 366000, 343300)                                      ' selects pipe D1-3
        Menu(f, "Connect to point")
        Press("Yes")
        Tap(f, 366250, 343300)                                      ' manhole D1-4
        Menu(f, "DataEntrySave")
        Assert.Contains("_GEOM:""LINESTRING(365800.000 343300.000 0.000,366250.000 343300.000 0.000)""", Records("Pipe").Single(Function(s) s.Contains("D1-3")))
        Assert.Contains("DownstreamID:""D1-4""", Records("Pipe").Single(Function(s) s.Contains("D1-3")))

        ' With MAINTAINCONNECTIVITY the pipe's end goes along with manhole D1-4: saved in place, moved
        ' and moved back.
        File.WriteAllText(sForms & "\Manhole.JSN", "{FeatureType:""Point""}," & vbCrLf)
        pelritoUtils.SetConfigSetting("MAINTAINCONNECTIVITY", "True")
        For Each x As Integer In {366250, 366300, 366250}
            Engine(f).SetSelectedFeature(CType(GetField(f, "_myDataEngine"), pelritoDataEngine).pelritoFeatureList.Single(Function(m) m.sFOID = "D1-4"))
            Menu(f, "MapViewEdit")
            f.myDataEntry.StartDigitiseProcess()
            Tap(f, x, 343300)
            Menu(f, "DigitiseAccept")
            Menu(f, "DataEntrySave")
            Assert.Contains(" 0.000," & x & ".000 343300.000 0.000)", Records("Pipe").Single(Function(s) s.Contains("D1-3")))
        Next

        Tap(f, 366000, 343300)
        AnswerSIP("10")
        Menu(f, "Offset line")
        Tap(f, 366000, 343330)                                      ' the side
        Assert.Contains("LINESTRING(365800.000 343310.000 0.000,366250.000 343310.000 0.000)", Records("Pipe").Last)
        Tap(f, 366000, 343280)                                      ' D1-3 alone, away from its offset
        AnswerSIP("5")
        Menu(f, "Double offset")
        Assert.Equal(2, Records("Pipe").Where(Function(s) s.Contains(" 343305.000 ") Or s.Contains(" 343295.000 ")).Count)

        Menu(f, "2 Dist")
        Tap(f, 365802, 343401) : Tap(f, 365898, 343399)             ' trees D1-5 and D1-6, 100 m apart
        Dim d2 As frm2Dist = Application.OpenForms.OfType(Of frm2Dist)().Single
        AnswerSIP("60", "80")
        d2.btnD1.PerformClick()
        d2.btnD2.PerformClick()
        d2.btnCreate.PerformClick()                                 ' Show Circles
        Tap(f, 365830, 343440)                                      ' the northern crossing
        d2.btnCreatePt.PerformClick()
        Assert.Contains("POINT(365836.000 343448.000 ", Records("CONSTRUCTION").Single)

        Tap(f, 365950, 342950)                                      ' inside field D1-1
        Menu(f, "Split area")
        Tap(f, 366000, 342870)                                      ' hedge D1-2 across it
        Dim fields As List(Of String) = Records("Field")
        Assert.Equal(2, fields.Count)
        Assert.True(fields.All(Function(s) s.Contains("10000.000""") And s.Contains("366000.000 342900.000")))
    End Sub

    ' Navigation to a job point from the map toolbox: the panel's arrow and distance to go
    ' follow the fixes (and map taps as manual fixes); a tap on the panel ends it; then navigation
    ' to the last snapped background point.
    <Fact>
    Public Sub NavigateToFeatureAndBackgroundPoint()
        MakeMapData("{_CLASS:""Tree"",_FOID:""D1-1"",_GEOM:""POINT(366050 343050 0)"",_STYLE:""Green,1"",Species:""Oak""}," & vbCrLf)
        Dim f As frmMain = StartMain()
        Menu(f, "MapView")
        Menu(f, "GPS")
        Fix(f, 366000, 343000)
        Tap(f, 366050, 343050)
        Menu(f, "MapToolbox")
        Answer(1)                                                   ' Start navigation? Yes
        Menu(f, "Navigate")
        Fix(f, 366000, 343000)
        Dim m As mMapView = f.myMapView
        Assert.True(m.panelNavigate.Visible)
        Assert.Equal("71m to go", m.lblNavInstruction.Text)
        Dim b As New Bitmap(m.picNav.Width, m.picNav.Height)
        m.picNav.DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
        Assert.Equal(Color.Red.ToArgb, b.GetPixel(b.Width \ 2, b.Height \ 2).ToArgb)     ' the arrow
        Tap(f, 366047, 343046)                                      ' a manual fix
        Assert.Equal("5.0m to go", m.lblNavInstruction.Text)
        Invoke(m, "picNav_Click", Nothing, EventArgs.Empty)
        Assert.False(m.panelNavigate.Visible)

        Menu(f, "Select from background")
        Press("OK")
        Tap(f, 365750, 342950)                                      ' the LiveNetwork main
        Menu(f, "MapToolbox")
        Answer(1)
        Menu(f, "Navigate")
        Fix(f, 366000, 343000)
        Assert.True(m.panelNavigate.Visible)
        Assert.Equal("304m to go", m.lblNavInstruction.Text)       ' to its last node (366300, 342950)
    End Sub
End Class
