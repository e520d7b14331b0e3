' Keeps an in-memory list of map features loaded from a job file, a text file whose first line is
' a header object and whose other lines each hold one feature as
' {_CLASS:...,_FOID:...,_GEOM:...,attributes},. Each feature keeps the byte offset of its line,
' and its full attributes are read back from the file through that offset when needed. An edit
' overwrites the old line with spaces of the same length, which keeps every other offset valid,
' and appends the new version at the end. The new line's offset is the file length taken just
' before the write. Loading, the optional GPS log track, highlight and attribute-based styling,
' and the sync counters kept in side files all work from the current job path held in
' configuration.
Imports System.IO

Public Class pelritoDataEngine

    ''' <summary>
    ''' Holds the loaded features. LoadCurrentJob creates or clears it, so AddNewFeature and the
    ''' Store methods expect that call to have run first. An updated feature is removed and added
    ''' again, so it moves to the end of the list.
    ''' </summary>
    Public pelritoFeatureList As List(Of pelritoFeature)

    ''' <summary>The values of pelritoFeature.iFeaturetype.</summary>
    Public Enum eFeatureType
        ''' <summary>
        ''' These match the codes WKTtoGeom writes into iFeaturetype. A feature whose geometry text
        ''' starts with none of the three prefixes keeps the value 0 set by its constructor.
        ''' </summary>
        POINT = 1
        POLYLINE = 2
        POLYGON = 3
    End Enum

    '''pelritoDataEngine.pelritoFeature'''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Class pelritoFeature
        ''' <summary>
        ''' One map feature: its class, identifier, nodes and display style, plus the offset of its
        ''' line in the job file. Attribute values beyond these stay in the file and are fetched
        ''' through fpos. iFeaturetype selects how ToString and GetWKT turn NodeList into text.
        ''' </summary>
        Public iFeaturetype As Integer ' 1=Point, 2=Line, 3 = Poly
        Public sCLASS As String
        Public sFOID As String
        Public NodeList As List(Of pelritoMaths.dPT3d)
        Public FeatureColor As Color
        Public FeatureStyle As Integer
        ''' <summary>
        ''' Offset of the start of this feature's line, counted as in LoadCurrentJob. It is -1 when
        ''' the feature has no line in the job file, as for GPS tracks and AddNewFeature(x, y). With
        ''' -1, GetFullSourceData returns an empty string and WipeFromJob returns False.
        ''' </summary>
        Public fpos As Integer 'POS of Data in Job File
        Public iMapAnno As Byte
        ''' <summary>
        ''' Shared by all features. GetOtmisedFullSourceData opens these with command 1, reads them
        ''' with command 0 and closes them with command -1.
        ''' </summary>
        Private Shared fsStream As System.IO.FileStream
        Private Shared fbinReader As BinaryReader

        ''' <summary>
        ''' Fills NodeList with the nodes parsed from sGeom and sets iFeaturetype from the prefix;
        ''' an existing list is cleared and reused rather than replaced. If a POINT cannot be
        ''' parsed, the list stays empty and the type keeps its earlier value. Text with no
        ''' recognised prefix also leaves the list empty.
        ''' </summary>
        Public Sub WKTtoGeom(ByVal sGeom As String)

            If NodeList Is Nothing Then
                NodeList = New List(Of pelritoMaths.dPT3d)
            Else
                NodeList.Clear()
            End If
            If sGeom.StartsWith("POINT") Then
                Dim p As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGeom)
                If p Is Nothing Then Exit Sub
                NodeList.Add(p)
                iFeaturetype = 1
            End If

            ' The three prefixes are tested independently. A POINT string matches only the first
            ' test, since it does not start with either of the other two words.
            If sGeom.StartsWith("LINESTRING") Then
                pelritoMaths.WKTtoPTS(sGeom, NodeList)
                iFeaturetype = 2
            End If
            If sGeom.StartsWith("POLYGON") Then
                pelritoMaths.WKTtoPTS(sGeom, NodeList)
                iFeaturetype = 3
            End If


        End Sub
        ''' <summary>
        ''' The type is reset to 0 before parsing, so an unrecognised geometry still leaves a
        ''' defined value. iMapAnno is zeroed before StyleMeNow so that a third style field can then
        ''' set it.
        ''' </summary>
        Public Sub New(ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sSTYLE As String, ByVal fpos As Integer)
            Me.iFeaturetype = 0
            Me.sCLASS = sClass
            Me.sFOID = sFOID
            WKTtoGeom(sGEOM)
            iMapAnno = 0
            StyleMeNow(sSTYLE)
            Me.fpos = fpos

        End Sub


        ''' <summary>
        ''' Parses "colour,style,anno". For "blue,1" the colour comes from the name blue and
        ''' FeatureStyle is 1, and iMapAnno is set from the third field. A style field of 0 is
        ''' raised to 1, so FeatureStyle is 0 only for a feature given no style string, and such a
        ''' feature is drawn yellow.
        ''' </summary>
        Public Sub StyleMeNow(ByVal sSTYLE As String)

            'new style syntax ie "blue,1"
            If sSTYLE <> "" Then
                FeatureColor = pelritoUtils.GetColorFromName(pelritoUtils.getCSVField(0, sSTYLE, ","))
                FeatureStyle = CInt(pelritoUtils.getCSVFieldN(1, sSTYLE, ","))
                iMapAnno = CByte(pelritoUtils.getCSVFieldI(2, sSTYLE, ",")) 'zero defaults anyway
                If FeatureStyle = 0 Then FeatureStyle = 1
            Else
                FeatureColor = Color.Yellow
                FeatureStyle = 0
            End If

        End Sub
        ''' <summary>
        ''' Copies a feature for editing. Each node goes through the dPT3d copy constructor into a
        ''' new list, so WKTtoGeom can clear or refill the copy's list without touching the
        ''' original's list.
        ''' </summary>
        Public Sub New(ByVal f As pelritoFeature)
            sFOID = f.sFOID
            iFeaturetype = f.iFeaturetype
            sCLASS = f.sCLASS
            fpos = f.fpos
            NodeList = New List(Of pelritoMaths.dPT3d)

            For Each pt As pelritoMaths.dPT3d In f.NodeList
                NodeList.Add(New pelritoMaths.dPT3d(pt))
            Next

            Me.FeatureColor = f.FeatureColor
            Me.FeatureStyle = f.FeatureStyle
            Me.iMapAnno = f.iMapAnno
        End Sub
        ''' <summary>
        ''' Reads the feature's stored line: it opens the current job, sets the underlying stream to
        ''' fpos and reads one line. The position is set before any read, so the reader's buffer
        ''' starts at fpos. It returns an empty string when the file is missing or fpos is -1.
        ''' </summary>
        Public Function GetFullSourceData() As String
            Dim sJOb As String = GetCurrentJob()

            Dim sFOIDLine As String = ""
            If System.IO.File.Exists(sJOb) And fpos > -1 Then
                Dim sr As New StreamReader(sJOb)
                sr.BaseStream.Position = fpos
                sFOIDLine = sr.ReadLine
                sr.Close()

            End If
            Return sFOIDLine

        End Function
        ''' <summary>
        ''' Builds a short summary from the class's form file, whose Preview entry lists field names
        ''' separated by commas; up to iMax of them are looked up in the stored line. For Preview
        ''' "Type,Size", with Type "Pipe" and no Size value, the result is "Type:Pipe" with field
        ''' names or "Pipe" without. Empty values are skipped, and the first empty name in the list
        ''' ends the scan.
        ''' </summary>
        Public Function GetPreviewText(ByVal bIncludeFieldName As Boolean, ByVal iMax As Integer) As String
            Dim sPrev As String = ""
            Dim sFormFile As String = pelritoUtils.GetFormFilePath(sCLASS)

            If System.IO.File.Exists(sFormFile) = False Then Return ""
            Dim sFormJSON As String = pelritoUtils.ReadCompleteFile(sFormFile)
            Dim sPreview As String = pelritoUtils.ExtractJSONfield("Preview", sFormJSON)
            If sPreview = "" Then Return ""
            Dim sFeatJSON As String = GetFullSourceData()

            If sFeatJSON = "" Then Return ""
            For i As Integer = 0 To iMax - 1
                Dim pField As String = pelritoUtils.getCSVField(i, sPreview, ",")
                If pField = "" Then Exit For
                Dim sVal As String = pelritoUtils.ExtractJSONfield(pField, sFeatJSON)
                If sVal <> "" Then
                    If bIncludeFieldName Then
                        sPrev &= pField & ":" & sVal & ","
                    Else
                        sPrev &= sVal & ","
                    End If

                End If

            Next

            ' Each value was followed by a comma, so the last one is trimmed off here.
            Return sPrev.Trim(","c)

        End Function
        ''' <summary>
        ''' Copies characters up to, but not including, the first control character, such as a line
        ''' break or a NUL.
        ''' </summary>
        Private Shared Function btToString(ByVal btBuffer As Char()) As String
            Dim intBufferSize As Integer
            Dim str As String = ""
            intBufferSize = btBuffer.Length
            For i As Integer = 0 To intBufferSize - 1
                If Char.IsControl(btBuffer(i)) = True Then Exit For
                str = str & btBuffer(i)
            Next
            Return str
        End Function


        ''' <summary>
        ''' Command protocol over the shared reader. 1 opens the current job for reading while
        ''' letting others read and write it, 0 reads the line starting at fpos, and -1 closes the
        ''' reader. Command 0 only works between a 1 and a -1. Commands 1 and -1 return "OK". One
        ''' open file thus serves many reads, where GetFullSourceData reopens the job for each
        ''' feature.
        ''' </summary>
        Public Shared Function GetOtmisedFullSourceData(ByVal iCommand As Integer, ByVal fpos As Long) As String
            If iCommand = 0 Then
                fbinReader.BaseStream.Seek(fpos, SeekOrigin.Begin)
                ' At most 512 characters are read and then cut at the first line break, so a
                ' longer line comes back truncated. Near the end of the file the count shrinks:
                ' with a length of 1000 and fpos 700, it reads 300.
                Dim iLen As Integer = 512
                If fpos + iLen > fbinReader.BaseStream.Length Then iLen = CInt(fbinReader.BaseStream.Length - fpos)
                Dim sTEXT As String = New String(fbinReader.ReadChars(iLen))
                Dim pos As Integer = sTEXT.IndexOf(Environment.NewLine)
                If pos > -1 Then
                    sTEXT = sTEXT.Substring(0, pos)
                End If

                Return sTEXT
            End If
            If iCommand = 1 Then
                Dim sJob As String = GetCurrentJob()
                fsStream = New FileStream(sJob, _
                     System.IO.FileMode.Open, _
                    System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)

                fbinReader = New BinaryReader(fsStream)
            ElseIf iCommand = -1 Then
                fsStream.Close()
                fbinReader.Close()
                fbinReader = Nothing

            End If
            Return "OK"


        End Function
        ''' <summary>
        ''' Produces the prefix that AppendToJob wraps in braces ahead of the attributes:
        ''' _CLASS:"x",_FOID:"y",_GEOM:"WKT". Polylines are passed False and polygons True for
        ''' PolyLinetoWKT's Boolean. A type-0 feature gives only class and identifier, ending in a
        ''' comma. A type-1 feature needs at least one node.
        ''' </summary>
        Public Overrides Function ToString() As String

            Dim sText As String = "_CLASS:""" & sCLASS & """,_FOID:""" & sFOID & ""","
            If iFeaturetype = 1 Then
                sText &= "_GEOM:""" & pelritoMaths.PTtoWKT(NodeList(0)) & """"

            ElseIf iFeaturetype = 2 Then
                sText &= "_GEOM:""" & pelritoMaths.PolyLinetoWKT(NodeList, False) & """"

            ElseIf iFeaturetype = 3 Then
                sText &= "_GEOM:""" & pelritoMaths.PolyLinetoWKT(NodeList, True) & """"


            End If
            Return sText

        End Function

        ''' <summary>
        ''' Gives the same geometry text as ToString, without the field name, and an empty string
        ''' for type 0.
        ''' </summary>
        Public Function GetWKT() As String
            If iFeaturetype = 1 Then
                Return pelritoMaths.PTtoWKT(NodeList(0))

            ElseIf iFeaturetype = 2 Then
                Return pelritoMaths.PolyLinetoWKT(NodeList, False)

            ElseIf iFeaturetype = 3 Then
                Return pelritoMaths.PolyLinetoWKT(NodeList, True)


            End If

            Return ""
        End Function

    End Class
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''






    Public Sub New()


    End Sub
    ''' <summary>
    ''' LoadCurrentJob sets this to True when RESTYLEONEDIT is "1", and this class never sets it
    ''' back to False. While it is True, StoreUpdatedFeature recomputes the style from the form
    ''' rules.
    ''' </summary>
    Private _bRestyleOnEdit As Boolean = False
    Public Event eStartGPSLogging(ByVal sLOG As String)
    ''' <summary>
    ''' Appends the feature as the single line "{prefix,attributes},". It returns the file length
    ''' measured before the write, which is the new line's offset and becomes the feature's fpos. f
    ''' is only read.
    ''' </summary>
    Private Function AppendToJob(ByRef f As pelritoFeature, ByVal sJSON As String) As Integer

        Dim sFeature As String = "{" & f.ToString & "," & sJSON & "},"
        Dim sJob As String = GetCurrentJob()
        Dim sw As New StreamWriter(sJob, True)
        Dim len As Integer = CInt(sw.BaseStream.Length)
        sw.WriteLine(sFeature)
        sw.Close()
        Return len
    End Function

    ''' <summary>
    ''' Turns a GPS log into a LINESTRING. Each $GPGGA line with an asterisk adds fields 1 and 2 of
    ''' the text from the asterisk onward, each formatted to three decimals. With no such lines the
    ''' text is only "LINESTRING(", which is shorter than 20 characters, so the string "False" is
    ''' returned. Callers test the length, and "False" fails that test too.
    ''' </summary>
    Public Shared Function LoadLogAsGeom(ByVal sLOG As String) As String
        If System.IO.File.Exists(sLOG) = False Then Return ""
        Dim srGPS As StreamReader = New StreamReader(sLOG)

        Dim line As String = ""
        Dim sNSEW, sGPS, sAlarms, sTime As String
        sNSEW = ""
        sGPS = ""
        sAlarms = ""
        sTime = ""
        Dim sGEOM As String = "LINESTRING("
        Do
            line = srGPS.ReadLine()
            If line Is Nothing Then Exit Do

            If line.StartsWith("$GPGGA") Then
                Dim pos As Integer = line.IndexOf("*")
                If pos > 0 Then
                    Dim sVal As String = line.Substring(pos)
                    Dim e, n As Double

                    e = pelritoUtils.getCSVFieldN(1, sVal, ",")
                    n = pelritoUtils.getCSVFieldN(2, sVal, ",")
                    'Append  to geom
                    sGEOM &= e.ToString("0.000") & " " & n.ToString("0.000") & ","
                End If

            End If

        Loop
        srGPS.Close()
        If sGEOM.Length < 20 Then Return CStr(False)
        ' Drops the trailing comma and closes the list, so "LINESTRING(1.000 2.000," becomes
        ' "LINESTRING(1.000 2.000)".
        sGEOM = sGEOM.Substring(0, sGEOM.Length - 1) & ")"
        Return sGEOM

    End Function

    ''' <summary>
    ''' Adds the track from the job's .LOG file as a purple GPSTRACK feature named after the file.
    ''' Its fpos is -1, so it has no line in the job file, and WipeFromJob and DeleteFeature return
    ''' False for it.
    ''' </summary>
    Private Function LoadOptionalLogFile(ByVal sLOG As String) As Boolean
        If System.IO.File.Exists(sLOG) = False Then Return False
        Dim sGEOM As String = LoadLogAsGeom(sLOG)
        If sGEOM.Length < 20 Then Return False
        AddNewFeature("GPSTRACK", System.IO.Path.GetFileNameWithoutExtension(sLOG), sGEOM, "Purple,1", -1)
        Return True


    End Function

    ''' <summary>
    ''' Overrides sSTYLE from highlight rules separated by "|", each written
    ''' "field,op,value,colour". The operators are =, &lt;&gt;, &lt;, &gt; and like, which matches a
    ''' prefix. For &lt; and &gt;, values are compared as dates when the rule value contains "/" and
    ''' as numbers otherwise. Every rule is tested, and a later match overwrites an earlier one. If
    ''' nothing matches the colour is Blue, and the result is always "colour,4", replacing the
    ''' line's own style.
    ''' </summary>
    Private Sub AdjustColorOHighLightRecords(ByRef sSTYLE As String, ByRef sJSONLine As String, ByVal sFullHighlightDef As String)
        Dim sRules As String() = sFullHighlightDef.Split("|"c)
        Dim sHLCOLOR As String = ""
        'Added=Text,Text,Text,red-different value's highlight in own colors
        For Each sDEF As String In sRules
            Dim sField As String = pelritoUtils.getCSVField(0, sDEF, ",")
            Dim sOP As String = pelritoUtils.getCSVField(1, sDEF, ",")
            Dim sVALUE As String = pelritoUtils.getCSVField(2, sDEF, ",")
            Dim sCOLOR As String = pelritoUtils.getCSVField(3, sDEF, ",")
            Dim bAlterCOLOR As Boolean = False

            Dim sTEXT As String = pelritoUtils.ExtractJSONfield(sField, sJSONLine)
            ' Example: with the rules "Silt_Level,=,100%,Red|Silt_Level,=,75%,Blue", Silt_Level
            ' 75% gives "Blue,4", and 50% also gives "Blue,4" through the default.
            If sOP = "=" Then
                If sTEXT = sVALUE Then sHLCOLOR = sCOLOR
            ElseIf sOP = "<>" Then
                If sTEXT <> sVALUE Then sHLCOLOR = sCOLOR
            ElseIf sOP = "<" Then
                If sVALUE.Contains("/") Then
                    If pelritoUtils.ToDate(sTEXT) < pelritoUtils.ToDate(sVALUE) Then sHLCOLOR = sCOLOR
                Else
                    If pelritoUtils.ToDouble(sTEXT) < pelritoUtils.ToDouble(sVALUE) Then sHLCOLOR = sCOLOR
                End If
            ElseIf sOP = ">" Then
                If sVALUE.Contains("/") Then
                    If pelritoUtils.ToDate(sTEXT) > pelritoUtils.ToDate(sVALUE) Then sHLCOLOR = sCOLOR
                Else
                    If pelritoUtils.ToDouble(sTEXT) > pelritoUtils.ToDouble(sVALUE) Then sHLCOLOR = sCOLOR
                End If
            ElseIf sOP = "like" Then
                If sTEXT.StartsWith(sVALUE) Then sHLCOLOR = sCOLOR
            End If

        Next
        If sHLCOLOR = "" Then
            sHLCOLOR = "Blue"
        End If
        sSTYLE = sHLCOLOR & ",4"

    End Sub

    Private Function CheckIfHilightEnabled() As String
        Dim sTEMP1 As String = "Defect <> None Red|Defect = None Green"
        sTEMP1 = "Silt_Level,=,100%,Red|Silt_Level,=,75%,Blue" 'Added Text = text

        Return sTEMP1
    End Function

    ''' <summary>
    ''' Rebuilds the feature list from the current job file. Lines missing a class, identifier or
    ''' geometry are skipped, and the job's .LOG track, if there is one, is added last.
    ''' </summary>
    Public Sub LoadCurrentJob()
        If Not pelritoFeatureList Is Nothing Then
            'Wipe them if already exists
            pelritoFeatureList.Clear()
        Else
            pelritoFeatureList = New List(Of pelritoFeature)
        End If
        Dim iPREV As Integer = 0
        Dim sNewJob As String = GetCurrentJob()

        Dim sHilightQuery As String = pelritoUtils.GetConfigSetting("HILIGHTQUERY")
        ' The flag is only switched on here. A configuration without "1" leaves an earlier True in
        ' place.
        If pelritoUtils.GetConfigSetting("RESTYLEONEDIT") = "1" Then _bRestyleOnEdit = True

        If System.IO.File.Exists(sNewJob) Then
            Dim sr As StreamReader = New StreamReader(sNewJob)
            Dim line As String = ""
            Dim sClass As String = ""
            Dim sFOID As String = ""
            Dim sGEOM As String = ""
            Dim sSTYLE As String = ""

            Do
                line = sr.ReadLine()
                If line Is Nothing Then Exit Do
                sClass = pelritoUtils.ExtractJSONfield("_CLASS", line)
                sFOID = pelritoUtils.ExtractJSONfield("_FOID", line)
                sGEOM = pelritoUtils.ExtractJSONfield("_GEOM", line)
                sSTYLE = pelritoUtils.ExtractJSONfield("_STYLE", line)
                ' Highlighting runs on every line before the test below, and replaces the stored
                ' style for each feature that does get loaded.
                If sHilightQuery <> "" Then AdjustColorOHighLightRecords(sSTYLE, line, sHilightQuery)

                If Not sClass = "" And Not sFOID = "" And Not sGEOM = "" Then
                    AddNewFeature(sClass, sFOID, sGEOM, sSTYLE, iPREV)
                End If
                ' Offsets assume one byte per character and a line break (CR LF on the device) after every line, e.g. a
                ' 40-character line moves the next offset by 42. The header line is counted too,
                ' even though it is not loaded.
                iPREV += line.Length + Environment.NewLine.Length
            Loop
            sr.Close()
        End If
        ' ChangeExtension keeps the job's folder and name, so a job "Survey.job" is paired with
        ' "Survey.LOG".
        Dim sLOG As String = System.IO.Path.ChangeExtension(sNewJob, ".LOG")
        LoadOptionalLogFile(sLOG)

    End Sub
    ''' <summary>
    ''' Adds a point at (x, y) in memory only, with a fixed class and identifier, no style (so
    ''' yellow) and fpos -1. Nothing is written to the job file.
    ''' </summary>
    Public Sub AddNewFeature(ByVal x As Double, ByVal y As Double)

        Dim sGEOM As String = pelritoMaths.PTtoWKT(New pelritoMaths.dPT3d(x, y, 0))
        pelritoFeatureList.Add(New pelritoFeature("Incident", "PJB123", sGEOM, "", -1))
    End Sub
    Public Sub AddNewFeature(ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sSTYLE As String, ByVal fpos As Integer)

        pelritoFeatureList.Add(New pelritoFeature(sClass, sFOID, sGEOM, sSTYLE, fpos))
    End Sub
    ''' <summary>
    ''' Creates a feature styled from the _STYLE field inside sJSON, appends it to the job file,
    ''' records its offset and adds it to the list. It then caches the identifier for its class,
    ''' increments PTNUM and marks the job as unsynced. An empty PTNUM counts as "1" and is stored
    ''' as "2", and "7" becomes "8".
    ''' </summary>
    Public Sub StoreNewFeature(ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sJSON As String)

        Dim fNew As pelritoFeature = New pelritoFeature(sClass, sFOID, sGEOM, pelritoUtils.ExtractJSONfield("_STYLE", sJSON), -1)
        fNew.fpos = AppendToJob(fNew, sJSON)
        pelritoFeatureList.Add(fNew)
        DropFOIDrecord(sClass, sFOID)

        Dim sNextPtNumber As String = pelritoUtils.GetConfigSetting("PTNUM")
        If sNextPtNumber = "" Then sNextPtNumber = "1"
        sNextPtNumber = CInt(pelritoUtils.ToInt(sNextPtNumber) + 1).ToString
        pelritoUtils.SetConfigSetting("PTNUM", sNextPtNumber)


        Dim sJOB As String = GetCurrentJob()

        UpdateSyncDetails(sJOB)
    End Sub
    ''' <summary>
    ''' Marks the job as changed since the last sync. It removes the .syncd marker next to the job
    ''' and increments the count in .unsyncd; an empty read counts as 0, so it then writes "1".
    ''' </summary>
    Private Sub UpdateSyncDetails(ByVal sCurrentJob As String)
        Dim sSYNCDfile As String = System.IO.Path.ChangeExtension(sCurrentJob, ".syncd")
        Dim sUNSyncd As String = System.IO.Path.ChangeExtension(sCurrentJob, ".unsyncd")
        pelritoUtils.DeleteFile(sSYNCDfile)
        Dim ct As String = pelritoUtils.ReadCompleteFile(sUNSyncd)
        If ct = "" Then ct = "0"
        ct = CInt(pelritoUtils.ToInt(ct) + 1).ToString()
        pelritoUtils.WriteCompleteFile(sUNSyncd, ct)
    End Sub
    ''' <summary>
    ''' Copies the job into a BAK file beside it, leaving out the line at fposToDelete, with offsets
    ''' counted as in LoadCurrentJob. The BAK file replaces the job only when that line's _FOID
    ''' equals sFOIDtoDelete. Otherwise a message is shown, False is returned and the job file is
    ''' left as it was. Removing a line shifts the offsets of later lines, so loaded fpos values no
    ''' longer match until the job is reloaded.
    ''' </summary>
    Private Function RemoveFromJob(ByVal sFOIDtoDelete As String, ByVal fposToDelete As Integer) As Boolean
        'Assume feature is loaded at this stage
        'Iterate through the source JSON string
        'Write each back again until you hit the FOID to be deleted - when you do ignore it
        'Move file to BAK drop


        Dim sJob As String = GetCurrentJob()
        Dim sBakFile As String = System.IO.Path.ChangeExtension(sJob, "BAK")
        Dim srIn As StreamReader = New StreamReader(sJob)
        Dim swBAk As StreamWriter = New StreamWriter(sBakFile)
        Dim sLine As String
        Dim fpos As Integer
        Dim bFound As Boolean = False

        Do
            sLine = srIn.ReadLine()
            If sLine Is Nothing Then Exit Do
            If fposToDelete = fpos Then
                If pelritoUtils.ExtractJSONfield("_FOID", sLine) = sFOIDtoDelete Then
                    bFound = True
                End If
            Else
                swBAk.WriteLine(sLine)
            End If
            fpos += sLine.Length + Environment.NewLine.Length


        Loop
        srIn.Close()
        swBAk.Close()
        If bFound = False Then
            MessageBox.Show("Unable to remove " & sFOIDtoDelete)
            Return False
        End If
        System.IO.File.Delete(sJob)
        System.IO.File.Move(sBakFile, sJob)

        Return True
    End Function

    ''' <summary>
    ''' Overwrites the feature's stored line with the same number of spaces, leaving its line break
    ''' and every other offset unchanged. The blanked line holds no _CLASS text for LoadCurrentJob
    ''' to find. The line is read first to know how many spaces to write, and the method returns
    ''' False for a missing job or for fpos -1.
    ''' </summary>
    Private Function WipeFromJob(ByVal f As pelritoFeature) As Boolean
        'Replace the old data with blanks (to avoid FPOS issues
        'Actually assumes same line length for update
        Dim sSTR As String = f.GetFullSourceData()
        Dim iLen As Integer = sSTR.Length
        Dim sSpace As String = New String(" "c, iLen)
        Dim sJob As String = GetCurrentJob()
        If Not System.IO.File.Exists(sJob) Or f.fpos = -1 Then Return False
        Dim fs As FileStream = New FileStream(sJob, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

        Dim bwriter As BinaryWriter = New BinaryWriter(fs)
        bwriter.Seek(f.fpos, SeekOrigin.Begin)
        bwriter.Write(sSpace.ToCharArray, 0, iLen)

        bwriter.Close()
        fs.Close()


        Return True
    End Function

    ''' <summary>
    ''' A class counts as a parent unless ChildList.TXT lists it, and with no list file every class
    ''' is a parent. Both sides are upper-cased and wrapped in commas so that only whole names
    ''' match: "PIPE,VALVE" becomes ",PIPE,VALVE,", which contains ",VALVE," but not ",VAL,".
    ''' </summary>
    Private Function isParentField(ByVal sClass As String) As Boolean
        Dim sParentFieldFile As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\ChildList.TXT"
        If Not System.IO.File.Exists(sParentFieldFile) Then Return True
        Dim sChildList As String = "," & pelritoUtils.ReadCompleteFile(sParentFieldFile).ToUpper & ","
        sClass = "," & sClass.ToUpper & ","
        If sChildList.Contains(sClass) Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Caches the latest identifier for each class in a file named after the class in the Cache
    ''' folder, creating the folder if needed. For parent classes it also writes the identifier to
    ''' LASTPARENTID.TXT.
    ''' </summary>
    Private Sub DropFOIDrecord(ByVal sClass As String, ByVal sFOID As String)
        Dim sCacheFolder As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache"
        System.IO.Directory.CreateDirectory(sCacheFolder)
        pelritoUtils.WriteCompleteFile(sCacheFolder & "\" & sClass & ".TXT", sFOID)
        If isParentField(sClass) = True Then
            pelritoUtils.WriteCompleteFile(sCacheFolder & "\LASTPARENTID.TXT", sFOID)
        End If

    End Sub

    ''' <summary>
    ''' Works out a feature's style from its form. With no FeatureStyling it keeps sStyle, and with
    ''' no StyleOnAttribute rule it returns the default. Otherwise ListEntries holds value[colour]
    ''' or value|label[colour] items, and the last item matching the field value (the part before
    ''' "|") gives a colour that replaces the default's first field. Example: default "Green,2",
    ''' ListEntries "Good[Green],Bad[Red]" and value "Bad" give "Red]", which is trimmed to "Red",
    ''' so the result is "Red,2".
    ''' </summary>
    Private Function ReCalcStyle(ByVal sClass As String, ByVal sJSON As String, ByVal sStyle As String) As String
        'Get current default style
        Dim sDefaultStyle As String = GetFeatureStyling(sClass)
        If sDefaultStyle = "" Then Return sStyle
        '        'Lookup Style by value
        Dim sStyleRule As String = GetStyleByAttributeSettings(sClass)
        If sStyleRule = "" Then Return sDefaultStyle

        '       'Get existing field value
        Dim sField As String = pelritoUtils.ExtractJSONfield("fieldname", sStyleRule)
        Dim sList As String = pelritoUtils.ExtractJSONfield("ListEntries", sStyleRule)
        Dim sVal As String = pelritoUtils.ExtractJSONfield(sField, sJSON)
        If sVal.Contains("|") Then sVal = pelritoUtils.getCSVField(0, sVal, "|")
        Dim lines As String() = sList.Split(","c)
        Dim sTarget As String = ""
        For Each li As String In lines
            Dim bFound As Boolean = False
            If li.Contains("|") Then
                If li.StartsWith(sVal & "|") Then bFound = True
            Else
                If li = sVal Then bFound = True
            End If
            If bFound Then
                Dim sTarget2 As String = pelritoUtils.getCSVField(1, li, "[")
                sTarget = sTarget2.Trim("]"c)
            End If
        Next
        If sTarget <> "" Then sDefaultStyle = sDefaultStyle.Replace(pelritoUtils.getCSVField(0, sDefaultStyle, ","), sTarget)
        If sVal = "" Then
            Return sDefaultStyle
        End If
        Return sDefaultStyle
    End Function
    ''' <summary>
    ''' Replaces a feature with an edited copy. It applies sGEOM when that is not empty, restyles
    ''' the copy, blanks the old line, appends the new line and puts the copy at the end of the
    ''' list. sJSON holds the attributes only; ToString supplies the prefix. The return value is the
    ''' feature's former index, or 0 when the feature is missing or its line cannot be blanked, and
    ''' 0 is also the first feature's index.
    ''' </summary>
    Public Function StoreUpdatedFeature(ByVal sClass As String, ByVal sFOID As String, ByVal sGEOM As String, ByVal sJSON As String) As Integer

        Dim bFound As Boolean
        Dim f As pelritoFeature = Nothing

        Dim iFeat As Integer = 0
        Dim iPos As Integer = 0
        For Each f In pelritoFeatureList
            If f.sFOID = sFOID Then
                bFound = True
                iFeat = iPos
                Exit For
            End If
            iPos += 1
        Next

        If Not bFound Then Return 0 'Failed 

        If f Is Nothing Then Return 0

        Dim fNEW As pelritoFeature = New pelritoFeature(f)
        If sGEOM <> "" Then fNEW.WKTtoGeom(sGEOM)

        Dim sStyle As String = pelritoUtils.ExtractJSONfield("_STYLE", sJSON)
        ' With restyling on, the recomputed style is also written into sJSON, so the appended line
        ' carries it.
        If _bRestyleOnEdit = True Then
            sStyle = ReCalcStyle(sClass, sJSON, sStyle)
            'Also Write to DB
            sJSON = pelritoUtils.ReplaceJSONfield("_STYLE", sStyle, sJSON)
        End If
        fNEW.StyleMeNow(sStyle)


        ' The original stays in the list until the wipe succeeds, so a failed wipe returns with
        ' both the list and the file unchanged.
        If WipeFromJob(f) = False Then Return 0


        pelritoFeatureList.Remove(f)

        fNEW.fpos = AppendToJob(fNEW, sJSON)
        ' Parsing sGEOM again here yields the same nodes that were set on the copy above.
        If sGEOM <> "" Then fNEW.WKTtoGeom(sGEOM)
        pelritoFeatureList.Add(fNEW)

        DropFOIDrecord(sClass, sFOID)
        Dim sJOB As String = GetCurrentJob()
        pelritoUtils.DeleteFile(System.IO.Path.ChangeExtension(sJOB, ".syncd"))
        UpdateSyncDetails(sJOB)
        Return iFeat

    End Function
    ''' <summary>
    ''' Moves a feature: it rebuilds the attributes from the stored line and passes them, with
    ''' sNewGeom, to StoreUpdatedFeature. Substring(1, Length - 3) drops the opening brace and the
    ''' closing "},", so "{a:1}," becomes "a:1". The prefix fields are removed because AppendToJob
    ''' writes them again. True means the feature and its line were found; the result of
    ''' StoreUpdatedFeature is not passed on.
    ''' </summary>
    Public Function SetNewLocation(ByVal sFOID As String, ByVal sNewGeom As String) As Boolean


        Dim bFound As Boolean
        Dim f As pelritoFeature = Nothing

        Dim iFeat As Integer = 0
        Dim iPos As Integer = 0
        For Each f In pelritoFeatureList
            If f.sFOID = sFOID Then
                bFound = True
                iFeat = iPos
                Exit For
            End If
            iPos += 1
        Next
        If Not bFound Then Return False 'Failed 
        If f Is Nothing Then Return False
        Dim sFULLDATA As String = f.GetFullSourceData()
        If sFULLDATA = "" Then Return False
        sFULLDATA = sFULLDATA.Substring(1, sFULLDATA.Length - 3)
        sFULLDATA = pelritoUtils.RemoveJSONfield("_GEOM", sFULLDATA)
        sFULLDATA = pelritoUtils.RemoveJSONfield("_CLASS", sFULLDATA)
        sFULLDATA = pelritoUtils.RemoveJSONfield("_FOID", sFULLDATA)
        StoreUpdatedFeature(f.sCLASS, sFOID, sNewGeom, sFULLDATA)
        Return True


    End Function
    ''' <summary>
    ''' Changes one attribute in the stored line and saves it through StoreUpdatedFeature, keeping
    ''' the stored geometry. bOnlyChangeIfExists looks for the field name anywhere in the line,
    ''' ignoring case. bResetStyle replaces _STYLE with the form default from GetFeatureStyling.
    ''' Returns False when the feature is not found or the field check fails.
    ''' </summary>
    Public Function UpdateSingleFieldValue(ByVal sFOID As String, ByVal sField As String, ByVal sNewFieldVal As String, ByVal bOnlyChangeIfExists As Boolean, ByVal bResetStyle As Boolean) As Boolean
        Dim bFound As Boolean
        Dim f As pelritoFeature = Nothing

        Dim iFeat As Integer = 0
        Dim iPos As Integer = 0
        For Each f In pelritoFeatureList
            If f.sFOID = sFOID Then
                bFound = True
                iFeat = iPos
                Exit For
            End If
            iPos += 1
        Next
        If Not bFound Then Return False 'Failed 
        If f Is Nothing Then Return False
        Dim sFULLDATA As String = f.GetFullSourceData()
        Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sFULLDATA)

        If bOnlyChangeIfExists = True AndAlso Not sFULLDATA.ToLower.Contains(sField.ToLower) Then Return False
        sFULLDATA = pelritoUtils.ReplaceJSONfield(sField, sNewFieldVal, sFULLDATA)
        If bResetStyle Then
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sFULLDATA)
            Dim sNewStyle As String = GetFeatureStyling(sClass)
            sFULLDATA = pelritoUtils.ReplaceJSONfield("_STYLE", sNewStyle, sFULLDATA)
        End If
        ' Bare attributes as in SetNewLocation: AppendToJob writes the braces, _CLASS, _FOID and _GEOM.
        sFULLDATA = pelritoUtils.RemoveJSONfield("_FOID", pelritoUtils.RemoveJSONfield("_CLASS", pelritoUtils.RemoveJSONfield("_GEOM", sFULLDATA.Substring(1, sFULLDATA.Length - 3))))

        StoreUpdatedFeature(f.sCLASS, sFOID, sGeom, sFULLDATA)

        Return True
    End Function
    ''' <summary>
    ''' Deletes the first feature with this identifier, and returns False when none matches or its
    ''' line cannot be blanked. Exit For follows at once because DeleteFeature(f) removes from the
    ''' list being looped over.
    ''' </summary>
    Public Function DeleteFeature(ByVal sFOID As String) As Boolean
        Dim bOk As Boolean
        For Each f As pelritoFeature In pelritoFeatureList
            If f.sFOID = sFOID Then
                bOk = DeleteFeature(f)
                Exit For
            End If
        Next
        Return bOk
    End Function
    ''' <summary>
    ''' Blanks the stored line first, so a feature whose line cannot be blanked, including any with
    ''' fpos -1, stays in the list.
    ''' </summary>
    Public Function DeleteFeature(ByVal f As pelritoFeature) As Boolean


        If WipeFromJob(f) = False Then Return False

        pelritoFeatureList.Remove(f)
        Return True
    End Function
    ''' <summary>
    ''' Returns the job's first line, which is the header SelectJob writes, or an empty string for a
    ''' missing or empty file.
    ''' </summary>
    Public Shared Function GetSpecificJobHeader(ByVal sJOB As String) As String
        If System.IO.File.Exists(sJOB) = False Then Return ""
        Dim sr As StreamReader = New StreamReader(sJOB)
        Dim sLine0 As String = sr.ReadLine()
        sr.Close()
        If sLine0 Is Nothing Then Return ""
        Return sLine0

    End Function
    Public Shared Function GetJobHeader() As String
        Dim sJOB As String = GetCurrentJob()
        Return GetSpecificJobHeader(sJOB)
    End Function

    ''' <summary>
    ''' Looks up forms in Inbox\K-FormMatrix.TXT, one "job|forms" entry per line. The key is the
    ''' job's file name cut before "~" and before " Pt", so "North Main~2" and "North Main Pt3" both
    ''' give "North Main". Matching ignores case, the last matching line wins, and no match gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetManagedFormList() As String

        Dim sForms As String = ""

        Dim sMANAGEDFILE As String = pelritoUtils.GetMyDaldarixFolder() & "\Inbox\K-FormMatrix.TXT"
        If System.IO.File.Exists(sMANAGEDFILE) = False Then Return ""
        Dim sCommands As List(Of String) = pelritoUtils.ReadAllLines(sMANAGEDFILE)

        'Check if it has been modified for this job
        Dim sJOB As String = GetCurrentJob()
        Dim sJobName As String = System.IO.Path.GetFileNameWithoutExtension(sJOB)
        Dim pos1 As Integer = sJobName.IndexOf("~")
        If pos1 > 0 Then sJobName = sJobName.Substring(0, pos1)

        Dim pos2 As Integer = sJobName.IndexOf(" Pt")
        'remove " Pt" appended
        If pos2 > 0 Then
            sJobName = sJobName.Substring(0, pos2)
        End If
        Dim sESCAPE As String = System.Windows.Forms.Keys.Tab.ToString
        For Each sLine As String In sCommands
            Dim sDef As String = pelritoUtils.getCSVField(0, sLine, "|")
            Dim sFormList As String = pelritoUtils.getCSVField(1, sLine, "|")
            If sJobName.ToUpper = sDef.ToUpper Then sForms = sFormList
        Next
        Return sForms

    End Function
    ''' <summary>
    ''' Returns the path of the job's .LOG file when the header's VideoSurvey is "Yes" or the
    ''' PENRECORD setting starts with "Rapid", and an empty string otherwise.
    ''' </summary>
    Public Shared Function LoggingRequired() As String

        Dim sLOG As String = ""
        Dim sHeaderJson As String = GetJobHeader()
        Dim bLogRequired As Boolean = False
        If pelritoUtils.ExtractJSONfield("VideoSurvey", sHeaderJson) = "Yes" Then bLogRequired = True
        Dim sPENRECORD As String = pelritoUtils.GetConfigSetting("PENRECORD")
        If sPENRECORD.StartsWith("Rapid") Then bLogRequired = True

        If bLogRequired Then sLOG = System.IO.Path.ChangeExtension(GetCurrentJob(), ".LOG")
        Return sLOG

    End Function
    ''' <summary>
    ''' Chooses the SCHEMA setting: the managed form list comes first and the header's FeatureList
    ''' is the fallback. An empty result or "NA" leaves the setting as it was. A header Description
    ''' containing "Alert" is shown in a message box.
    ''' </summary>
    Public Shared Sub SetJobBasedFeatureLibrary()
        Dim sDescr As String
        Dim sJobHeader As String = GetJobHeader()
        Dim sSCHEMA As String = GetManagedFormList()
        If sSCHEMA = "" Then sSCHEMA = pelritoUtils.ExtractJSONfield("FeatureList", sJobHeader)

        If sSCHEMA <> "" And sSCHEMA <> "NA" Then pelritoUtils.SetConfigSetting("SCHEMA", sSCHEMA)

        sDescr = pelritoUtils.ExtractJSONfield("Description", sJobHeader)
        If sDescr.Contains("Alert") Then
            MessageBox.Show(sDescr, "Job Information")
        End If
    End Sub
    Public Shared Function SelectJob(ByVal sJOBname As String, Optional ByVal sCreationComments As String = "") As String

        Dim sCurrentJob As String = pelritoUtils.GetJobPath(sJOBname)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sCurrentJob))
        pelritoUtils.SetConfigSetting("CURRENTJOB", sCurrentJob)
        If System.IO.File.Exists(sCurrentJob) = False Then
            'Insert comments with date stamp
            Dim sw As StreamWriter = New StreamWriter(sCurrentJob)
            If sCreationComments = "" Then sCreationComments = pelritoUtils.mkJSONpair("Comment", "Job Created at " & Date.Now) & "," & pelritoUtils.mkJSONpair("User", pelritoUtils.GetConfigSetting("USERNAME")) _
            & "," & pelritoUtils.mkJSONpair("COMPANY", pelritoUtils.GetConfigSetting("COMPANY"))
            sw.WriteLine("{" & sCreationComments & "},")
            sw.Close()
        End If

        'Start a log
        Dim sSIMFILE As String = System.IO.Path.ChangeExtension(sCurrentJob, ".STS")
        If Not System.IO.File.Exists(sSIMFILE) Then
            pelritoUtils.WriteCompleteFile(sSIMFILE, "Created @ " & pelritoUtils.StandardDate(Date.Now, True))
        End If

        Return sCurrentJob

    End Function

    ''' <summary>
    ''' Returns the form's FeatureStyling, with MapAnno appended as a third field when it is
    ''' positive. "Red,2" with MapAnno 3 gives "Red,2,3", which StyleMeNow reads as iMapAnno 3. A
    ''' form that reads as empty gives an empty string.
    ''' </summary>
    Public Function GetFeatureStyling(ByVal sFeature As String) As String
        Dim sFormFile As String = pelritoUtils.GetFormFilePath(sFeature)

        Dim formtext As String = pelritoUtils.ReadCompleteFile(sFormFile)
        If formtext = "" Then Return ""
        Dim sStyle As String = pelritoUtils.ExtractJSONfield("FeatureStyling", formtext)
        Dim sMapAnnoPos As String = pelritoUtils.ExtractJSONfield("MapAnno", formtext)
        If pelritoUtils.ToInt(sMapAnnoPos) > 0 Then sStyle &= "," & sMapAnnoPos

        Return sStyle
    End Function
    ''' <summary>
    ''' The form's first line names, under StyleOnAttribute, the field to style by. The result is
    ''' the last form line whose FieldName equals that field, or an empty string.
    ''' </summary>
    Public Function GetStyleByAttributeSettings(ByVal sFeature As String) As String

        Dim sFormFile As String = pelritoUtils.GetFormFilePath(sFeature)
        Dim lines As List(Of String) = pelritoUtils.ReadAllLines(sFormFile)
        If lines.Count = 0 Then Return ""
        Dim sField As String = pelritoUtils.ExtractJSONfield("StyleOnAttribute", lines(0))
        If sField = "" Then Return ""
        Dim sJSONline As String = ""
        For Each sLine As String In lines
            Dim sFieldName As String = pelritoUtils.ExtractJSONfield("FieldName", sLine)
            If sFieldName = sField Then sJSONline = sLine
        Next
        Return sJSONline

    End Function

    ''' <summary>
    ''' Falls back to a job named "My First Job" when no current job is configured. SelectJob stores
    ''' that path, so later calls read it from configuration.
    ''' </summary>
    Public Shared Function GetCurrentJob() As String


        Dim sCurrentJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        If sCurrentJob = "" Then
            sCurrentJob = SelectJob("My First Job")
        End If
        Return sCurrentJob

    End Function


    Public Function StrReverse(ByVal value As String) As String
        Dim chars As Char() = value.ToCharArray()
        Array.Reverse(chars)
        Return New String(chars)
    End Function
    Public Function GetHasCodeFromString(ByVal sKey As String) As Int64
        'String hash function based on a simple polynomial hash:
        ' h = 0
        ' foreach c in s
        '  h = h * 127 + c
        '
        ' The string is reversed first, so the coefficients
        ' are evaluated in reverse order.


        ' Reverse the string
        sKey = StrReverse(sKey)
        ' The key which we will be returning
        Dim hashKey As Int64
        Dim keyPosition As Int64
        ' The length (# of characters) of the string to be
        ' hashed.
        Dim keyLength As Int64 = sKey.Length
        ' Keep track of the current character to be hashed
        Dim charPosition As Int64
        ' The ascii code for the character to be hashed
        Dim charAscii As Integer
        ' This variable is used to contain the running
        ' total used to retrieve the hash key
        Dim hashTotal As Int64
        ' The hash key is limited to this range.
        Dim maxHashKey As Int64 = 16908799


        ' Example "AB": reversed to "BA", it gives 66 and then 127 * 66 + 65 = 8447. Character
        ' codes are not negative, so each result lies from 0 to maxHashKey - 1, and equal strings
        ' give equal results.
        If keyLength >= 0 Then
            ' Loop through each character, hashing as we go
            For charPosition = 0 To keyLength - 1
                Dim d As Char = CChar(sKey.Substring(CInt(charPosition), 1))
                ' Get the ascii value of a character
                charAscii = Convert.ToInt16(d)
                ' The "+ charAscii" is used to make the
                ' string unique based on the ascii codes
                ' for each character.
                hashTotal = (127 * hashTotal + charAscii) Mod maxHashKey

            Next
        End If
        hashKey = hashTotal
        Return hashKey

    End Function
    ''' <summary>
    ''' Maps a text value to a fixed opaque colour: the hash is kept within 24 bits and split into
    ''' red, green and blue. Hash 8447 is hex 20FF, which gives red 0, green 32 and blue 255.
    ''' Rebuilding the colour from R, G and B drops the alpha byte, which FromArgb(Integer) takes
    ''' from the top bits and so would leave 0.
    ''' </summary>
    Private Function GetColorFromWord(ByVal sVal As String) As Color
        If sVal = "22502074" Then
            sVal = sVal
        End If
        Dim iHashCode As Int64 = GetHasCodeFromString(sVal)
        If iHashCode < 0 Then iHashCode += 2147483647
        If iHashCode > 16777216 Then iHashCode = iHashCode Mod 16777216

        Dim myColor As Color = Color.FromArgb(CInt(iHashCode))
        Dim myColor2 As Color = Color.FromArgb(myColor.R, myColor.G, myColor.B)

        Return myColor2

    End Function
    ''' <summary>
    ''' Colours each loaded feature by the value of one stored field, so equal values share a
    ''' colour, and sets its style to 1. Features without the field, or with fpos -1, keep their
    ''' styling. The changes stay in memory only, and the return value counts the recoloured
    ''' features.
    ''' </summary>
    Public Function RecolorLoadedJob(ByVal sFieldName As String) As Integer

        Dim iCount As Integer = 0
        For Each f As pelritoFeature In pelritoFeatureList
            Dim sTEXT As String = f.GetFullSourceData()
            Dim sFieldVal As String = pelritoUtils.ExtractJSONfield(sFieldName, sTEXT)
            If sFieldVal <> "" Then
                Dim myColor As Color = GetColorFromWord(sFieldVal)
                f.FeatureColor = myColor
                f.FeatureStyle = 1
                iCount += 1
                Debug.Print(sFieldVal)
            End If

        Next
        Return iCount

    End Function


End Class
