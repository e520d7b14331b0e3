Imports System.IO

Public Class MainTests

    ' The login gate restarts the splash when the splash has not validated a login; with a
    ' validated login Home shows its tiles; with no company the first start opens the Settings.
    <Fact>
    Public Sub StartUpGateHomeAndFirstTimeSettings()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "LOGIN=Required")
        Dim f As frmMain = StartMain()
        Assert.True(f.IsDisposed)
        Assert.True(Started("pelritoDeviceSplash.exe"))

        pelritoUtils.WriteCompleteFile("\Temp\Validated.txt", "now")
        f = StartMain()
        Assert.False(f.IsDisposed)
        Assert.Contains("MapView", Tiles(f))
        Assert.Contains("Settings", Tiles(f))
        Assert.True(File.Exists(pelritoUtils.GetJobPath("My First Job")))
        f.Close()

        FreshConfig()
        f = StartMain()
        Assert.Equal("New Settings", f.Text)
        Assert.Contains("SaveSettings", Tiles(f))
        f.Close()
    End Sub

    ' Settings sits behind the admin password; Save writes every field to K-Config.txt.
    <Fact>
    Public Sub SettingsBehindPasswordSaveAndCancel()
        FreshConfig("COMPANY=ACME", "DEVICE=D1", "USERNAME=Ann", "ADMINPASSWORD=4321")
        Dim f As frmMain = StartMain()
        AnswerSIP("1111")
        Menu(f, "Settings")
        Assert.DoesNotContain("SaveSettings", Tiles(f))

        AnswerSIP("4321")
        Menu(f, "Settings")
        Assert.Contains("SaveSettings", Tiles(f))
        f.myDataEntry.SetNewFieldValue("USERNAME", "Bob")
        Menu(f, "SaveSettings")
        Assert.Equal("Bob", pelritoUtils.GetConfigSetting("USERNAME"))
        Assert.Equal("ACME", pelritoUtils.GetConfigSetting("COMPANY"))
        Assert.Contains("MapView", Tiles(f))

        AnswerSIP("4321")
        Menu(f, "Settings")
        f.myDataEntry.SetNewFieldValue("USERNAME", "Cy")
        Menu(f, "AbortSettings")
        Assert.Equal("Bob", pelritoUtils.GetConfigSetting("USERNAME"))
        Assert.Contains("MapView", Tiles(f))
        f.Close()
    End Sub

End Class
