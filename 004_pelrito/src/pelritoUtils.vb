Imports System.IO
Imports System.Globalization

''' <summary>
''' Shared helpers of k-mobile, the splash and torreNia: settings, folders, files, the project's
''' record text ({key:"value",...},), values, dates and the screen and device.
''' </summary>
Public Module pelritoUtils

    Private _iPixFactor As Integer = 1
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

#Region "Settings"
    Private Function ConfigFile() As String
        Return GetMyDaldarixFolder() & "\K-Config.txt"
    End Function

    ''' <summary>"" when the key is unset; keys match whatever their case.</summary>
    Public Function GetConfigSetting(ByVal sKey As String) As String
        Return GetSetting(sKey, ConfigFile())
    End Function

    Public Sub SetConfigSetting(ByVal sKey As String, ByVal sValue As String)
        SetSetting(sKey, sValue, ConfigFile())
    End Sub

    ''' <summary>
    ''' A key of a one-record settings file (K-Overlay.txt, K-metrics.txt, a job's .run). Callers
    ''' pass -1 as the third argument: an unset key gives "".
    ''' </summary>
    Public Function GetSetting(ByVal sKey As String, ByVal sFile As String, Optional ByVal iDefault As Integer = -1) As String
        Return ExtractJSONfield(sKey, ReadCompleteFile(sFile))
    End Function

    ''' <summary>Sets one key of a one-record settings file and keeps every other key.</summary>
    Public Sub SetSetting(ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        Dim s As String = ReadCompleteFile(sFile)
        If s.Trim = "" Then s = "{}," & Environment.NewLine
        WriteCompleteFile(sFile, ReplaceJSONfield(sKey, sValue, s))
    End Sub
#End Region

#Region "Folders"
    Public Function GetMyDocsFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

    Public Function GetMyDaldarixFolder() As String
        Return GetMyDocsFolder() & "\Daldarix"
    End Function

    Public Function GetMyDaldarixFormsFolder() As String
        Return GetMyDaldarixFolder() & "\Forms"
    End Function

    Public Function GetMyJobDataFolder() As String
        Return GetMyDaldarixFolder() & "\MobileData"
    End Function

    ''' <summary>My Documents\OS Data, else the ALTERNATIVEFOLDER of K-Overlay.txt ("" when unset).</summary>
    Public Function GetMyMappingMobileFolder() As String
        Dim s As String = GetMyDocsFolder() & "\OS Data"
        If Directory.Exists(s) Then Return s
        Return GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
    End Function

    ''' <summary>A file of the program's Resources folder, named with or without a leading "\".</summary>
    Public Function GetMyMobileResourcesFile(ByVal sName As String) As String
        Return getAppPath() & "\Resources\" & sName.TrimStart("\"c)
    End Function

    ''' <summary>The device's own temp folder; `\Temp\Validated.txt` is written there by name.</summary>
    Public Function GetTempFolder() As String
        Return "\Temp"
    End Function

    ''' <summary>The folder holding k-mobile.exe, the other programs and install\.</summary>
    Public Function getAppPath() As String
        Return Path.GetDirectoryName(GetType(pelritoUtils).Assembly.Location)
    End Function

    Public Function GetFormFilePath(ByVal sClass As String) As String
        Return GetMyDaldarixFormsFolder() & "\" & sClass & ".JSN"
    End Function

    Public Function GetJobPath(ByVal sJobName As String) As String
        Return GetMyJobDataFolder() & "\" & sJobName & "\" & sJobName & ".JFL"
    End Function

    Public Function GetCurrentJobFolder() As String
        Return Path.GetDirectoryName(pelritoDataEngine.GetCurrentJob())
    End Function
#End Region

#Region "Files"
    Public Function ReadCompleteFile(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Return File.ReadAllText(sFile)
    End Function

    Private Sub EnsureFolderOf(ByVal sFile As String)
        Dim sDir As String = Path.GetDirectoryName(sFile)
        If sDir <> "" Then Directory.CreateDirectory(sDir)
    End Sub

    Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
        EnsureFolderOf(sFile)
        File.WriteAllText(sFile, sText)
    End Sub

    ''' <summary>Adds the text as one line.</summary>
    Public Sub AppendToFile(ByVal sFile As String, ByVal sText As String)
        EnsureFolderOf(sFile)
        File.AppendAllText(sFile, sText & Environment.NewLine)
    End Sub

    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        If Not File.Exists(sFile) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(sFile))
    End Function

    ''' <summary>True when the file is gone afterwards, also when it never existed.</summary>
    Public Function DeleteFile(ByVal sFile As String) As Boolean
        Try
            If File.Exists(sFile) Then File.Delete(sFile)
        Catch
        End Try
        Return Not File.Exists(sFile)
    End Function

    Public Sub DeleteFiles(ByVal sFolder As String, ByVal sPattern As String)
        If Not Directory.Exists(sFolder) Then Exit Sub
        For Each s As String In Directory.GetFiles(sFolder, sPattern)
            DeleteFile(s)
        Next
    End Sub

    ''' <summary>Copies over any older target, making its folder; False when the source is missing or the copy fails.</summary>
    Public Function CopyFile(ByVal sFrom As String, ByVal sTo As String) As Boolean
        Try
            EnsureFolderOf(sTo)
            File.Copy(sFrom, sTo, True)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function RenameFile(ByVal sFrom As String, ByVal sTo As String) As Boolean
        Try
            File.Move(sFrom, sTo)
            Return True
        Catch
            Return False
        End Try
    End Function

    ' The first free number n for "name<n>.ext", with sBase = "...\name" and sExt = ".ext".
    Private Function FirstFreeNumber(ByVal sFile As String, ByRef sBase As String, ByRef sExt As String) As Integer
        Dim iDot As Integer = sFile.LastIndexOf("."c)
        If iDot <= sFile.LastIndexOfAny(New Char() {"\"c, "/"c}) Then iDot = sFile.Length
        sBase = sFile.Substring(0, iDot)
        sExt = sFile.Substring(iDot)
        Dim i As Integer = 1
        Do While File.Exists(sBase & i & sExt)
            i += 1
        Loop
        Return i
    End Function

    ''' <summary>The name itself when free, else name1.ext, name2.ext ... (the first one free).</summary>
    Public Function MkUnique(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return sFile
        Dim sBase As String = "", sExt As String = ""
        Dim i As Integer = FirstFreeNumber(sFile, sBase, sExt)
        Return sBase & i & sExt
    End Function

    ''' <summary>The last file MkUnique made for this name, or "" when there is none.</summary>
    Public Function GetLastUnique(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Dim sBase As String = "", sExt As String = ""
        Dim i As Integer = FirstFreeNumber(sFile, sBase, sExt)
        If i = 1 Then Return sFile
        Return sBase & (i - 1) & sExt
    End Function

    Public Function GetFileCount(ByVal sFolder As String, ByVal sPattern As String) As Integer
        If Not Directory.Exists(sFolder) Then Return 0
        Return Directory.GetFiles(sFolder, sPattern).Length
    End Function

    ''' <summary>Length in bytes, 0 when the file is missing.</summary>
    Public Function GetFileLength(ByVal sFile As String) As Long
        If Not File.Exists(sFile) Then Return 0
        Return New FileInfo(sFile).Length
    End Function

    Private Const sCodedJFL As String = "JFL64:"

    ''' <summary>Encodes the job file in place (once); False when it is missing or cannot be written.</summary>
    Public Function EncryptJFL(ByVal sJFL As String) As Boolean
        Try
            If Not File.Exists(sJFL) Then Return False
            Dim s As String = ReadCompleteFile(sJFL)
            If Not s.StartsWith(sCodedJFL) Then WriteCompleteFile(sJFL, sCodedJFL & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(s)))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Turns an encoded job file back into text; a plain job file is left as it is.</summary>
    Public Function DecryptJFL(ByVal sJFL As String) As Boolean
        Try
            If Not File.Exists(sJFL) Then Return False
            Dim s As String = ReadCompleteFile(sJFL)
            If s.StartsWith(sCodedJFL) Then WriteCompleteFile(sJFL, Text.Encoding.UTF8.GetString(Convert.FromBase64String(s.Substring(sCodedJFL.Length))))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Copies each file of the program's install folder into the Daldarix folder, at the
    ''' same place, when it is not there yet (default K-Config.txt, Forms, ...).</summary>
    Public Sub EnsurePostInstallationFilesInPlace()
        Dim sInstall As String = getAppPath() & "\install"
        If Not Directory.Exists(sInstall) Then Exit Sub
        For Each sFrom As String In Directory.GetFiles(sInstall, "*", SearchOption.AllDirectories)
            Dim sTo As String = GetMyDaldarixFolder() & sFrom.Substring(sInstall.Length)
            If Not File.Exists(sTo) Then
                Directory.CreateDirectory(Path.GetDirectoryName(sTo))
                File.Copy(sFrom, sTo)
            End If
        Next
    End Sub
#End Region

#Region "Record text"
    ' The pairs of a record: each entry is {pair start, pair end, value start, value end, quoted}.
    ' Keys may be quoted; a quoted value ends at the first quote followed by "," or "}" or the end,
    ' since the project writes values without escaping.
    Private Function ParsePairs(ByVal s As String, ByVal lNames As List(Of String)) As List(Of Integer())
        Dim l As New List(Of Integer())
        If s Is Nothing Then Return l
        Dim i As Integer = 0
        Do
            While i < s.Length AndAlso (s(i) = "{"c OrElse s(i) = ","c OrElse Char.IsWhiteSpace(s(i)))
                i += 1
            End While
            If i >= s.Length OrElse s(i) = "}"c Then Exit Do
            Dim iColon As Integer = s.IndexOf(":"c, i)
            If iColon < 0 Then Exit Do
            Dim iStart As Integer = i
            lNames.Add(s.Substring(i, iColon - i).Trim.Trim(""""c))
            Dim j As Integer = iColon + 1
            While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                j += 1
            End While
            Dim k As Integer = j
            If j < s.Length AndAlso s(j) = """"c Then
                j += 1
                k = j
                Do
                    k = s.IndexOf(""""c, k)
                    If k < 0 Then k = s.Length : Exit Do
                    Dim n As Integer = k + 1
                    While n < s.Length AndAlso Char.IsWhiteSpace(s(n))
                        n += 1
                    End While
                    If n >= s.Length OrElse s(n) = ","c OrElse s(n) = "}"c Then Exit Do
                    k += 1
                Loop
                l.Add(New Integer() {iStart, Math.Min(k + 1, s.Length), j, k, 1})
            Else
                Dim iDepth As Integer = 0
                While k < s.Length
                    Dim c As Char = s(k)
                    If c = "{"c OrElse c = "["c Then iDepth += 1
                    If (c = "}"c OrElse c = "]"c) Then
                        If iDepth = 0 Then Exit While
                        iDepth -= 1
                    End If
                    If c = ","c AndAlso iDepth = 0 Then Exit While
                    k += 1
                End While
                l.Add(New Integer() {iStart, k, j, k, 0})
            End If
            i = l(l.Count - 1)(1)
        Loop
        Return l
    End Function

    ' Index of the pair named sKey: the same spelling first, else any case; -1 when absent.
    Private Function FindPair(ByVal sKey As String, ByVal lNames As List(Of String)) As Integer
        Dim iFound As Integer = -1
        For i As Integer = 0 To lNames.Count - 1
            If lNames(i) = sKey Then Return i
            If iFound < 0 AndAlso String.Equals(lNames(i), sKey, StringComparison.OrdinalIgnoreCase) Then iFound = i
        Next
        Return iFound
    End Function

    ''' <summary>The value of a field, "" when the field is missing.</summary>
    Public Function ExtractJSONfield(ByVal sKey As String, ByVal sJSON As String) As String
        Dim lNames As New List(Of String)
        Dim l As List(Of Integer()) = ParsePairs(sJSON, lNames)
        Dim i As Integer = FindPair(sKey, lNames)
        If i < 0 Then Return ""
        Dim s As String = sJSON.Substring(l(i)(2), l(i)(3) - l(i)(2))
        If l(i)(4) = 0 Then s = s.Trim
        Return s
    End Function

    Public Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Dim lNames As New List(Of String)
        ParsePairs(sJSON, lNames)
        Return lNames
    End Function

    ''' <summary>Sets a field's value, adding the field at the end of the record when missing.</summary>
    Public Function ReplaceJSONfield(ByVal sKey As String, ByVal sValue As String, ByVal sJSON As String) As String
        If sJSON Is Nothing Then sJSON = ""
        Dim lNames As New List(Of String)
        Dim l As List(Of Integer()) = ParsePairs(sJSON, lNames)
        Dim i As Integer = FindPair(sKey, lNames)
        If i >= 0 Then
            If l(i)(4) = 1 Then Return sJSON.Substring(0, l(i)(2)) & sValue & sJSON.Substring(l(i)(3))
            Return sJSON.Substring(0, l(i)(2)) & """" & sValue & """" & sJSON.Substring(l(i)(3))
        End If
        Dim sPair As String = mkJSONpair(sKey, sValue)
        Dim sTail As String = ""
        If sJSON.TrimStart.StartsWith("{") AndAlso sJSON.LastIndexOf("}"c) >= 0 Then
            sTail = sJSON.Substring(sJSON.LastIndexOf("}"c))
            sJSON = sJSON.Substring(0, sJSON.LastIndexOf("}"c))
        End If
        sJSON = sJSON.TrimEnd
        If sJSON <> "" AndAlso Not sJSON.EndsWith("{") AndAlso Not sJSON.EndsWith(",") Then sJSON &= ","
        Return sJSON & sPair & sTail
    End Function

    ''' <summary>Drops a field and one comma beside it; the text is unchanged when it is missing.</summary>
    Public Function RemoveJSONfield(ByVal sKey As String, ByVal sJSON As String) As String
        Dim lNames As New List(Of String)
        Dim l As List(Of Integer()) = ParsePairs(sJSON, lNames)
        Dim i As Integer = FindPair(sKey, lNames)
        If i < 0 Then Return sJSON
        Dim a As Integer = l(i)(0), b As Integer = l(i)(1)
        If i < l.Count - 1 Then
            b = l(i + 1)(0)
        Else
            Dim n As Integer = a - 1
            While n >= 0 AndAlso Char.IsWhiteSpace(sJSON(n))
                n -= 1
            End While
            If n >= 0 AndAlso sJSON(n) = ","c Then a = n
        End If
        Return sJSON.Substring(0, a) & sJSON.Substring(b)
    End Function

    ''' <summary>name:"value"</summary>
    Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return sName & ":""" & sValue & """"
    End Function

    ''' <summary>Field i (from 0) of a separated text, "" past the last field.</summary>
    Public Function getCSVField(ByVal i As Integer, ByVal sText As String, ByVal sSep As String) As String
        If sText Is Nothing OrElse i < 0 Then Return ""
        Dim a() As String = sText.Split(New String() {sSep}, StringSplitOptions.None)
        If i >= a.Length Then Return ""
        Return a(i)
    End Function

    Public Function getCSVFieldN(ByVal i As Integer, ByVal sText As String, ByVal sSep As String) As Double
        Return ToDouble(getCSVField(i, sText, sSep))
    End Function

    Public Function getCSVFieldI(ByVal i As Integer, ByVal sText As String, ByVal sSep As String) As Integer
        Return ToInt(getCSVField(i, sText, sSep))
    End Function

    ''' <summary>How many times sChar occurs in sText.</summary>
    Public Function getCharCount(ByVal sText As String, ByVal sChar As String) As Integer
        If String.IsNullOrEmpty(sText) Then Return 0
        Return (sText.Length - sText.Replace(sChar, "").Length) \ sChar.Length
    End Function
#End Region

#Region "Values and dates"
    Public Function ToDouble(ByVal s As String) As Double
        Dim d As Double
        If s IsNot Nothing AndAlso Double.TryParse(s.Trim, NumberStyles.Float, Inv, d) Then Return d
        Return 0
    End Function

    Public Function ToInt(ByVal s As String) As Integer
        Dim i As Integer
        If s IsNot Nothing AndAlso Integer.TryParse(s.Trim, NumberStyles.Integer, Inv, i) Then Return i
        Dim d As Double = ToDouble(s)
        If Math.Abs(d) > Integer.MaxValue Then Return 0
        Return CInt(d)
    End Function

    Public Function ToLong(ByVal s As String) As Long
        Dim l As Long
        If s IsNot Nothing AndAlso Long.TryParse(s.Trim, NumberStyles.Integer, Inv, l) Then Return l
        Return 0
    End Function

    ''' <summary>Reads the StandardDate forms and the machine's own date text; Date.MinValue when neither.</summary>
    Public Function ToDate(ByVal s As String) As Date
        Dim d As Date
        If s Is Nothing Then Return Date.MinValue
        If Date.TryParseExact(s.Trim, New String() {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy"}, Inv, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s, d) Then Return d
        Return Date.MinValue
    End Function

    Public Function isOdd(ByVal i As Integer) As Boolean
        Return i Mod 2 <> 0
    End Function

    ''' <summary>dd/MM/yyyy, with HH:mm:ss after it when bTime.</summary>
    Public Function StandardDate(ByVal d As Date, ByVal bTime As Boolean) As String
        If bTime Then Return d.ToString("dd/MM/yyyy HH:mm:ss", Inv)
        Return d.ToString("dd/MM/yyyy", Inv)
    End Function

    ''' <summary>A date for a URL query: yyyy-MM-ddTHH:mm:ss.</summary>
    Public Function StandardURLDate(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-ddTHH:mm:ss", Inv)
    End Function

    ''' <summary>yyyy-MMM-dd (also a folder name).</summary>
    Public Function ShortReadableDate(ByVal d As Date) As String
        Return d.ToString("yyyy-MMM-dd", Inv)
    End Function

    Public Function LongReadableDateAndTime(ByVal d As Date) As String
        Return d.ToString("yyyy-MMM-dd HH:mm:ss", Inv)
    End Function

    ''' <summary>The GGA fix quality in words.</summary>
    Public Function FixTypeDesc(ByVal iFixType As Integer) As String
        Select Case iFixType
            Case 0 : Return "No Fix"
            Case 1 : Return "GPS"
            Case 2 : Return "DGPS"
            Case 3 : Return "PPS"
            Case 4 : Return "RTK Fixed"
            Case 5 : Return "RTK Float"
            Case 6 : Return "Estimated"
            Case 7 : Return "Manual"
            Case 8 : Return "Simulated"
        End Select
        Return "Fix " & iFixType
    End Function

    ''' <summary>The form field that holds a drainage value (UpRef, MHRef, CoverLevel ...).</summary>
    Public Function GetSpecialFieldName(ByVal sName As String) As String
        Return sName
    End Function

    ''' <summary>A job name (or job file) as shown: no folder, extension or "~" suffix.</summary>
    Public Function FormatedJobName(ByVal sJob As String) As String
        Dim s As String = Path.GetFileNameWithoutExtension(sJob)
        If s.IndexOf("~"c) > 0 Then s = s.Substring(0, s.IndexOf("~"c))
        Return s
    End Function

    ''' <summary>The first line of a job file, "" when missing.</summary>
    Public Function GetJobHeaderLine(ByVal sJobFile As String) As String
        Dim l As List(Of String) = ReadAllLines(sJobFile)
        If l.Count = 0 Then Return ""
        Return l(0)
    End Function

    ''' <summary>"Finished" (.FIN beside it), "Ongoing" (.STS) or "New".</summary>
    Public Function GetJobStatus(ByVal sJobFile As String) As String
        If File.Exists(Path.ChangeExtension(sJobFile, ".FIN")) Then Return "Finished"
        If File.Exists(Path.ChangeExtension(sJobFile, ".STS")) Then Return "Ongoing"
        Return "New"
    End Function

    Public Function GetCurrentJobHeaderEntry(ByVal sKey As String) As String
        Return ExtractJSONfield(sKey, GetJobHeaderLine(pelritoDataEngine.GetCurrentJob()))
    End Function

    ''' <summary>Feature id from the device id and point number: DEVICE-PTNUM.</summary>
    Public Function mkFOID(ByVal sDevice As String, ByVal sPtNum As String) As String
        Return sDevice & "-" & sPtNum
    End Function

    ''' <summary>The 4-digit login PIN of a user of a company.</summary>
    Public Function GeneratePIN(ByVal sCompany As String, ByVal sUser As String) As String
        Dim h As Integer = 7
        For Each c As Char In sCompany & "|" & sUser
            h = (h * 31 + AscW(c)) Mod 1000003
        Next
        Return (h Mod 10000).ToString("0000")
    End Function
#End Region

#Region "Screen and device"
    Public Function isPC() As Boolean
        Return Environment.OSVersion.Platform <> PlatformID.WinCE
    End Function

    Public Function isLandscape() As Boolean
        Return Screen.PrimaryScreen.Bounds.Width > Screen.PrimaryScreen.Bounds.Height
    End Function

    ''' <summary>Menu beside the map: a PC with a landscape screen.</summary>
    Public Function isSplitView() As Boolean
        Return isPC() AndAlso isLandscape()
    End Function

    ''' <summary>A developer run (under the debugger).</summary>
    Public Function isMETesting() As Boolean
        Return Debugger.IsAttached
    End Function

    ''' <summary>The ELTAREL branding, told by the COMPANY setting.</summary>
    Public Function isELTARELMobile() As Boolean
        Return GetConfigSetting("COMPANY").ToUpper.StartsWith("ELTAREL")
    End Function

    Public Function hasKeyboard() As Boolean
        Return isPC()
    End Function

    ''' <summary>A design pixel count scaled to the screen (see PixFactor).</summary>
    Public Function pixels(ByVal dDesign As Double) As Integer
        Return CInt(dDesign * _iPixFactor)
    End Function

    Public Sub PixFactor(ByVal iFactor As Integer)
        _iPixFactor = iFactor
    End Sub

    Public Function FixedFontSize(ByVal dSize As Double) As Single
        Return CSng(dSize)
    End Function

    ''' <summary>Height (True) or width (False) of the screen area the program can use.</summary>
    Public Function GetAppArea(ByVal bHeight As Boolean) As Integer
        If bHeight Then Return Screen.PrimaryScreen.WorkingArea.Height
        Return Screen.PrimaryScreen.WorkingArea.Width
    End Function

    Public Function GetHeroColor() As Color
        If isELTARELMobile() Then Return Color.FromArgb(0, 178, 92)
        Return Color.FromArgb(200, 80, 0)
    End Function

    ''' <summary>A colour by name (Red, Blue ...); black for an unknown name.</summary>
    Public Function GetColorFromName(ByVal sName As String) As Color
        Dim c As Color = Color.FromName(sName.Trim)
        If Not c.IsKnownColor Then Return Color.Black
        Return c
    End Function

    Public Function GetAppName() As String
        Return GetType(pelritoUtils).Assembly.GetName().Name
    End Function

    Public Function GetAppVer() As String
        Return GetType(pelritoUtils).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>Battery charge in percent, 0 when unknown (no battery).</summary>
    Public Function GetBatteryStrength() As Integer
        Try
            Dim ps As PowerStatus = SystemInformation.PowerStatus
            If (ps.BatteryChargeStatus And (BatteryChargeStatus.NoSystemBattery Or BatteryChargeStatus.Unknown)) <> 0 Then Return 0
            If ps.BatteryLifePercent < 0 OrElse ps.BatteryLifePercent > 1 Then Return 0
            Return CInt(ps.BatteryLifePercent * 100)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Plays a sound of the Resources folder; nothing when it or a sound device is missing.</summary>
    Public Sub PlaySoundFile(ByVal sName As String)
        Dim sFile As String = GetMyMobileResourcesFile(sName)
        If Not File.Exists(sFile) Then Exit Sub
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Using p As New Media.SoundPlayer(sFile)
                                                  p.PlaySync()
                                              End Using
                                          Catch
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Starts a program (a .exe through mono where .NET is not the system's own) or opens a
    ''' document or address through the shell. bWait waits until it ends. A program that cannot be
    ''' started is left alone. The other two flags change nothing here.
    ''' </summary>
    Public Sub StartNewApp(ByVal sPath As String, ByVal sArgs As String, ByVal b1 As Boolean, ByVal bWait As Boolean, ByVal b3 As Boolean)
        Dim psi As New ProcessStartInfo(sPath, sArgs)
        psi.UseShellExecute = Not sPath.ToLower.EndsWith(".exe")
        If Not psi.UseShellExecute AndAlso Environment.OSVersion.Platform = PlatformID.Unix Then
            psi.FileName = "mono"
            psi.Arguments = """" & sPath.Replace("\", "/") & """ " & sArgs
        End If
        Try
            Dim p As Process = Process.Start(psi)
            If bWait AndAlso p IsNot Nothing Then p.WaitForExit()
        Catch
        End Try
    End Sub

    ''' <summary>Waits while the UI keeps handling its events.</summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        pauseForMilliSecs(CInt(dSecs * 1000))
    End Sub

    Public Sub pauseForMilliSecs(ByVal iMilliSecs As Integer)
        Dim tEnd As Date = Date.Now.AddMilliseconds(iMilliSecs)
        Do
            Application.DoEvents()
            If Date.Now >= tEnd Then Exit Do
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Asks the precision (total station) program to show itself.</summary>
    Public Sub ShowPrecisionApp()
        WriteCompleteFile(GetTempFolder() & "\Precision.instruction", "SHOWME")
    End Sub
#End Region

End Module
