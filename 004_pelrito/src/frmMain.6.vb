' Completes data entry on the main form and handles the work that follows a save. It also builds
' derived features, queues live feed messages, deletes features and starts map navigation.
' FinishDataEntry is the hub: it reads the edited record, validates it, and stores it through the
' data engine. Then, depending on form flags, it calls MoveAnyLinearNodesAtLocation,
' CreateSecondaryFeatures and StoreLiveFeedMessage in that order. StoreLiveFeedMessage keeps the
' last issued message ID in a form field so that IDs keep rising across calls. The navigation code
' reads the feature list through FindLastGolfPoints and FindLastGolfGreen for its multi-point
' modes.
Imports System.IO

Partial Public Class frmMain
    Inherits Form

#Region "VARIABLE DECLARATIONS"
    ''' <summary>
    ''' Last live feed message ID handed out by StoreLiveFeedMessage. Because it starts at 0, the
    ''' first message takes its ID straight from the clock, and every later ID is strictly greater
    ''' than the one before it.
    ''' </summary>
    Private _lLastLiveFeedMsgID As Long = 0

#End Region

    ''' <summary>
    ''' Drags the end nodes of linear features that sat on a moved point over to the point's new
    ''' position, then stores each changed feature again. When the live feed is on, it also queues a
    ''' message for each one.
    ''' </summary>
    Private Sub MoveAnyLinearNodesAtLocation(ByVal sOriginalGEOM As String, ByVal sNewGEOM As String)
        ' Only a point move can carry line ends with it, and the test reads the form field rather
        ' than the sOriginalGEOMBeforeMove argument; FinishDataEntry passes that same field as the
        ' argument.
        If Not _sOriginalGEOMBeforeMove.StartsWith("POINT") Then Exit Sub
        Dim pt1 As New pelritoMaths.dPT3d(sOriginalGEOM)
        Dim pt2 As New pelritoMaths.dPT3d(sNewGEOM)
        Dim i As Integer = 0
        ' The loop uses an index instead of For Each because changed features are re-examined by
        ' stepping the index back.
        Do While i < _myDataEngine.pelritoFeatureList.Count
            Dim bSkip As Boolean = False
            Dim ckFeature As pelritoDataEngine.pelritoFeature = _myDataEngine.pelritoFeatureList.Item(i)
            ' Only features of type code 2 that have at least two nodes have distinct start and
            ' end nodes to move.
            If ckFeature.iFeaturetype <> 2 Then bSkip = True
            If ckFeature.NodeList.Count <= 1 Then bSkip = True

            If Not bSkip Then
                Dim bChanged As Boolean = False
                ' An end counts as touching when it lies within 0.005 of the old point in plan.
                ' For example, an end at (100.002, 200.001) against an old point at (100, 200) is
                ' about 0.0022 away, so it is snapped. The IsSamePt test skips ends that already
                ' equal the new point.
                If pelritoMaths.GetDist(pt1.X, pt1.Y, ckFeature.NodeList.First.X, ckFeature.NodeList.First.Y) < 0.005 AndAlso Not IsSamePt(ckFeature.NodeList.First, pt2) Then
                    ckFeature.NodeList.RemoveAt(0)
                    ckFeature.NodeList.Insert(0, pt2)
                    bChanged = True
                End If
                ' The last node is tested on its own, so a closed line whose first and last nodes
                ' both touched the old point has both ends moved.
                If pelritoMaths.GetDist(pt1.X, pt1.Y, ckFeature.NodeList.Last.X, ckFeature.NodeList.Last.Y) < 0.005 AndAlso Not IsSamePt(ckFeature.NodeList.Last, pt2) Then
                    ckFeature.NodeList.RemoveAt(ckFeature.NodeList.Count - 1)
                    ckFeature.NodeList.Add(pt2)
                    bChanged = True
                End If
                ' The node list is turned back into WKT and stored against the feature's FOID, and
                ' the same WKT goes into the live feed message.
                If bChanged Then
                    Dim sUpdatedGeom As String = pelritoMaths.PolyLinetoWKT(ckFeature.NodeList, False)
                    _myDataEngine.SetNewLocation(ckFeature.sFOID, sUpdatedGeom)
                    If _bLiveFeed Then
                        Dim sJSON As String = ckFeature.GetFullSourceData
                        StoreLiveFeedMessage(ckFeature.sCLASS, ckFeature.sFOID, sUpdatedGeom, sJSON)
                    End If
                    ' Stepping back makes the next pass re-examine this same feature. Its replaced
                    ' ends now equal pt2, so IsSamePt keeps that pass from changing anything
                    ' again.
                    i = i - 1
                End If
            End If
            i = i + 1
        Loop
    End Sub

    ''' <summary>
    ''' Exact equality on all three coordinates, with no tolerance, unlike the 0.005 distance test
    ''' used to find touching ends.
    ''' </summary>
    Private Function IsSamePt(ByVal ptA As pelritoMaths.dPT3d, ByVal ptB As pelritoMaths.dPT3d) As Boolean
        Return ptA.X = ptB.X AndAlso ptA.Y = ptB.Y AndAlso ptA.Z = ptB.Z
    End Function

    ''' <summary>
    ''' Derives up to three child features from a saved feature's JSON: a root circle, a crown
    ''' outline and an edge strip. Each child's class and FOID are the parent's with a "-Dia",
    ''' "-Crown" or "-Edge" suffix, and its JSON holds only PARENTID. bNew decides whether each
    ''' child is stored as new or as an update under that FOID.
    ''' </summary>
    Private Sub CreateSecondaryFeatures(ByVal sFOID As String, ByVal sGEOM As String, ByVal sClass As String, ByVal sJSON As String, ByVal bNew As Boolean)
        Dim dWidth As Double
        Dim sWidth As String
        Dim sSurveyed As String
        Dim sNewClass As String
        Dim sNewFOID As String
        Dim sNewGEOM As String
        Dim sNewJSON As String
        Dim iNewCode As Integer

        ' The root circle is built only when Root_dia is present and parses to a positive number.
        ' A blank or zero value creates no "-Dia" child.
        Dim sRootSize As String = pelritoUtils.ExtractJSONfield("Root_dia", sJSON)
        If sRootSize <> "" Then
            Dim iRadius As Double = pelritoUtils.ToDouble(sRootSize)
            If iRadius > 0 Then
                sNewClass = sClass & "-Dia"
                sNewFOID = sFOID & "-Dia"
                ' The Root_dia value is passed to ConvertGeomtoGridCircles unchanged, along with a
                ' fixed count of 1.
                sNewGEOM = pelritoMaths.ConvertGeomtoGridCircles(sGEOM, 1, iRadius)
                sNewJSON = pelritoUtils.mkJSONpair("PARENTID", sFOID)
                If bNew Then
                    _myDataEngine.StoreNewFeature(sNewClass, sNewFOID, sNewGEOM, sNewJSON)
                Else
                    iNewCode = _myDataEngine.StoreUpdatedFeature(sNewClass, sNewFOID, sNewGEOM, sNewJSON)
                End If
            End If
        End If

        Dim sCrownNorth As String = pelritoUtils.ExtractJSONfield("cs_n", sJSON)
        If sCrownNorth <> "" Then
            Dim sCrownEast As String = pelritoUtils.ExtractJSONfield("cs_e", sJSON)
            Dim sCrownSouth As String = pelritoUtils.ExtractJSONfield("cs_s", sJSON)
            Dim sCrownWest As String = pelritoUtils.ExtractJSONfield("cs_w", sJSON)
            Dim dNorth As Double = pelritoUtils.ToDouble(sCrownNorth)
            Dim dEast As Double = pelritoUtils.ToDouble(sCrownEast)
            Dim dSouth As Double = pelritoUtils.ToDouble(sCrownSouth)
            Dim dWest As Double = pelritoUtils.ToDouble(sCrownWest)
            ' The crown is placed around the parent geometry, which is parsed as a single point.
            Dim midPt As New pelritoMaths.dPT3d(sGEOM)

            Dim ptsList As New List(Of pelritoMaths.dPT3d)

            ' Four extreme points go north, east, south and west of the centre, with Z set to 0.
            ' For example, centre (10, 20) with N=3, E=2, S=1 and W=4 gives (10, 23), (12, 20),
            ' (10, 19) and (6, 20). GenerateSmoothedEllipse then rounds these into an outline.
            ptsList.Add(New pelritoMaths.dPT3d(midPt.X, midPt.Y + dNorth, 0))
            ptsList.Add(New pelritoMaths.dPT3d(midPt.X + dEast, midPt.Y, 0))
            ptsList.Add(New pelritoMaths.dPT3d(midPt.X, midPt.Y - dSouth, 0))
            ptsList.Add(New pelritoMaths.dPT3d(midPt.X - dWest, midPt.Y, 0))

            ' The smoothed points are written as closed WKT (the True argument to PolyLinetoWKT),
            ' in the same way as the edge ring below.
            Dim smoothPtsList As List(Of pelritoMaths.dPT3d) = pelritoMaths.GenerateSmoothedEllipse(ptsList)

            Dim swktGeom As String = pelritoMaths.PolyLinetoWKT(smoothPtsList, True)
            sNewClass = sClass & "-Crown"
            sNewFOID = sFOID & "-Crown"
            sNewJSON = pelritoUtils.mkJSONpair("PARENTID", sFOID)
            If bNew Then
                _myDataEngine.StoreNewFeature(sNewClass, sNewFOID, swktGeom, sNewJSON)
            Else
                iNewCode = _myDataEngine.StoreUpdatedFeature(sNewClass, sNewFOID, swktGeom, sNewJSON)
            End If

        End If

        ' An edge strip needs both a width and a Surveyed side. The non-short-circuit And is
        ' harmless here because both values are plain strings.
        sWidth = pelritoUtils.ExtractJSONfield("width", sJSON)
        sSurveyed = pelritoUtils.ExtractJSONfield("Surveyed", sJSON)
        If sWidth <> "" And sSurveyed <> "" Then
            dWidth = pelritoUtils.ToDouble(sWidth)
            Dim ptsList As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sGEOM, ptsList)
            Dim ptsList2 As New List(Of pelritoMaths.dPT3d)
            ' Surveyed chooses which side the strip grows toward. "Right" flips the sign of the
            ' offset. "Centre" first shifts the base line by minus half the width, so that the
            ' later full-width offset ends half a width on the other side. For example, width 4
            ' gives edges at -2 and +2, in ApplyOffset's sign convention. Any other value offsets
            ' by the width as given.
            If sSurveyed = "Right" Then
                dWidth = dWidth * -1
            ElseIf sSurveyed = "Centre" Then
                ' The shifted line replaces the base line point by point, so the following
                ' ApplyOffset measures from the first edge.
                pelritoMaths.ApplyOffset(ptsList, -dWidth / 2, ptsList2)
                ptsList.Clear()
                For Each workPT As pelritoMaths.dPT3d In ptsList2
                    ptsList.Add(workPT)
                Next
            End If

            ' The offset edge is reversed and appended after the base edge. The ring then runs out
            ' along one side and back along the other, which makes a closed outline rather than a
            ' self-crossing one.
            pelritoMaths.ApplyOffset(ptsList, dWidth, ptsList2)
            ptsList2.Reverse()
            For Each workPT As pelritoMaths.dPT3d In ptsList2
                ptsList.Add(workPT)
            Next
            ' The ring is written as closed WKT and stored as the "-Edge" child with the parent
            ' FOID as PARENTID.
            Dim swktGeom As String = pelritoMaths.PolyLinetoWKT(ptsList, True)
            sNewClass = sClass & "-Edge"
            sNewFOID = sFOID & "-Edge"
            sNewJSON = pelritoUtils.mkJSONpair("PARENTID", sFOID)
            If bNew Then
                _myDataEngine.StoreNewFeature(sNewClass, sNewFOID, swktGeom, sNewJSON)
            Else
                iNewCode = _myDataEngine.StoreUpdatedFeature(sNewClass, sNewFOID, swktGeom, sNewJSON)
            End If
        End If
    End Sub

