' Builds and reads back a feature-attribute entry grid. A form definition file, one JSON-like
' record per line, is loaded into rows, and default tokens such as !D, !ACC or !CHN are resolved
' into starting values; for an edit, saved values are then poured back in. Each value row holds
' the database field name in column 1 and space-padded text in column 0, and the row before it
' holds the field's definition record in column 1. Default resolution reads _sGEOM, _sClass and
' _sFOID, so these must be set before the form is loaded. On compile, style tweaks and cache-file
' writes run first, and then the grid is flattened into comma-separated key:"value" pairs.
Imports pelrito.utils
Imports pelritoMaths
Imports pelrito.pelritoDataEngine
Imports System.IO
Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports Resco.Controls.SmartGrid

Partial Public Class mDataEntry
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Read by CompileJSNfromGrid: when False in an Inspection workflow, the style colour is forced
    ''' to Gray.
    ''' </summary>
    Private _bNew As Boolean ' Is this a new feature capture or an edit?
    Private _sClass As String
    Private _sFOID As String
    ''' <summary>
    ''' WKT text of the captured geometry; "" makes several defaults fall back to sentinel values,
    ''' and LoadFormDefinitionIntoGrid sets it to "EMPTY" when the form has no feature type.
    ''' </summary>
    Private _sGEOM As String
    ''' <summary>
    ''' Comma-separated style whose first field is a colour; AdjustColorByAttribute swaps that
    ''' colour, and it is written out as the _STYLE key.
    ''' </summary>
    Private _STYLE As String
    Private _sFeatureType As String
    Private _sPossibleChildFeatures As String
    Private _bIsFSA As Boolean
    ''' <summary>
    ''' Becomes True once a field description ends with " Section"; every later non-section field is
    ''' then added with its hide flag set.
    ''' </summary>
    Private _bPaged As Boolean

    Private WithEvents lstDataEntry As Resco.Controls.SmartGrid.SmartGrid

    ''' <summary>
    ''' Worked example with dE=438123, dN=212456: iBoxE=4 and iBoxN=2 pick two letters; the
    ''' remainders 38123 and 12456 give digits "31". For iScale 10000 the 10 km remainders 8123 and
    ''' 2456 append "SE". For iScale 10 the result is letters &amp; "3812_" &amp; "1245".
    ''' </summary>
    Private Function OSTileName(ByVal iScale As Integer, ByVal dE As Double, ByVal dN As Double) As String


        'OSTileName- calculate the OS tile name from an OS 
        'National grid reference
        'The tile name is SQ3456SE for example where 345 is the OS
        'eastings (in 100,000m) and 56 is the OS
        'northings (in 100,000m) SE defines the tile in the
        '10000 national grid

        ' iScale = 10000 - returns 10 KM tile EG SP3812SW
        ' iScale = 10 - returns 10 m tile EG SP388126NW

        Dim iBoxE As Integer
        Dim iBoxN As Integer
        Dim iEasting10000 As Integer
        Dim iNorthing10000 As Integer

        Dim sBox As String
        Dim sOSRef As String
        Dim xlist As String

        sOSRef = ""
        ' Lookup table with two characters per 100 km square and seven squares per northing row
        ' (14 characters). Eastings must be in 0 to 699999 and the computed index must fall inside
        ' the string, otherwise Substring throws.
        xlist = "SVSWSXSYSZTV----SRSSSTSUTQTR--SMSNSOSPTLTM----SHSJSKTFTG----" & _
        "SCSDSETA----NWNXNYNZ------NRNSNTNU----NLNMNNNO------NFNGNHNJNK----" & _
        "NANBNCND------------HYHZ----------HTHU------------HP----"

        'Number of 100 km easting(to nearest 100km)
        iBoxE = Math.Floor(dE / 100000)

        'Number of 100 km northing(to nearest 100km)
        iBoxN = Math.Floor(dN / 100000)

        ' Index = iBoxN*14 + iBoxE*2, so iBoxE=4 and iBoxN=2 read the two characters at position
        ' 36.
        sOSRef = xlist.Substring(iBoxN * 14 + iBoxE * 2, 2)

        ' Reduces both coordinates to offsets inside the 100 km square, so they are 0 to 99999 and
        ' give one digit each below.
        dE = dE - Convert.ToDouble(iBoxE) * 100000
        dN = dN - Convert.ToDouble(iBoxN) * 100000


        'Number of 10 km easting (to nearest 10km)            
        iEasting10000 = Math.Floor(dE / 10000)

        'Number of 10 km northing(to nearest 10km)
        iNorthing10000 = Math.Floor(dN / 10000)

        sOSRef = sOSRef & iEasting10000.ToString & iNorthing10000.ToString

        If iScale = 10000 Then
            Dim sNorthSouth As String
            Dim sEastWest As String
            sEastWest = "W"
            sNorthSouth = "S"

            dE = dE - Convert.ToDouble(iEasting10000) * 10000
            dN = dN - Convert.ToDouble(iNorthing10000) * 10000

            ' Strict comparison: an offset of exactly 5000 stays in the W or S half.
            If (dE > 5000) Then sEastWest = "E"
            If (dN > 5000) Then sNorthSouth = "N"

            sBox = sNorthSouth & sEastWest

            sOSRef = sOSRef & sBox

        ElseIf iScale = 10 Then

            'Number of 1 km easting (to nearest 1km)            
            iEasting10000 = Math.Floor(dE / 1000)

            'Number of 1 km northing(to nearest 1km)
            iNorthing10000 = Math.Floor(dN / 1000)

            ' Drops the 10 km digits appended above and rebuilds the name from the two letters,
            ' the zero-padded 1 km digits and an underscore.
            sOSRef = sOSRef.Substring(0, 2) & iEasting10000.ToString("00") & iNorthing10000.ToString("00") & "_"

            dE = dE - Convert.ToDouble(iEasting10000) * 1000
            dN = dN - Convert.ToDouble(iNorthing10000) * 1000

            Dim iEasting10 As Integer
            Dim iNorthing10 As Integer
            ' What is left inside the 1 km square, in 10 m steps (0 to 99), is appended as two
            ' padded digits each.
            iEasting10 = Math.Floor(dE / 10)
            iNorthing10 = Math.Floor(dN / 10)
            sOSRef = sOSRef & iEasting10.ToString("00") & iNorthing10.ToString("00")

        End If

        ' Any iScale other than 10000 or 10 returns only the letters and the two 10 km digits.
        Return sOSRef

    End Function

    ''' <summary>
    ''' Only POINT geometry yields a reference; lines, polygons and "" give "".
    ''' </summary>
    Private Function GetOSRefFromGeom(ByVal iScale As Integer) As String
        If Not _sGEOM.StartsWith("POINT") Then Return ""
        Dim pt As dPT3d = WKTtoPT(_sGEOM)
        Return OSTileName(iScale, pt.X, pt.Y)
    End Function

    ' --------------------------------------------- Chainage
    Private Function FindCurrentJobAlignmnet() As String
        ' Scans the current job file line by line, one record per line, and returns _GEOM of the
        ' first record whose _CLASS is "CL", or "" if there is none or no file.
        Dim sJOB As String = GetCurrentJob()
        FindCurrentJobAlignmnet = ""
        If Not File.Exists(sJOB) Then Exit Function
        Dim sr As New StreamReader(sJOB)
        Dim sJSON As String
        Do
            sJSON = sr.ReadLine()
            If sJSON Is Nothing Then Exit Do
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sJSON)
            If sCLASS = "CL" Then
                FindCurrentJobAlignmnet = ExtractJSONfield("_GEOM", sJSON)
                Exit Do
            End If
        Loop
        sr.Close()
    End Function

    Private Function ChnBasedOfCurrentJobAlignment() As String
        Dim sGEOM As String = FindCurrentJobAlignmnet()
        ' "-999" means no alignment was found in the job; "-1" below means the chainage
        ' calculation along it failed.
        If sGEOM = "" Then Return "-999"
        Dim lPts As New List(Of dPT3d)
        WKTtoPTS(sGEOM, lPts)
        Dim dptTest As New dPT3d(_sGEOM)
        Dim dChn As Double = 0
        Dim dOffset As Double = 0
        If CalcChainageDownLine(lPts, dptTest, dChn, dOffset) Then
            ' Chainage is rounded to whole units; the offset is computed but not used.
            Return dChn.ToString("0")
        Else
            Return "-1"
        End If
    End Function

    ' ----------------------------------'
    Private Function GenDalvelorKey(ByVal sGEOM As String, ByVal sFieldName As String) As String
        ' Builds a key from the 10 m tile name of _sGEOM plus a letter that counts how many job
        ' records already have a sFieldName value starting with that tile.
        If _sGEOM = "" Then Return ""
        Dim dpt As dPT3d = WKTtoPT(_sGEOM)
        Dim sStub As String = OSTileName(10, dpt.X, dpt.Y)
        Dim sJob As String = GetConfigSetting("CURRENTJOB")
        GenDalvelorKey = ""
        Dim iCount As Integer = 0
        If File.Exists(sJob) Then
            Dim sr As New StreamReader(sJob)
            Dim sJSON As String
            Do
                sJSON = sr.ReadLine()
                If sJSON Is Nothing Then Exit Do
                Dim sKey As String = ExtractJSONfield(sFieldName, sJSON)
                If sKey.StartsWith(sStub) Then iCount += 1
            Loop
            sr.Close()
        End If
        ' With two matching records, 97+2 gives "c"; with none the key ends in "a".
        Return sStub & Convert.ToChar(97 + iCount).ToString
    End Function

    ''' <summary>
    ''' Turns a form default into a starting value: "!" tokens are resolved, a ".TXT" default goes
    ''' through ReadRememberField, and anything else is returned literally. An unresolved "!" token
    ''' gives "".
    ''' </summary>
    Private Function FillDefaultField(ByVal sDefault As String, ByVal sFieldName As String) As String
        Dim sEntry As String = ""
        Dim sID As String = ""
        ' A default such as "!NMEA,3" is split into the token "!NMEA" and the index "3".
        If sDefault.Contains(",") Then
            sID = getCSVField(1, sDefault, ",")
            sDefault = getCSVField(0, sDefault, ",")
        End If
        Select Case sDefault
            Case "!D" 'Date
                sEntry = StandardDate(Date.Now, False)
            Case "!T" 'Time
                sEntry = DateTime.Now.ToString("HH:mm")
            Case "!TS" 'Date and Time
                sEntry = StandardDate(DateTime.Now.ToString, True)
            Case "!USER" 'Username
                sEntry = GetConfigSetting("USERNAME")
            Case "!DEVICEID"
                sEntry = GetConfigSetting("DEVICE")
            Case "!JOB"
                sEntry = GetNiceJobName()
            Case "!NMEA"
                ' Picks the comma field at position sID from the stored NMEA sentence.
                sEntry = getCSVField(ToInt(sID), _sNMEA, ",")
            Case "!QA"
                ' When no geometry is captured, the GPS-quality tokens return fixed sentinel
                ' values instead of stale readings.
                If _sGEOM = "" Then sEntry = "Pen" Else sEntry = _sQA
            Case "!ACC"
                If _sGEOM = "" Then sEntry = "999.9" Else sEntry = _dAcc.ToString("0.00")
            Case "!SATS"
                If _sGEOM = "" Then sEntry = "0" Else sEntry = _iSats.ToString("0")
            Case "!HDOP"
                If _sGEOM = "" Then sEntry = "99.9" Else sEntry = _dhDop.ToString("0.0")
                ' ---------------------------------------- LL, Elev from (mostly) point geom
            Case "!LAT"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptLatLng.Y.ToString("0.00000000")
            Case "!LNG"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptLatLng.X.ToString("0.00000000")
            Case "!ALT"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptLatLng.Z.ToString("0.000")
                ' ----------------- livepoint
            Case "!LIVEE"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptENZLive.X.ToString("0.000")
            Case "!LIVEN"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptENZLive.Y.ToString("0.000")
            Case "!LIVEZ"
                If _sGEOM = "" Then sEntry = "-1" Else sEntry = _dptENZLive.Z.ToString("0.000")
            Case "!MAPREF"
                sEntry = GetOSRefFromGeom(10000)
            Case "!E"
                ' !E and !N only set a flag and leave sEntry empty, so they return "" at the end.
                _gbLoadedGeomAsAttributes = True
            Case "!N"
                _gbLoadedGeomAsAttributes = True
            Case "!CHN"
                sEntry = ChnBasedOfCurrentJobAlignment()
            Case "!TH"
                sEntry = GetConfigSetting("ANTENNAHGT")
            Case "!PC"
                sEntry = FindPostCode(_sGEOM)
            Case "!FOID"
                sEntry = _sFOID ' May be default or as saved
            Case "!MAP"
                sEntry = GetTopMostOverlay()
            Case "!JBC"
                sEntry = GetJobBasedDefaultFeatureID()
            Case "!JFC"
                sEntry = GetNextFeatureNumber(_sClass, sFieldName).ToString
            Case "!HADAM"
                sEntry = GenDalvelorKey(_sGEOM, sFieldName)
            Case "!CLOSESTBK"
                If _sGEOM <> "" Then
                    sEntry = SnapToClosestBKGND(_sGEOM)
                End If
        End Select
        ' Returns early, so the !CALC and summary handling below never applies. In manual-repeat
        ' mode the value is blanked unless the default contains "ALWAYSREAD-".
        If sDefault.EndsWith(".TXT") Then
            ReadRememberField(sEntry, sDefault)
            If _bManualRepeat And Not sDefault.Contains("ALWAYSREAD-") Then sEntry = ""
            Return sEntry
        End If

        ' Select Case matches exact tokens only, so prefixed tokens such as "!CALC..." or
        ' "!SUM..." fall through to these checks.
        If sDefault.StartsWith("!CALC") Then
            sEntry = CalcEntry(sDefault, "") ' could return empty
        End If

        If sDefault.StartsWith("!SUM") Or sDefault.StartsWith("!AVE") Or sDefault.StartsWith("!SDV") Then
            sEntry = CalcSummaryEntry(sDefault)
        End If

        If sDefault.StartsWith("!LASER") Or sDefault.StartsWith("!NMEA") Then
            _bContainsLaserAttributes = True
        End If

        ' "!NMEA-NEXT" sets both this flag and the laser flag above, but matches no Case, so its
        ' own value is "".
        If sDefault.StartsWith("!NMEA-NEXT") Then
            _bFillNextBlankNMEAAttribute = True
        End If

        ' A resolved value wins; an unresolved "!" token must not show as text, so it becomes "";
        ' plain text is the literal default.
        If sEntry <> "" Then
            Return sEntry
        ElseIf sDefault.StartsWith("!") Then
            Return ""
        Else
            Return sDefault
        End If
    End Function

    ''' <summary>
    ''' Refreshes the "E"-suffixed tokens (!DE, !TE, !TSE, !USERE) when called, unlike
    ''' !D/!T/!TS/!USER, which FillDefaultField fixes once at load.
    ''' </summary>
    Private Sub UpdateAutoEntryFields()
        Dim i As Integer = 0
        Dim r As Row
        For Each r In Me.lstDataEntry.Rows
            ' Only definition rows are inspected, because their column 1 holds the field record
            ' with Default and FieldName.
            If Not isFieldValueRow(i) Then
                Dim sJSON As String = r(1).ToString().Trim
                Dim sEntry As String = ""
                Select Case ExtractJSONfield("Default", sJSON)
                    Case "!DE" 'Date
                        sEntry = StandardDate(Date.Now, False)
                    Case "!TE" 'Time
                        sEntry = DateTime.Now.ToString("HH:mm")
                    Case "!TSE" 'Date and Time
                        sEntry = StandardDate(DateTime.Now.ToString, True)
                    Case "!USERE" 'Username
                        sEntry = GetConfigSetting("USERNAME")
                End Select
                If sEntry <> "" Then SetGridField(ExtractJSONfield("FieldName", sJSON), sEntry)
            End If
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Applies one-shot values from the cache AutoSET file, such as those written by
    ''' BRIRERAForceChildRotNeeded: each listed field is set and hidden.
    ''' </summary>
    Private Sub UpdateAutoSetFields()
        ' Check for AUTOSET.txt in cache folder
        'Rot1,Rot2,Rot3=8,8,8
        'SoilLeverTestResult=NoRot
        Dim sFile As String = GetMyDaldarixFolder() & "\Cache\AutoSET.txt"
        If Not File.Exists(sFile) Then Exit Sub
        Dim lfields As List(Of String) = ReadAllLines(sFile)
        For Each s As String In lfields
            If s = "" Then Continue For
            ' Line format "A,B,C=value": every name before "=" receives the same value.
            Dim sPairs As String() = s.Split("=")
            Dim lItems As String() = sPairs(0).Split(",")
            Dim I As String
            For Each I In lItems
                If I <> "" Then
                    SetGridField(I, sPairs(1))
                    HideGridField(I)
                End If
            Next
        Next
        ' The file is deleted after use so its values are applied only once; the scroll bar is
        ' recalculated because hidden rows changed the grid height.
        DeleteFile(sFile)
        ReCalcScrollBar()

    End Sub

    ''' <summary>
    ''' Example: "Depth {!ACC} m" becomes "Depth {!ACC{ m" after the brace swap, so field 1 is
    ''' "!ACC" and the result is "Depth " &amp; value &amp; " m"; only the first marker is replaced.
    ''' </summary>
    Private Function SubstitueDescriptionMarkers(ByVal sDesc As String, ByVal sfieldName As String) As String
        sDesc = sDesc.Replace("}", "{")
        Dim sDef As String = getCSVField(1, sDesc, "{")
        Dim sValue As String = FillDefaultField(sDef, sfieldName)
        sDesc = getCSVField(0, sDesc, "{") & sValue & getCSVField(2, sDesc, "{")
        Return sDesc
    End Function

    ''' <summary>
    ''' Clears the grid and all per-form flags before reading, so state from a previously loaded
    ''' form does not carry over.
    ''' </summary>
    Private Sub LoadFormDefinitionIntoGrid(ByVal sFormFile As String)
        Dim lJSN As List(Of String) = ReadAllLines(sFormFile)
        Dim sJSN As String
        Dim i As Integer = 0
        _bPaged = False
        Me.lstDataEntry.Rows.Clear()
        _sFeatureType = "Point"
        _sPossibleChildFeatures = ""
        _bImmedieteSave = False
        _bPhotoThenSave = False
        _bContainsLaserAttributes = False
        _bFillNextBlankNMEAAttribute = False
        _sNMEAdrivenSelectionList = ""
        Dim bGeomAdded As Boolean = False
        ' The GEOM row is always added first; for FSA its flag is True so it behaves as a normal
        ' attribute.
        If _bIsFSA Then bGeomAdded = True ' Put GEOM as normal attribute
        ' Need to add GEOM row first:
        AddDataEntryRow("GEOM", "Feature Geometry (" & _sFOID & ")", "", "", bGeomAdded)

        For Each sJSN In lJSN
            Dim bHideChainage As Boolean = False
            ' Records without a FieldName are form-level settings (FeatureType, FeatureStyling,
            ' MapAnno, ChildFeatures), not fields.
            Dim sFieldName As String = ExtractJSONfield("FieldName", sJSN)
            ' Fix for Feature Type or Style being present:
            If sFieldName <> "" Then
                Dim sDefault As String = ExtractJSONfield("Default", sJSN)
                Dim sDesc As String = ExtractJSONfield("FieldDesc", sJSN)
                ' Descriptions are substituted before the default is filled, so both use the same
                ' _sGEOM and NMEA state.
                If sDesc.Contains("{") Then
                    sDesc = SubstitueDescriptionMarkers(sDesc, sFieldName)
                End If
                If sDesc = "" Then sDesc = sFieldName
                If sDefault <> "" Then
                    sDefault = FillDefaultField(sDefault, sFieldName)
                End If
                Dim sMand As String = ExtractJSONfield("Mandatory", sJSN)
                ' A trailing "*" marks a mandatory field in the label.
                If sMand = "True" Then sDesc = sDesc & "*"
                If sDesc.EndsWith(" Section") Then
                    _bPaged = True
                End If
                ' Fields before the first section stay visible; after it, only section headers are
                ' added unhidden.
                If _bPaged And Not sDesc.EndsWith(" Section") Then
                    bHideChainage = True
                End If

                If sDesc.Contains("|||") Then
                    sDesc = sDesc.Replace("|||", "                     |||")
                End If

                AddDataEntryRow(sFieldName, sDesc, sDefault, sJSN, bHideChainage)

                If sFieldName = "ImmediateSave" And sDefault = "True" Then _bImmedieteSave = True
                ' i counts only field records, so this is True only when Photo is the first field.
                If sFieldName = "Photo" And i = 0 Then _bPhotoThenSave = True
                i = i + 1
            Else
                Dim sFT As String = ExtractJSONfield("FeatureType", sJSN)
                If sFT <> "" Then _sFeatureType = sFT

                Dim sSTYLE As String = ExtractJSONfield("FeatureStyling", sJSN)
                If sSTYLE <> "" Then _STYLE = sSTYLE

                Dim sMAPANNO As String = ExtractJSONfield("MapAnno", sJSN)
                ' MapAnno is appended to whatever style is set at that point, so FeatureStyling
                ' must come earlier in the file to be kept.
                If sMAPANNO <> "" Then _STYLE = _STYLE & "," & sMAPANNO

                Dim sChildFeatures As String = ExtractJSONfield("ChildFeatures", sJSN)
                If sChildFeatures <> "" Then
                    _sPossibleChildFeatures = sChildFeatures
                End If

            End If
        Next

        ' With no feature type, the GEOM value row and the row added with it are removed, and
        ' _sGEOM is set to "EMPTY" so it no longer reads as "no geometry yet".
        If _sFeatureType = "None" Or _sFeatureType = "" Then
            Me.lstDataEntry.Rows.RemoveAt(0)    ' Remove Geom and separator
            Me.lstDataEntry.Rows.RemoveAt(0)
            _sGEOM = "EMPTY"
        End If

    End Sub

    ''' <summary>
    ''' Overlays saved values onto the freshly loaded form; empty saved values leave the resolved
    ''' defaults in place, and GEOM is skipped.
    ''' </summary>
    Private Sub LoadJSNintoGrid(ByVal sJSON As String)
        For i As Integer = 0 To Me.lstDataEntry.Rows.Count - 1
            Dim r As Row = Me.lstDataEntry.Rows(i)
            If isFieldValueRow(i) And Not r(1).ToString().Trim() = "GEOM" Then
                Dim sDBfieldName As String = r(1).ToString().ToString.Trim
                Dim sValue As String = ExtractJSONfield(sDBfieldName, sJSON)
                If sValue <> "" Then r(0) = sTabSpacer(sDBfieldName) & sValue
            End If
        Next
        Me.lstDataEntry.Refresh()
    End Sub


    Private Sub AdjustColorByAttribute()

        Dim sSTYLE_COL As String = ""
        For i As Integer = 0 To Me.lstDataEntry.Rows.Count - 1
            Dim r As Row = Me.lstDataEntry.Rows(i)
            If isFieldValueRow(i) Then
                Dim sFieldName As String = r(0).ToString().ToString.Trim
                ' Example: value "Fail[Red]" becomes "Fail[Red[", so "Red" is the style colour and
                ' "Fail" is shown. If several rows carry brackets, the last one wins.
                If sFieldName.Contains("[") Then
                    sFieldName = sFieldName.Replace("]", "[")
                    sSTYLE_COL = getCSVField(1, sFieldName, "[")
                    Dim sDBfieldName As String = r(1).ToString().ToString.Trim
                    r(0) = sTabSpacer(sDBfieldName) & getCSVField(0, sFieldName, "[")
                End If
            End If
        Next

        If sSTYLE_COL = "" Then Exit Sub
        ' The first style field is the colour; Replace swaps every occurrence of that text, so
        ' "Green,2" becomes "Red,2".
        Dim sCOLORfromStyle As String = getCSVField(0, _STYLE, ",")
        _STYLE = _STYLE.Replace(sCOLORfromStyle, sSTYLE_COL)


    End Sub

    ''' <summary>
    ''' Deletes any earlier AutoSET file first, so if no rot value is found, nothing is left to
    ''' auto-set.
    ''' </summary>
    Private Sub BRIRERAForceChildRotNeeded()
        Dim bRotNeeded_SLTR As Boolean = False
        Dim bRotNeeded_HT As Boolean = False
        Dim bGotRot As Boolean = False

        Dim r As Row
        Dim sFieldName As String

        Dim sSetFile As String = GetMyDaldarixFolder() & "\Cache\AutoSET.txt"
        DeleteFile(sSetFile)

        Dim sMessage As String = "Rot Present"
        For i As Integer = 0 To Me.lstDataEntry.Rows.Count - 1
            r = Me.lstDataEntry.Rows(i)
            If isFieldValueRow(i) Then
                Dim sDBfieldName As String = r(0).ToString().Trim
                ' Checks the entered value (column 0) for a "Rot" prefix, then reads the preceding
                ' definition row to see which test field it answers.
                If sDBfieldName.StartsWith("Rot") Then
                    Dim sPrevFieldName As String = lstDataEntry.Rows(i - 1)(1).ToString().Trim
                    Dim sPrevDisplayFieldName As String = ExtractJSONfield("FieldName", sPrevFieldName)
                    If sPrevDisplayFieldName = "SoilLeverTestResult" Then bRotNeeded_SLTR = True
                    If sPrevDisplayFieldName = "HammerTestResult" Then bRotNeeded_HT = True
                    ' The last matching value sets the message; a "38" or "110" in the value picks
                    ' the voltage-specific text.
                    If sDBfieldName.Contains("38") Then sMessage = "Rot Present 38kV"
                    If sDBfieldName.Contains("110") Then sMessage = "Rot Present 110kV"
                End If
            End If
        Next
        If Not bRotNeeded_HT And Not bRotNeeded_SLTR Then Exit Sub


        Dim sFORCECHILD As String = GetMyDaldarixFolder() & "\Cache\ForceChild.txt"
        ' Written only when a rot result was found under either test.
        WriteCompleteFile(sFORCECHILD, sMessage)

        Dim sLine As String = ""
        ' The fields of whichever test did not report rot are queued as "NA" for
        ' UpdateAutoSetFields; if both tests report rot, an empty file is written.
        If Not bRotNeeded_SLTR Then
            sLine = sLine & "PoleCircumExternal,PoleDiameterExternal,MaxDepth,ExtentAlongCircum,PoleRadius,ReducedRadius,ArcRot,YNOW,IORG,IROT,INOW,RemainStrengthExt,Message1=NA" & System.Environment.NewLine
        End If

        If Not bRotNeeded_HT Then
            sLine = sLine & "PoleCircumInternal,PoleDiameterInternal,at0,at120,at240,AvGoodWood,RemainStrengthInt,Message2=NA" & System.Environment.NewLine
        End If
        WriteCompleteFile(sSetFile, sLine)

    End Sub

    Private Sub DeleteUsedPhotosFromRecent(ByVal sJSN As String)

        Dim sExternalPhotoFolder As String = GetConfigSetting("EXTERNALPHOTOFOLDER")
        If sExternalPhotoFolder = "" Then Exit Sub

        Dim lNames As List(Of String) = ExtractJSONFieldNames(sJSN)
        For Each sFieldName As String In lNames
            Dim sFieldValue As String = ExtractJSONfield(sFieldName, sJSN)

            If sFieldValue.ToUpper.EndsWith(".JPG") Then
                ' Keeps the text after the last hyphen, so "Job1-IMG_0012.jpg" becomes
                ' "IMG_0012.jpg"; a hyphen at index 0 is left as is.
                Dim iStart As Integer = sFieldValue.LastIndexOf("-")
                If iStart > 0 Then
                    sFieldValue = sFieldValue.Substring(iStart + 1)
                End If
                Dim sFile As String = sExternalPhotoFolder & "\" & sFieldValue
                DeleteFile(sFile)
            End If
        Next

    End Sub

    Private Function CompileJSNfromGrid(ByVal bSaving As Boolean) As String

        ' Edits in an Inspection workflow keep the other style fields but take the colour Gray.
        If GetConfigSetting("WORKFLOW").Contains("Inspection") And Not _bNew Then
            _STYLE = "Gray" & "," & getCSVField(1, _STYLE, ",") & "," & getCSVFieldI(2, _STYLE, ",").ToString
        End If

        ' For FSA stock classes, an empty value in the last grid row marks the feature with the
        ' style "Yellow,1".
        If _bIsFSA And _sClass.Contains("Stock") Then
            Dim sValue As String = lstDataEntry.Rows(Me.lstDataEntry.Rows.Count - 1)(0).ToString().Trim
            If sValue = "" Then _STYLE = "Yellow,1"
        End If


        If bSaving And _sClass = "StartofShift" Then
            SetConfigSetting("LASTSHIFTLOGINTIME", GetGridField("ShiftStartTime"))
        End If

        Dim sJSON As String
        ' Adjust color if _STYLE includes a [size,column]
        AdjustColorByAttribute()
        ' Both run before _STYLE is written below, so a bracket colour from AdjustColorByAttribute
        ' is included. They also run when bSaving is False, so the cache files are rewritten on
        ' any compile.
        BRIRERAForceChildRotNeeded()

        ' Output is bare key:"value" pairs joined by commas, with no enclosing braces.
        sJSON = "_STYLE:""" & _STYLE & ""","
        sJSON = sJSON & "_EDITTED:""" & StandardDate(Date.Now, True) & ""","

        ' Settings and job-card records start empty, so they carry neither _STYLE nor _EDITTED.
        If _sClass.ToUpper = "SETTINGS" Or _sClass.ToUpper = "JOBCARD" Then sJSON = "" ' Settings don't want _STYLE etc.

        For i As Integer = 0 To Me.lstDataEntry.Rows.Count - 1
            Dim r As Row = Me.lstDataEntry.Rows(i)
            If isFieldValueRow(i) And Not r(1).ToString().Trim() = "GEOM" Then
                Dim sDBfieldName As String = r(1).ToString().Trim
                Dim sValue As String = r(0).ToString().Trim
                ' The date placeholder text is stored as an empty value rather than as data.
                If sValue = "dd/mm/yyyy" Then sValue = ""
                sJSON = sJSON & r(1).ToString().Trim & ":""" & sValue & ""","
            End If
        Next
        ' Removes the trailing comma; an empty result stays empty.
        If sJSON.Length > 0 Then sJSON = sJSON.Substring(0, sJSON.Length - 1)
        If GetConfigSetting("DELAYEDRECENTPHOTOMOVE") = "True" Then DeleteUsedPhotosFromRecent(sJSON)
        Return sJSON

    End Function

    Private Sub mySIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mySIP.Click
    End Sub

    ''' <summary>
    ''' Values are stored in column 0 behind this padding, which is why readers Trim them; names
    ''' starting with "-" get a deeper indent of six spaces.
    ''' </summary>
    Private Function sTabSpacer(ByVal sFieldName As String) As String
        Dim iTabLen As Integer = 3
        If sFieldName.Trim.StartsWith("-") Then iTabLen = 6
        sTabSpacer = New String(" "c, iTabLen)
    End Function

    ''' <summary>
    ''' Hides the matching value row and the definition row before it by setting both heights to
    ''' zero; returns the row index, or 0 when no row matches.
    ''' </summary>
    Private Function HideGridField(ByVal sUpdatedFieldName As String) As Integer
        Dim i As Integer = 0
        For Each r As Resco.Controls.SmartGrid.Row In lstDataEntry.Rows
            Dim sDisplayFieldName As String = r(1)
            If sUpdatedFieldName = sDisplayFieldName Then
                r.Height = 0
                Me.lstDataEntry.Rows(i - 1).Height = 0
                Return i
            End If
            i = i + 1
        Next
    End Function


    ''' <summary>
    ''' Used for Autoset fields, etc.
    ''' </summary>
    ''' <param name="sUpdatedFieldName">db field name</param>
    ''' <param name="sNewValue">value</param>
    ''' <returns>int index of location in grid</returns>
    ''' <remarks></remarks>
    Private Function SetGridField(ByVal sUpdatedFieldName As String, ByVal sNewValue As String) As Integer
        ' Matches on column 1 of any row; when no row matches, nothing changes and 0 is returned,
        ' the same as a match at index 0.
        Dim i As Integer = 0
        For Each r As Resco.Controls.SmartGrid.Row In lstDataEntry.Rows
            Dim sDisplayFieldName As String = r(1)
            If sUpdatedFieldName = sDisplayFieldName Then
                r(0) = sTabSpacer(sDisplayFieldName) & sNewValue
                lstDataEntry.Refresh()
                Return i
            End If
            i = i + 1
        Next
    End Function



End Class
