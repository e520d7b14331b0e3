Imports System.IO
Imports System.Reflection
Imports System.Linq

' Runs the programs' own forms as their users start them, in a Daldarix folder under the test
' run's HOME, answering the popups and message boxes that a user would answer.
Public Module TestHost
    Private ReadOnly _answers As New Queue(Of Integer)
    Private ReadOnly _sipAnswers As New Queue(Of String)
    Private _timer As Timer
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _started As New List(Of Form)

    ' Closes the forms an earlier test left open or closed (their timers run on); a new
    ' Daldarix folder holding the installed configuration with the given KEY=value changes.
    Public Sub FreshConfig(ParamArray settings() As String)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Union(_started).ToList()
            StopTimers(f)
            f.Dispose()
        Next
        _started.Clear()
        Dim sDal As String = pelritoUtils.GetMyDaldarixFolder()
        If Directory.Exists(sDal) Then Directory.Delete(sDal, True)
        Directory.CreateDirectory(sDal)
        For Each s As String In {"Validated.txt", "NewMessages.txt", "SyncFinished.mrk", "PowerDown.mrk"}
            File.Delete(pelritoUtils.GetTempFolder() & "\" & s)
        Next
        pelritoUtils.EnsurePostInstallationFilesInPlace()
        For Each s As String In settings
            pelritoUtils.SetConfigSetting(s.Substring(0, s.IndexOf("=")), s.Substring(s.IndexOf("=") + 1))
        Next
        _answers.Clear()
        _sipAnswers.Clear()
        Messages.Clear()
    End Sub

    Private Sub StopTimers(c As Control)
        For Each fi As FieldInfo In c.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If fi.FieldType Is GetType(Timer) AndAlso fi.GetValue(c) IsNot Nothing Then CType(fi.GetValue(c), Timer).Enabled = False
        Next
        For Each k As Control In c.Controls
            StopTimers(k)
        Next
    End Sub

    ' Shows frmMain and waits until its start-up has run (the menu is shown) or the form closed.
    Public Function StartMain() As frmMain
        Dim f As New frmMain()
        _started.Add(f)
        f.Show()
        WaitFor(Function() f.IsDisposed OrElse (f.myMenu.Visible AndAlso Not CBool(GetField(f, "_bFirstTime"))), 15)
        Pump(0.5)
        Return f
    End Function

    ' The menu command a tile, popup option or key would send.
    Public Sub Menu(f As frmMain, sCmd As String)
        Invoke(f, "myMenu_eMenuSelect", sCmd)
    End Sub

    Public Function Invoke(o As Object, sName As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).Invoke(o, args)
    End Function

    Public Function GetField(o As Object, sName As String) As Object
        Return o.GetType().GetField(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(o)
    End Function

    Public Sub SetField(o As Object, sName As String, v As Object)
        o.GetType().GetField(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).SetValue(o, v)
    End Sub

    Public Sub Pump(dSecs As Double)
        pelritoUtils.pauseForSecs(dSecs)
    End Sub

    Public Function WaitFor(test As Func(Of Boolean), dSecs As Double) As Boolean
        Dim t As Date = Date.Now
        Do Until test()
            If Date.Now.Subtract(t).TotalSeconds > dSecs Then Return False
            pelritoUtils.pauseForMilliSecs(50)
        Loop
        Return True
    End Function

    ' The commands of the tiles the menu shows.
    Public Function Tiles(f As frmMain) As List(Of String)
        Return f.myMenu.Controls.OfType(Of mButton)().Where(Function(b) b.Visible).Select(Function(b) CStr(GetField(b, "_sCmd"))).ToList()
    End Function

    ' A form file of the test's own.
    Public Sub WriteForm(sClass As String, ParamArray sLines() As String)
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetFormFilePath(sClass), String.Join(vbCrLf, sLines) & vbCrLf)
    End Sub

    ' The value shown for a field of the open data entry.
    Public Function FieldValue(f As frmMain, sField As String) As String
        Dim g As Resco.Controls.SmartGrid.SmartGrid = CType(GetField(f.myDataEntry, "_lstDataEntry"), Resco.Controls.SmartGrid.SmartGrid)
        Return g.Rows.Cast(Of Resco.Controls.SmartGrid.Row)().First(Function(r) r(1) IsNot Nothing AndAlso r(1).ToString = sField)(0).ToString.Trim
    End Function

    ' Whether the program started from the output folder is running; it is stopped.
    Public Function Started(sExe As String) As Boolean
        Dim p As Process = Process.Start("pkill", "-f " & pelritoUtils.getAppPath().Replace("\", "/") & "/" & sExe)
        p.WaitForExit()
        Return p.ExitCode = 0
    End Function

    ' The tracker stand-in on a free port of 127.0.0.1, writing its requests and answers to sLog;
    ' sURL is its address for TRACKERSERVER.
    Public Function StartTrackerServer(sLog As String, ByRef sURL As String) As Process
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TrackerServer.exe") & """ " & iPort & " """ & sLog & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(psi)
        Assert.Contains("listening", p.StandardOutput.ReadLine())
        sURL = "http://127.0.0.1:" & iPort
        Return p
    End Function

    Private ReadOnly _socats As New List(Of Process)

    ' A socat pair of pseudo-terminals <dir>/<name>A and <dir>/<name>B; returns <dir>/<name>.
    Public Function Pty(sDir As String, sName As String) As String
        Directory.CreateDirectory(sDir)
        Dim s As String = sDir & "/" & sName
        _socats.Add(Process.Start("socat", "pty,raw,echo=0,link=" & s & "A pty,raw,echo=0,link=" & s & "B"))
        WaitFor(Function() File.Exists(s & "A") And File.Exists(s & "B"), 5)
        Return s
    End Function

    Public Sub StopPtys()
        For Each p As Process In _socats
            If Not p.HasExited Then p.Kill()
            p.WaitForExit(2000)
        Next
        _socats.Clear()
    End Sub

    ' Queues what a user types into the next prompts of the data entry's QuickSIP.
    Public Sub AnswerSIP(ParamArray texts() As String)
        For Each s As String In texts
            _sipAnswers.Enqueue(s)
        Next
        Answer()
    End Sub

    ' Queues the 1-based choices for the next questions of any open mPopup; message boxes are
    ' closed and their text kept in Messages.
    Public Sub Answer(ParamArray choices() As Integer)
        For Each i As Integer In choices
            _answers.Enqueue(i)
        Next
        If _timer IsNot Nothing Then Return
        _timer = New Timer With {.Interval = 100}
        AddHandler _timer.Tick, AddressOf AnswerTick
        _timer.Start()
    End Sub

    Private Sub AnswerTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(GetField(f, "msgbox_text")))
                f.Close()
                Return
            End If
            Dim m As frmMain = TryCast(f, frmMain)
            If m IsNot Nothing AndAlso _answers.Count > 0 AndAlso CInt(GetField(m.myPopup, "_mResponce")) = -999 Then
                SetField(m.myPopup, "_mResponce", _answers.Dequeue())
            End If
            If m IsNot Nothing AndAlso _sipAnswers.Count > 0 AndAlso CStr(GetField(m.myDataEntry, "_sQuickSIPreturn")) = "PAUSE" Then
                SetField(m.myDataEntry, "_sQuickSIPreturn", _sipAnswers.Dequeue())
            End If
        Next
    End Sub
End Module