#Region "LIVE FEED HANDLING"

    'simple pairing to json fragment
    Private Function upk(ByVal sField As String, ByVal sValue As String) As String
        Dim sRet As String
        ' Only the field name is wrapped in double quotes here. How the value is written is left
        ' to mkJSONpair.
        sRet = pelritoUtils.mkJSONpair(ChrW(34) & sField & ChrW(34), sValue)
        Return sRet
    End Function

    'quick en to latlng with option to use NMEA gps
    Private Function QuickENZtoLatlng(pt As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
        ' Converts with either the NMEA converter or the GPStsip converter, chosen by
        ' _bUseNMEAgps.
        Dim retPt As New pelritoMaths.dPT3d
        Dim dLat As Double = 0
        Dim dLng As Double = 0
        Dim dAlt As Double = 0
        If _bUseNMEAgps Then
            NMEA.ENToLatLng(pt.X, pt.Y, pt.Z, dLat, dLng, dAlt)
        Else
            GPStsip.ENToLatLng(pt.X, pt.Y, pt.Z, dLat, dLng, dAlt)
        End If
        ' The result uses X for longitude and Y for latitude, matching the easting-then-northing
        ' order of the input point.
        retPt.X = dLng
        retPt.Y = dLat
        retPt.Z = dAlt
        Return retPt
    End Function

    'latlng to extended en Using NMEA gps
    Private Function QuickLatlngToENZ(pt As pelritoMaths.dPT3d) As pelritoMaths.dPT3d
        Dim retPt As New pelritoMaths.dPT3d
        Dim dN As Double = 0
        Dim dE As Double = 0
        Dim dUnk As Double = 0
        ' Conversion happens only with the NMEA source. Otherwise the easting, northing and third
        ' value all stay 0.
        If _bUseNMEAgps Then
            NMEA.LatLngToEN2(pt.Y, pt.X, pt.Z, dE, dN, dUnk)
        End If
        retPt.X = dE
        retPt.Y = dN
        retPt.Z = dUnk
        Return retPt
    End Function

    'form a live feed style node link from elements
    Private Function APINode(pt As pelritoMaths.dPT3d) As String
        Dim sRet As String
        Dim ptLatLng As New pelritoMaths.dPT3d(-2.01, 53, 0)
        ptLatLng = QuickENZtoLatlng(pt)

        Dim sSubEN As String = upk("x", CStr(pt.X)) & "," & upk("y", CStr(pt.Y))
        ' Builds one node's fields: "lat" and "lng" from the conversion, an "eastNorth" object
        ' holding the original x and y, and "alt". Note that "alt" is taken from the input Z, not
        ' from the converted altitude. The caller adds the surrounding braces.
        sRet = upk("lat", CStr(ptLatLng.Y)) & "," & upk("lng", CStr(ptLatLng.X)) & "," & ChrW(34) & "eastNorth" & ChrW(34) & ":{" & sSubEN & "}," & upk("alt", CStr(pt.Z))
        Return sRet
    End Function

    'form a geom which the daldarix live feed geoserver instance will accpet.
    Private Function GenAPIGeom(sGEOM As String, ByRef sType As String) As String
        Dim sRetGeom As String = ""
        ' A point becomes a single braced node and sets the type to "Point".
        If sGEOM.StartsWith("POINT") Then
            'a point
            sType = "Point"
            Dim pt As New pelritoMaths.dPT3d(sGEOM)
            'add node
            sRetGeom = "{" & APINode(pt) & "}"
        End If

        ' Lines and polygons become a comma-separated list of braced nodes, one per vertex, with
        ' the type set to "Linear" or "Area". Any other geometry returns an empty string and
        ' leaves sType as the caller set it.
        If sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
            'a poly line or a polygon
            'set type
            If sGEOM.StartsWith("LINESTRING") Then sType = "Linear"
            If sGEOM.StartsWith("POLYGON") Then sType = "Area"

            Dim ptList As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sGEOM, ptList)
            'add each point
            For Each pt As pelritoMaths.dPT3d In ptList
                sRetGeom = sRetGeom & "{" & APINode(pt) & "},"
            Next
            'remove last comma from geom eith coord,, propety string
            sRetGeom = sRetGeom.Trim(","c)
        End If
        ' Because each node starts with "{", Trim can only remove the trailing comma added after
        ' the last node. A two-vertex LINESTRING gives "{...},{...}".
        Return sRetGeom
    End Function

    'make geom URL friendly for web portion of geoserver
    Private Function mkURLSafeJSON(sJSON As String)
        Dim sNew As String = sJSON
        ' The percent sign must be escaped before the ampersand. Otherwise the "%26" produced for
        ' "&" would become "%2526". An ampersand is escaped because the message uses "&" to
        ' separate its fields.
        sNew = sNew.Replace("%", "%25")
        sNew = sNew.Replace("&", "%26")
        Return sNew
    End Function

    'replace field name spaces with undersores - Live feed portion of geoserver ingnores spaces in feild names
    Private Function RemoveSpacesFromJSONFields(sJSON As String)
        Dim allNames As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        For Each sFieldName As String In allNames
            ' Replace works on the whole JSON string. Any other occurrence of the same text,
            ' including inside values, gets underscores too.
            If sFieldName.Contains(" ") Then sJSON = sJSON.Replace(sFieldName, sFieldName.Replace(" ", "_"))
        Next
        Return sJSON
    End Function

    'store live feed message for later transfer
    Private Sub StoreLiveFeedMessage(sClass As String, sFOID As String, sGEOM As String, sJSON As String)
        ' Builds one live feed message and writes it as a file in the cache folder, then asks for
        ' the next queued message to be sent.
        Dim dt As Date = DateTime.Now
        Dim dl As Long = dt.Ticks
        ' For present-day clock values Ticks has 18 digits, so keeping the first 11 gives steps of
        ' 10,000,000 ticks, which is one second. A message stored within the same second as the
        ' previous one takes the next ID up.
        Dim lMsgID As Long = CLng(dl.ToString.Substring(0, 11))
        ' IDs never repeat or go backwards within a session. Two messages in the same second get N
        ' and N+1. If the next second's clock ID is also N+1, that message is bumped to N+2.
        If lMsgID <= _lLastLiveFeedMsgID Then lMsgID = _lLastLiveFeedMsgID + 1
        _lLastLiveFeedMsgID = lMsgID
        Dim sMsgID As String = lMsgID.ToString

        Dim sNodes As String = ""
        Dim sGeomType As String = ""
        Dim sData As String = ""

        'remove all spaces from json field names
        sJSON = CStr(RemoveSpacesFromJSONFields(sJSON))

        'url safe json
        sData = CStr(mkURLSafeJSON(sJSON))
        'json safe update geom
        sNodes = GenAPIGeom(sGEOM, sGeomType)

        Dim sFull As String = ""
        ' Assembles the digitiser body: the node list, the geometry type, the class as the form
        ' name, a fixed colour, and the cleaned JSON under "data". Only % and & were escaped in
        ' the data; the other characters pass through as they are.
        sFull = "points:[" & sNodes & "]," & upk("type", sGeomType) & "," & upk("form", sClass) & "," & upk("color", "Red") & ",""data"":{" & sData & "}"

        Dim sKcapDate As String = pelritoUtils.LongReadableDateAndTime(DateTime.Now)


        Dim sFieldUser As String = pelritoUtils.GetConfigSetting("USERNAME")
        Dim sJobName As String = Path.GetFileNameWithoutExtension(pelritoUtils.GetConfigSetting("CURRENTJOB"))
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")

        Dim sFullMsg As String
        ' The message starts with "&" and is laid out as form fields. Each plain header value goes
        ' through Uri.EscapeDataString, while digitiserJson carries the body built above.
        sFullMsg = "&msgId=" & sMsgID & "&company=" & Uri.EscapeDataString(sCompany) & "&formname=" & Uri.EscapeDataString(sClass) & "&FieldUser=" & Uri.EscapeDataString(sFieldUser) & "&Foid=" & Uri.EscapeDataString(sFOID) & "&kCapDate=" & Uri.EscapeDataString(sKcapDate) & "&JobName=" & Uri.EscapeDataString(sJobName) & "&digitiserJson=[{" & sFull & "}]"

        ' The file name carries the message ID, so the rising IDs also keep cache file names
        ' distinct and ordered.
        Dim sFilename As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\LF" & sMsgID & ".msg"
        pelritoUtils.WriteCompleteFile(sFilename, sFullMsg)
        ' Sending is attempted straight after the file is written. The file stays in the cache for
        ' later transfer.
        SendNextQueuedMessage()
    End Sub

