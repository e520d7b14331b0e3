' Stand-in for the tracker server (TRACKERSERVER): answers the requests that k-mobile and torreNia
' post, from their content. Usage: TrackerServer <port> [logfile]; listens on 127.0.0.1 only.
' A text message for a device is queued with /Tracker/QueueMessage?sCompany=..&sUser=..&sMsg=..
' A job file posted to kmobileSync is kept beside the log, in the folder of the log's name with the
' extension .sync, as <company>/<user>/<file>.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Globalization

Module TrackerServer

    Private Const STAMP As String = "yyyy-MMM-dd HH:mm:ss.ffffff"
    Private _sLog As String
    Private ReadOnly _messages As New Dictionary(Of String, List(Of String))
    ' Live feed rows posted by AddAssetMobile: company, job, user, stamp and the row itself.
    Private ReadOnly _liveRows As New List(Of String())

    Sub Main(ByVal args() As String)
        _sLog = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TrackerServer.log"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Log("listening on 127.0.0.1:" & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim sAnswer As String
            Try
                sAnswer = Answer(ctx.Request)
            Catch ex As Exception
                sAnswer = "ERR:" & ex.Message
            End Try
            Log(Uri.UnescapeDataString(ctx.Request.RawUrl) & " -> " & sAnswer)
            Dim b() As Byte = Text.Encoding.UTF8.GetBytes(sAnswer)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Log(ByVal s As String)
        s = Date.Now.ToString("HH:mm:ss ") & s
        Console.WriteLine(s)
        File.AppendAllText(_sLog, s & Environment.NewLine)
    End Sub

    Private Function Answer(ByVal req As HttpListenerRequest) As String
        Dim sRawUrl As String = req.RawUrl
        Dim i As Integer = sRawUrl.IndexOf("?"c)
        Dim sPath As String = If(i < 0, sRawUrl, sRawUrl.Substring(0, i))
        Dim q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If i >= 0 Then
            For Each sPair As String In sRawUrl.Substring(i + 1).Split("&"c)
                Dim j As Integer = sPair.IndexOf("="c)
                If j > 0 Then q(sPair.Substring(0, j)) = Uri.UnescapeDataString(sPair.Substring(j + 1))
            Next
        End If

        Select Case sPath.Substring(sPath.LastIndexOf("/"c) + 1).ToLowerInvariant()
            Case "kmobilealert", "kmobileupdate", "kmobileemail"
                Return "ACK:" & Param(q, "msgId")
            Case "addassetmobile"
                StoreLiveRow(q)
                Return "ACK:" & Param(q, "msgId")
            Case "queuemessage"
                Dim sKey As String = Param(q, "sCompany") & "|" & Param(q, "sUser")
                If Not _messages.ContainsKey(sKey) Then _messages(sKey) = New List(Of String)
                _messages(sKey).Add(Param(q, "sMsg"))
                Return "OK"
            Case "kmobilecheckformsgs"
                Dim sKey As String = Param(q, "sCompany") & "|" & Param(q, "sUser")
                If Not _messages.ContainsKey(sKey) Then Return "ACK:+++No Msgs"
                Dim sMsgs As String = String.Join("|", _messages(sKey))
                _messages.Remove(sKey)
                Return "ACK:+++" & sMsgs
            Case "synchronisejobs"
                Return "LIVEUPDATE: " & LiveRowsFor(Param(q, "json"))
            Case "kmobilesync"
                Dim sFile As String = Path.Combine(Path.ChangeExtension(_sLog, "sync"), Param(q, "sCompany"), Param(q, "sUser"), Param(q, "sFile"))
                Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                Using fs As New FileStream(sFile, FileMode.Create)
                    req.InputStream.CopyTo(fs)
                    If fs.Length <> req.ContentLength64 Then Return "ERR:incomplete body"
                End Using
                Return "ACK:" & Param(q, "sFile")
        End Select
        Return "ERR:unknown request"
    End Function

    Private Function Param(ByVal q As Dictionary(Of String, String), ByVal sName As String) As String
        Return If(q.ContainsKey(sName), q(sName), "")
    End Function

    ' The live row is tab-separated: 0 msgId, 1 FOID, 2 class, 3 WKT, 4 user, 5 row JSON, 13 stamp.
    Private Sub StoreLiveRow(ByVal q As Dictionary(Of String, String))
        Dim sJson As String = Param(q, "digitiserJson")
        Dim iData As Integer = sJson.IndexOf("""data"":")
        If iData < 0 Then Return
        Dim sGeom As String = sJson.Substring(0, iData)
        Dim sData As String = sJson.Substring(iData + 7).TrimEnd("]"c)
        sData = sData.Substring(0, sData.Length - 1)

        Dim sNodes As New List(Of String)
        For Each m As Match In Regex.Matches(sGeom, """x"":""?([^"",}]*)""?,""y"":""?([^"",}]*)""?},""alt"":""?([^"",}]*)")
            sNodes.Add(m.Groups(1).Value & " " & m.Groups(2).Value & " " & m.Groups(3).Value)
        Next
        Dim sType As String = JsonValue(sGeom, "type")
        Dim sWKT As String = String.Join(",", sNodes)
        sWKT = If(sType = "Area", "POLYGON((" & sWKT & "))", If(sType = "Linear", "LINESTRING(", "POINT(") & sWKT & ")")

        Dim sStamp As String = Date.Now.ToString(STAMP, CultureInfo.InvariantCulture)
        Dim f(13) As String
        f(0) = Param(q, "msgId") : f(1) = Param(q, "Foid") : f(2) = Param(q, "formname")
        f(3) = sWKT : f(4) = Param(q, "FieldUser") : f(5) = sData : f(13) = sStamp
        For k As Integer = 6 To 12
            f(k) = ""
        Next
        _liveRows.Add(New String() {Param(q, "company"), Param(q, "JobName"), Param(q, "FieldUser"), sStamp, String.Join(vbTab, f)})
    End Sub

    ' Rows of the same company and job, posted by other users after the last modified stamp.
    Private Function LiveRowsFor(ByVal sJson As String) As String
        Dim dLast As Date = Date.ParseExact(JsonValue(sJson, "lastmodified"), STAMP, CultureInfo.InvariantCulture)
        Dim sRows As New List(Of String)
        For Each r As String() In _liveRows
            If r(0) = JsonValue(sJson, "Company") AndAlso r(1) = JsonValue(sJson, "jobname") AndAlso r(2) <> JsonValue(sJson, "fielduser") _
                    AndAlso Date.ParseExact(r(3), STAMP, CultureInfo.InvariantCulture) > dLast Then
                sRows.Add(r(4).Replace("""", "&quot;").Replace(vbTab, "&#9;"))
            End If
        Next
        Return String.Join("<br/>", sRows)
    End Function

    Private Function JsonValue(ByVal sJson As String, ByVal sName As String) As String
        Return Regex.Match(sJson, """?" & sName & """?\s*:\s*""([^""]*)""").Groups(1).Value
    End Function

End Module
