Imports System.IO

Public Class SplashTests

    Private Shared Function ShowSplash() As Form1
        Dim f As New Form1()
        f.Show()
        Pump(0.5)
        Return f
    End Function

    Private Shared Sub Enter(f As Form1, sText As String)
        f.mySIP.txtText.Text = sText
        Invoke(f.mySIP, "DoAcceptProcess", False)
    End Sub

    ' The first start on a new machine copies the installed configuration into a new Daldarix
    ' folder; unset identity shows placeholders; a tap opens the on-screen entry and saves the value.
    <Fact>
    Public Sub IdentityEntry()
        FreshConfig()
        Directory.Delete(pelritoUtils.GetMyDaldarixFolder(), True)
        Dim sInstalled As String = pelritoUtils.ReadCompleteFile(pelritoUtils.getAppPath() & "\install\K-Config.txt")
        Dim f As Form1 = ShowSplash()
        Assert.Equal(sInstalled, pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\K-Config.txt"))
        Assert.Equal("<Company>", f.lnkCompany.Text)
        Assert.Equal("<DeviceID>", f.lnkDevID.Text)
        Assert.Equal("<UserName>", f.lnkUser.Text)
        Invoke(f, "lnkCompany_Click", f, EventArgs.Empty)
        Assert.True(f.mySIP.Visible)
        Enter(f, "ACME")
        Invoke(f, "lnkUser_Click", f, EventArgs.Empty)
        Enter(f, "Ann")
        Assert.Equal("ACME", f.lnkCompany.Text)
        Assert.Equal("ACME", pelritoUtils.GetConfigSetting("COMPANY"))
        Assert.Equal(sInstalled.Replace("COMPANY:""""", "COMPANY:""ACME""").Replace("USERNAME:""""", "USERNAME:""Ann"""),
                     pelritoUtils.ReadCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\K-Config.txt"))
        f.Close()
    End Sub

    ' With LOGIN Required a wrong PIN starts nothing; the right one validates and starts
    ' k-mobile, and the splash closes after its countdown.
    <Fact>
    Public Sub PinLoginStartsMainApp()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "LOGIN=Required")
        Dim f As Form1 = ShowSplash()
        Dim tap As New MouseEventArgs(MouseButtons.Left, 1, 5, f.Height - 5, 0)
        Invoke(f, "picSplash_MouseDown", f, tap)
        Assert.True(f.mySIP.Visible)
        Dim sPIN As String = pelritoUtils.GeneratePIN("ACME", "Ann")
        Enter(f, If(sPIN = "1234", "4321", "1234"))
        Assert.False(File.Exists("\Temp\Validated.txt"))
        Assert.False(f.TimerExit.Enabled)

        Invoke(f, "picSplash_MouseDown", f, tap)
        Enter(f, sPIN)
        Assert.True(File.Exists("\Temp\Validated.txt"))
        Assert.True(Started("k-mobile.exe"))
        Assert.True(WaitFor(Function() f.IsDisposed, 12))
    End Sub

    ' The first tick handles a power-down request and a pending alert; an active lone worker
    ' without its background program is reported.
    <Fact>
    Public Sub StartTimeChecks()
        FreshConfig("LONEWORKER=Active")
        Answer()
        Dim f As Form1 = ShowSplash()
        Assert.Contains(Messages, Function(m) m.Contains("Background Worker not found"))
        f.Close()

        FreshConfig()
        Dim sPower As String = pelritoUtils.GetTempFolder() & "\PowerDown.mrk"
        pelritoUtils.WriteCompleteFile(sPower, "REBOOT")
        f = ShowSplash()
        Assert.True(WaitFor(Function() Not File.Exists(sPower), 5))
        f.Close()

        pelritoUtils.WriteCompleteFile(pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act", "&msgId=999")
        f = ShowSplash()
        Assert.True(WaitFor(Function() f.TimerExit.Enabled, 5))
        Assert.True(Started("torreNia.exe"))
        f.Close()
    End Sub

End Class