#End Region

    ''' <summary>
    ''' Marks the parent feature as not complete when a child's defect value reads as parked but not
    ''' final. The defect field name comes from DEFECTFIELD and falls back to "Defect".
    ''' </summary>
    Private Sub SetGullyCleanFlags(sJSON As String, sParentFOID As String)
        Dim sDefectField As String = pelritoUtils.GetConfigSetting("DEFECTFIELD")
        If sDefectField = "" Then sDefectField = "Defect"
        Dim sDefectValue As String = (pelritoUtils.ExtractJSONfield(sDefectField, sJSON)).ToUpper
        ' The test ignores case because the value is upper-cased first. For example, "Parked -
        ' awaiting access" sets Complete to "No", while "Parked final" leaves the parent alone.
        If sDefectValue.Contains("PARKED") And Not sDefectValue.Contains("FINAL") Then
            _myDataEngine.UpdateSingleFieldValue(sParentFOID, "Complete", "No", False, True)
        End If
    End Sub

    ''' <summary>
    ''' Closes the data entry screen, optionally saving. bNew is returned ByRef from the grid. The
    ''' function returns False when control has been handed to another screen or flow, or when
    ''' validation failed. It returns True only after the full wrap-up at the end has run.
    ''' </summary>
    Private Function FinishDataEntry(ByVal bSave As Boolean, ByRef bNew As Boolean) As Boolean
        'update any edited data fields, returning new flag ad jason to pass to dataengine in case a save is required
        Dim sClass As String = ""
        Dim sFOID As String = ""
        Dim sGEOM As String = ""
        Dim sJSON As String = ""
        Dim sParentFOID As String = ""

        bNew = False
        ' The edited class, FOID, geometry and JSON all come out of the data entry grid here, and
        ' the rest of the method works on these locals.
        myDataEntry.GetUpdatedDataGrid(bNew, sClass, sFOID, sGEOM, sJSON, bSave)
        myDataEntry.SetNewNMEA("", False)
        ' For the OccStn class, the geometry is replaced by the result of ReverseLaserSetup on the
        ' JSON.
        If sClass = "OccStn" Then
            'reverse occstn setup
            sGEOM = CStr(ReverseLaserSetup(sJSON))
        End If

        myMapView.SetNextGPSFunction(0)
        ' The construction chunk is read before the construction preview is cleared two lines
        ' below.
        Dim sThisChunk As String = myMapView.GetConstructionNodeChunk
        myMapView.SetPreviewGeom("CLEAR")
        myMapView.SetPreviewGeom("CLEARCONSTRUCTION")
        timerPDFopened.Enabled = False

        ' Validation happens only when saving, and it returns False before anything is stored.
        ' After that, a geometry of "EMPTY" is saved as POINT(0 0).
        If bSave Then
            If sGEOM = "" Then
                myPopup.askQuestion("Geometry field not completed", "OK")
                Return False
            End If
            'check all mandatory fields have now been completed
            Dim sMissingFields As String = myDataEntry.GetUnfilledMandatoryFields()
            If sMissingFields <> "" Then
                myPopup.askQuestion("The following mandatory fields have not been completed" & Environment.NewLine & Environment.NewLine & sMissingFields, "OK")
                Return False
            End If
            If sGEOM = "EMPTY" Then
                sGEOM = "POINT(0 0)"
            End If

            ' GetIsChildFlag fills sParentFOID ByRef. That value later decides whether control
            ' returns to the parent's edit screen.
            If myDataEntry.GetIsChildFlag(sParentFOID) = True Then
                SetGullyCleanFlags(sJSON, sParentFOID)
            End If

        Else
            'undo any parent child flags
            If myDataEntry.GetIsChildFlag(sParentFOID) = True Then
                UndoParentFlags()
            End If
        End If

        HandleSingleInspectionLogic(sJSON)
        ResetAppHeader()
        ' Grid classes have their geometry expanded from the JSON before storing, so the expanded
        ' shape is what gets saved and what feeds the later steps.
        If sClass.ToUpper = "GRIDLINES" Then
            sGEOM = ExpandGrid(sGEOM, sJSON)
        End If

        If sClass.ToUpper = "GRIDCIRCLES" Then
            sGEOM = ExpandGridCircles(sGEOM, sJSON)
        End If

        If bSave Then
            Cursor.Current = Cursors.WaitCursor
            ' After the store, the order matters. Linked line ends are moved and secondary
            ' features are derived from the stored geometry, and only then is the live feed
            ' message queued for the main feature.
            If bNew Then
                'create new database record
                _myDataEngine.StoreNewFeature(sClass, sFOID, sGEOM, sJSON)
                myDataView.SetOutOfDateFlag()
                UpdateMetrics(sClass, "+1")
                pelritoUtils.SetConfigSetting("LASTFEATURE", sClass)
            Else
                'update existing database record
                Dim iCode As Integer = _myDataEngine.StoreUpdatedFeature(sClass, sFOID, sGEOM, sJSON)
                myDataView.QuickGridUpdate(sFOID, iCode)
            End If

            ' _bGeomChange and _sOriginalGEOMBeforeMove are form fields set outside this method.
            ' The old position comes from there, not from the grid.
            If _bGeomChange Then
                MoveAnyLinearNodesAtLocation(_sOriginalGEOMBeforeMove, sGEOM)
            End If

            'add this data entry to the current job as defined
            If sThisChunk <> "" Then
                AddChunkToCurrentJob(sThisChunk)
            End If

            'PASS TO NEW FUNCTION FOR CREATION OF ANY SECONDARY FEATURES OF THIS MAIN FEATURE 
            If _bCreateSecondaryFeatures Then
                CreateSecondaryFeatures(sFOID, sGEOM, sClass, sJSON, bNew)
            End If
            If _bLiveFeed Then
                StoreLiveFeedMessage(sClass, sFOID, sGEOM, sJSON)
            End If

            ' When the record belongs to a parent that can still be found, control goes back to
            ' the parent's edit screen. Further inspections, child features and the remaining
            ' wrap-up are then skipped.
            If sParentFOID <> "" Then
                Dim MyFeature As pelritoDataEngine.pelritoFeature = FindFeatureByFOID(sParentFOID)
                If MyFeature IsNot Nothing Then
                    ShowDataEdit(MyFeature)
                    Return False
                End If
            End If
            myMapView.JobRedraw(True)

            'check if more inspection steps added to this one
            Dim sReturnFOID As String = ""
            ' AddInspection and AddChildFeature each return an FOID in sReturnFOID. A follow-on
            ' recording is started at the saved geometry, and the method returns False so the
            ' normal screen change does not happen.
            If AddInspection(sClass, sReturnFOID) Then
                If Not bNew Then _bRecordFromMap = _bEditedFromMap
                Cursor.Current = Cursors.Default
                SimpleGPSRecord(sReturnFOID, sGEOM)
                Return False
            End If

            Dim bResetChildCancel As Boolean = False
            ' The child path also flags the just-saved feature as a parent, so that its own
            ' children later return to it.
            If AddChildFeature(sClass, sReturnFOID, bNew, bResetChildCancel, sFOID) Then
                If Not bNew Then _bRecordFromMap = _bEditedFromMap
                Cursor.Current = Cursors.Default
                SimpleGPSRecord(sReturnFOID, sGEOM)
                'flag the parent
                myDataEntry.SetIsChildFlag(True, sFOID)
                If bResetChildCancel Then
                    RemoveDataEntryCancelOption()
                End If
                Return False
            End If

            'handle additional paper trail if this is a voucher
            If sJSON.Contains("emailto") Then
                'email format mods
                ExtractEmailAsPriorityMessage(sJSON, sClass, sGEOM)
            End If

            'simple point feature add reading to line add mode
            If _sInsertingPointInString <> "" Then
                Dim sFullGeom As String = _sInsertingPointInString
                _sInsertingPointInString = ""
                SimpleGPSRecord(sFullGeom, sGEOM)
                Return False
            End If
        Else
            If sParentFOID <> "" Then
                Dim MyFeature As pelritoDataEngine.pelritoFeature = FindFeatureByFOID(sParentFOID)
                If MyFeature IsNot Nothing Then
                    ShowDataEdit(MyFeature)
                    Return False
                End If
            End If
        End If

        ' Control reaches here either after a save that started no follow-on recording, or after a
        ' cancel with no parent to return to.
        PostDataEntryReturnToAppropiateScreen(bNew)

        ' In the Relocation and Plotbox workflows, an edit made from the data view moves on to the
        ' next row and returns False. That skips the setup start, port recycling, image clearing
        ' and backup below.
        If bSave And Not bNew And Not _bEditedFromMap Then
            If pelritoUtils.GetConfigSetting("WORKFLOW") = "Relocation" Or pelritoUtils.GetConfigSetting("WORKFLOW") = "Plotbox" Then
                'advance to next row in features form
                myDataView.AdvanceSelectedRow()
                'an edit from dataview, move to next value in list
                Cursor.Current = Cursors.Default
                Return False
            End If
        End If

        If sClass.ToUpper = "TOTALSTN SETUP" Then
            StartFreeStationSetup(sJSON)
        End If

        ' The flag is cleared before the laser is stopped and restarted, so the recycle runs once
        ' per request. The 0.1 second pause separates the stop from the start.
        If _bRecyclePorts Then
            _bRecyclePorts = False
            'STOP THEN START LASER (Hard seperations)
            NMEA.StopLaser()
            pelritoUtils.pauseForSecs(0.1)
            NMEA.StartLaser()
        End If

        Cursor.Current = Cursors.Default


        'remove any stored images to save memory
        If pelritoUtils.GetConfigSetting("SAVELOCALIMAGES") = "False" Then
            ClearAnyJobImages()
        End If

        If _sBackupCard <> "" Then
            BackupNow()
        End If

        myDataEntry.panelBusy.Visible = False
        Return True
    End Function

    ''' <summary>
    ''' Deletes the feature selected in the data view or on the map after a Yes/No question.
    ''' askQuestion returns the 1-based position of the chosen option, so 1 means Yes.
    ''' </summary>
    Private Sub DeleteSelectedFeature(ByVal bFromDataView As Boolean)
        Dim kF As pelritoDataEngine.pelritoFeature = Nothing
        If bFromDataView Then
            kF = myDataView.GetSelectedFeature()
        Else
            kF = myMapView.GetSelectedFeature()
        End If
        If kF Is Nothing Then
            MessageBox.Show("Nothing Selected")
            Exit Sub
        End If

        Dim iRes As Integer = myPopup.askQuestion("Do you really want to delete this '" & kF.sCLASS & "' feature?", "Yes,No")
        If iRes = 1 Then
            ' The job comment is written from the feature's class and FOID before the feature is
            ' deleted.
            myJobManager.AddJobComment(pelritoDataEngine.GetCurrentJob, "FEATUREDELETE", kF.sCLASS & "," & kF.sFOID)
            _myDataEngine.DeleteFeature(kF)
            myDataView.SetOutOfDateFlag()
        End If
        ' The map is redrawn, and the data view shown again, whether or not the user confirmed.
        myMapView.FullMapRedraw(True)
        If bFromDataView Then ShowDataView()
    End Sub

    ''' <summary>
    ''' Deletes the feature the map reports as added last. Unlike DeleteSelectedFeature, it asks no
    ''' question and writes no job comment.
    ''' </summary>
    Private Sub DeleteLastFeature()
        Dim kF As pelritoDataEngine.pelritoFeature = Nothing
        kF = myMapView.GetLastFeatureAdded()
        If kF Is Nothing Then
            MessageBox.Show("Nothing Selected")
            Exit Sub
        End If
        _myDataEngine.DeleteFeature(kF)
        myDataView.SetOutOfDateFlag()
        myMapView.FullMapRedraw(True)
    End Sub

    ''' <summary>
    ''' Scans the whole feature list for classes equal to sP1 and sP2. Callers pass upper case
    ''' because only the class is upper-cased. A later match overwrites an earlier one, so the last
    ''' feature in list order wins, and its first node is used.
    ''' </summary>
    Private Function FindLastGolfPoints(ByVal sP1 As String, ByVal sP2 As String, ByVal iMode As Integer) As List(Of pelritoMaths.dPT3d)
        Dim ckPts As New List(Of pelritoMaths.dPT3d)
        Dim pBOT As New pelritoMaths.dPT3d(0, 0, 0)
        Dim pFOGL As New pelritoMaths.dPT3d(0, 0, 0)
        Dim pFOGR As New pelritoMaths.dPT3d(0, 0, 0)
        Dim workpt As New pelritoMaths.dPT3d(0, 0, 0)

        For Each kF As pelritoDataEngine.pelritoFeature In _myDataEngine.pelritoFeatureList
            If kF.sCLASS.ToUpper = sP1 Then
                pBOT = kF.NodeList.First
            End If
            If kF.sCLASS.ToUpper = sP2 Then
                workpt = kF.NodeList.First
                Dim sSource As String = kF.GetFullSourceData
                ' An sP2 feature whose source data contains "Right" is taken as the right point,
                ' and any other as the left one. workpt always holds the last sP2 match whichever
                ' side it is.
                If sSource.Contains("Right") Then
                    pFOGR = workpt
                Else
                    pFOGL = workpt
                End If
            End If
        Next

        ' A point with |X| of 1 or less counts as not found, which is how the (0, 0, 0) starting
        ' values are filtered out.
        If Math.Abs(pBOT.X) > 1 Then ckPts.Add(pBOT)
        ' The result always starts with the sP1 point when found. Mode 3 adds the last sP2, mode 4
        ' adds left then right, and any other mode returns only the sP1 point. For example, mode 4
        ' with only a left point found returns two points.
        If iMode = 3 Then
            'find last BOT and FOG
            If Math.Abs(workpt.X) > 1 Then ckPts.Add(workpt)
        ElseIf iMode = 4 Then
            'find last BOT, FOGL and FOGR
            If Math.Abs(pFOGL.X) > 1 Then ckPts.Add(pFOGL)
            If Math.Abs(pFOGR.X) > 1 Then ckPts.Add(pFOGR)
        End If

        Return ckPts
    End Function

    ''' <summary>
    ''' Returns the node list of the last feature whose class matches sP1 ignoring case, or an empty
    ''' list if none does.
    ''' </summary>
    Private Function FindLastGolfGreen(ByVal sP1 As String) As List(Of pelritoMaths.dPT3d)
        Dim ckPts As New List(Of pelritoMaths.dPT3d)
        Dim pBOT As New pelritoMaths.dPT3d(0, 0, 0)
        Dim pFOGL As New pelritoMaths.dPT3d(0, 0, 0)
        Dim pFOGR As New pelritoMaths.dPT3d(0, 0, 0)
        Dim ckWorkPt As New pelritoMaths.dPT3d(0, 0, 0)

        For Each kF As pelritoDataEngine.pelritoFeature In _myDataEngine.pelritoFeatureList
            If kF.sCLASS.ToUpper = sP1.ToUpper Then
                ckPts = kF.NodeList
            End If
        Next
        Return ckPts
    End Function

    ''' <summary>
    ''' Starts navigation on the map. In the Golf workflow, a menu first picks a multi-point mode.
    ''' Otherwise, or when Normal is chosen, the target comes from the selection, and then a
    ''' question chooses between point and along-feature navigation. The codes are 1 point, 2 along
    ''' feature, 3 to 5 golf multi-point, 6 to green, 7 quad point.
    ''' </summary>
    Private Sub NavigateToSelectedFeature(ByVal bFromDataView As Boolean)
        Dim kF As pelritoDataEngine.pelritoFeature = Nothing
        Dim pt As pelritoMaths.dPT3d = Nothing
        Dim iNavtype As Integer = 0
        If pelritoUtils.GetConfigSetting("WORKFLOW") = "Golf" Then
            Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY").ToUpper
            Dim sOptions As String
            sOptions = "BOT only,BOT && FOG,BOT && 2FOG,Normal"
            If sCompany = "FENLAVIK" Then sOptions = sOptions & ",FOG/BOG && Green"
            If sCompany.StartsWith("LONGSHOT") Then sOptions = sOptions & ",FOG/BOG && Green"
            If sCompany = "LANVALIA" Then sOptions = sOptions & ",Quad Point"
            ' Menu answers map to modes 5, 3, 4 and 0. Any other answer leaves 0, which falls
            ' through to normal navigation.
            Dim iMulNavRes As Integer = myPopup.askQuestion("Start Multi Point Navigation", sOptions)
            If iMulNavRes = 1 Then iNavtype = 5
            If iMulNavRes = 2 Then iNavtype = 3
            If iMulNavRes = 3 Then iNavtype = 4
            If iMulNavRes = 4 Then iNavtype = 0
            ' Only some COMPANY settings append a fifth option. Its text decides between mode 6
            ' (green) and mode 7 (quad point).
            If iMulNavRes = 5 Then
                If sOptions.Contains("Green") Then iNavtype = 6
                If sOptions.Contains("Quad") Then iNavtype = 7
            End If
        End If

        If iNavtype = 0 Then
            If bFromDataView Then
                kF = myDataView.GetSelectedFeature()
                If kF Is Nothing Then
                    MessageBox.Show("Nothing Selected")
                    Exit Sub
                End If
                pt = kF.NodeList.Item(0)
            Else
                kF = myMapView.GetSelectedFeature()
                If kF IsNot Nothing Then
                    pt = kF.NodeList.Item(0)
                    ' For features of type 2 or 3 chosen on the map, the clicked location replaces
                    ' the first node as the navigation point.
                    If kF.iFeaturetype = 2 Or kF.iFeaturetype = 3 Then
                        pt = myMapView.GetClickedPt()
                    End If
                Else
                    Dim clickedPt As New pelritoMaths.dPT3d(0, 0, 0)
                    If Not myMapView.GetSelectedBackgroundPoint(clickedPt) Then
                        MessageBox.Show("Nothing Selected")
                        Exit Sub
                    End If
                    ' A picked background point is wrapped in a temporary feature, so kF is never
                    ' Nothing after this branch.
                    kF = New pelritoDataEngine.pelritoFeature("Background Feature", "MAN", clickedPt.asWKT, "", -1)
                    pt = kF.NodeList.Item(0)
                End If
            End If

            ' Type 1 features get Yes/No, where 1 means navigate to the point. Other types get
            ' three choices whose answer is itself the mode: 1 point, 2 along feature, 3 cancel.
            If kF.iFeaturetype = 1 Then
                iNavtype = myPopup.askQuestion("Start Navigation to '" & kF.sCLASS & "' feature?", "Yes,No")
                If iNavtype <> 1 Then Exit Sub
            Else
                iNavtype = myPopup.askQuestion("Start Navigation to '" & kF.sCLASS & "' feature?", "Navigate to Point,Navigate along Feature,Cancel")
                If iNavtype = 3 Then Exit Sub
            End If
        End If
        ' The map is shown before the golf lookups. If a lookup then fails, its message appears
        ' and the map stays shown.
        myDataView.Visible = False
        ShowMapView(True)
        If iNavtype = 1 Then
            myMapView.SetNavigationPoint(pt)
        ElseIf iNavtype = 2 Then
            myMapView.SetNavigationFeature(kF.NodeList, 2)
        ElseIf iNavtype = 3 Or iNavtype = 4 Or iNavtype = 5 Then 'golf green and multipoint navigation
            ' The minimum counts match what FindLastGolfPoints can return per mode: mode 3 needs
            ' BOT and FOG, mode 4 needs BOT and both FOGs, and mode 5 needs BOT.
            Dim ckEndPts As List(Of pelritoMaths.dPT3d) = FindLastGolfPoints("BOT", "FOG", iNavtype)
            If iNavtype = 3 And ckEndPts.Count < 2 Then
                MessageBox.Show("Unable To Find BOT / FOG")
                Exit Sub
            End If
            If iNavtype = 4 And ckEndPts.Count < 3 Then
                MessageBox.Show("Unable To Find BOT / 2FOG")
                Exit Sub
            End If
            If iNavtype = 5 And ckEndPts.Count < 1 Then
                MessageBox.Show("Unable To Find BOT")
                Exit Sub
            End If
            myMapView.SetNavigationFeature(ckEndPts, iNavtype)
        ElseIf iNavtype = 6 Then 'fog / bog to green logic
            ' In mode 3 this returns the last FOG then the last BOG. The green outline must have
            ' at least three nodes to form an area.
            Dim ckEndPts As List(Of pelritoMaths.dPT3d) = FindLastGolfPoints("FOG", "BOG", 3)
            If ckEndPts.Count < 2 Then
                MessageBox.Show("Unable To Find FOG / BOG")
                Exit Sub
            End If
            Dim ckGreen As List(Of pelritoMaths.dPT3d) = FindLastGolfGreen("GREEN_OUTLINE")
            If ckGreen.Count < 3 Then
                MessageBox.Show("Unable To Find Green")
                Exit Sub
            End If
            MessageBox.Show("Ready to go")
            myMapView.SetNavigationFeatureEX(ckEndPts, ckGreen, iNavtype)
        ElseIf iNavtype = 7 Then 'normal and BOT/FOG quad point
            ' The final list is BOT, FOG, then the first and last secondary points, which are the
            ' last FL and FR. That makes four points when everything is found.
            Dim ckEndPts As List(Of pelritoMaths.dPT3d) = FindLastGolfPoints("BOT", "FOG", 3)
            Dim ckSecondaries As List(Of pelritoMaths.dPT3d) = FindLastGolfPoints("FL", "FR", 3)
            If ckEndPts.Count < 2 Then
                MessageBox.Show("Unable To Find primary points")
                Exit Sub
            End If
            If ckSecondaries.Count < 2 Then
                MessageBox.Show("Unable To Find secondary points")
                Exit Sub
            End If
            MessageBox.Show("Ready to go")
            ckEndPts.Add(ckSecondaries.First)
            ckEndPts.Add(ckSecondaries.Last)
            myMapView.SetNavigationFeature(ckEndPts, iNavtype)
        End If
    End Sub

    ''' <summary>
    ''' Switches from the map back to data entry, resets the map click mode to 0, and reloads the
    ''' data entry menu. The side map is shown again in split view.
    ''' </summary>
    Private Sub ReturnToDataEntryView()
        myMapView.Visible = False
        myDataEntry.Visible = True
        myMapView.SetClickMode(0)
        MoveMenuLocation(False)
        myMenu.LoadMenu("Data Entry")
        If pelritoUtils.isSplitView() Then ShowSideMap()
    End Sub

    Private Function mkAJobName() As String
        ' The name is the day, the abbreviated month name in the current culture, a hyphen, then
        ' 24-hour hours and minutes. It has no year, and two names made in the same minute are
        ' identical.
        Dim sDate As String = Date.Now.ToString("ddMMM-HHmm")
        Return sDate
    End Function

    Private Function DateTimeOK() As Boolean
        ' Refuses to record when the device clock is earlier than the year in the check. The user
        ' sees a popup and the caller gets False.
        If Date.Now.Year < 2016 Then
            myPopup.askQuestion("Unable to record while device date is incorrect", "OK")
            Return False
        End If
        Return True
    End Function


End Class
