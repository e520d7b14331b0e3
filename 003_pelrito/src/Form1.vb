Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Resco.SmartGrid
Imports Resco.Controls.SmartGrid

Public Class Form1

    ''' <summary>
    ''' Number of TimerExit ticks left before the form closes. It is never reset, so the form closes
    ''' on the eighth tick counted from the first time either StartMainApp or CheckForAlert enables
    ''' the timer.
    ''' </summary>
    Private _iCountDown As Integer = 8
    ''' <summary>
    ''' Set on the first call to StartMainApp so that repeated taps or a second PIN entry cannot
    ''' launch the main app twice.
    ''' </summary>
    Private _bMainAppStarted As Boolean = False

    ''' <summary>
    ''' Keeps the UI responsive while waiting. Any value under one second pumps messages just once.
    ''' Otherwise it keeps pumping until the elapsed time reaches the target, so a value of 2.5
    ''' loops until TotalSeconds is at least 2.5.
    ''' </summary>
    Public Shared Sub pauseForSecs(ByVal dSecs As Double)
        'CPU-friendly alternative to Application.DoEvents
        If dSecs < 1 Then
            Application.DoEvents()
        Else
            'remember the time right now...
            Dim tHere As Date = Date.Now
            Dim tNow As Date
            Dim tDiff As TimeSpan
            Do
                Application.DoEvents()
                tNow = Date.Now
                tDiff = tNow.Subtract(tHere)
            Loop While tDiff.TotalSeconds < dSecs
        End If
    End Sub

    Private Sub RunPostInstall()
        ' The default K-Config.txt from the install folder is copied only when none exists here,
        ' so an existing file is never overwritten.
        Dim sPath As String = pelritoUtils.GetMyDaldarixFolder & "\K-Config.txt"
        If Not System.IO.File.Exists(sPath) Then
            pelritoUtils.CopyFile(pelritoUtils.getAppPath & "\install\K-Config.txt", sPath)
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        picSplash.Dock = DockStyle.Fill
        Dim sImage As String = pelritoUtils.getAppPath & "\StartupSplash.jpg"
        ' Landscape orientation uses a separate splash image. Forms 320 pixels wide or narrower
        ' stretch the image to fit.
        If pelritoUtils.isLandscape() Then
            sImage = pelritoUtils.getAppPath & "\StartupSplashLS.jpg"
        End If
        If Me.Width <= 320 Then
            picSplash.SizeMode = PictureBoxSizeMode.StretchImage
        End If

        RunPostInstall()


        If System.IO.File.Exists(sImage) Then
            ' The image is only loaded if the file exists, so a missing splash just leaves the
            ' picture box empty.
            picSplash.Image = New Bitmap(sImage.Replace("\", "/"))
        End If
        If pelritoUtils.GetConfigSetting("LONEWORKER") = "Active" Then
            Dim sLoneWorkerBackgroundApp As String = pelritoUtils.getAppPath & "\pelritoLoneWorkerBackground.exe"
            If Not System.IO.File.Exists(sLoneWorkerBackgroundApp) Then
                MessageBox.Show("Background Worker not found")
                ' Returning here leaves TimerStart disabled, so the power-down, alert and
                ' shock-sensor checks do not run, and the labels below keep their designer text.
                Exit Sub
            Else
                pelritoUtils.StartNewApp(sLoneWorkerBackgroundApp, "", True, False, False)
            End If
        End If
        lnkCompany.Text = pelritoUtils.GetConfigSetting("COMPANY")
        ' An empty setting is shown as a placeholder starting with "<". The click handlers test
        ' for that "<" to decide whether the field may still be edited.
        If lnkCompany.Text = "" Then lnkCompany.Text = "<Company>"
        lnkDevID.Text = pelritoUtils.GetConfigSetting("DEVICE")
        If lnkDevID.Text = "" Then lnkDevID.Text = "<DeviceID>"
        lnkUser.Text = pelritoUtils.GetConfigSetting("USERNAME")
        If lnkUser.Text = "" Then lnkUser.Text = "<UserName>"

        ' Clears any validation marker left from an earlier run, so only a PIN accepted in this
        ' session recreates it.
        pelritoUtils.DeleteFile("\Temp\Validated.txt")

        txtFocus.Left = Me.Width + 10 'move the control of screen
        ' The startup checks are deferred to the first TimerStart tick so that the form finishes
        ' loading first.
        TimerStart.Enabled = True

    End Sub

    Private Sub CheckForAlert()
        Dim sActivation As String = pelritoUtils.GetMyDaldarixFolder() & "\Cache\alert.act"
        If System.IO.File.Exists(sActivation) Then
            Dim sLoneWorkerAlertApp As String = pelritoUtils.getAppPath & "\torreNia.exe"
            If System.IO.File.Exists(sLoneWorkerAlertApp) Then
                pelritoUtils.StartNewApp(sLoneWorkerAlertApp, "", False, False, False)
                ' Once the alert app is launched, the shared countdown closes this splash form.
                TimerExit.Enabled = True
            End If
        End If
    End Sub

    Private Sub StartShockSensor()
        If pelritoUtils.GetConfigSetting("FALLDETECT") <> "True" Then Return
        Dim sPath As String = pelritoUtils.getAppPath & "\pelritoShockSensor.exe"
        If Not System.IO.File.Exists(sPath) Then Return
        pelritoUtils.StartNewApp(sPath, "", True, False, False)
    End Sub

    ''' <summary>
    ''' The flag is set before the existence check. If k-mobile.exe is missing, the form still shows
    ''' the starting label and closes on the countdown, and later taps do nothing.
    ''' </summary>
    Private Sub StartMainApp()
        If _bMainAppStarted Then
            Exit Sub
        Else
            _bMainAppStarted = True
        End If
        Dim sDestID As String = pelritoUtils.getAppPath() & "\k-mobile.exe"
        If System.IO.File.Exists(sDestID) Then
            pelritoUtils.StartNewApp(sDestID, "", False, False, False)
        End If
        lnkUser.Visible = False
        lblStarting.Visible = True
        TimerExit.Enabled = True
    End Sub

    Private Sub picSplash_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSplash.MouseDown
        ' A press in the top quarter of the form, to the right of the first quarter of its width,
        ' closes the form. With a 240x320 form, that means X > 60 and Y < 80. Any other press
        ' either asks for a PIN or starts the main app, depending on the LOGIN setting.
        If (e.X > (Me.Width / 4)) AndAlso (e.Y < (Me.Height / 4)) Then
            Me.Close()
        Else
            If pelritoUtils.GetConfigSetting("LOGIN").Contains("Required") Then
                StartSipEntry("PIN", "PIN(" & Me.lnkUser.Text & ")", "")
            Else
                StartMainApp()
            End If
        End If
    End Sub

    Private Sub picSplash_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSplash.Click

    End Sub

    Private Sub TimerExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerExit.Tick
        ' Each tick decrements the counter, and the form closes once it reaches zero.
        _iCountDown -= 1
        If _iCountDown <= 0 Then
            TimerExit.Enabled = False
            Me.Close()
        End If
    End Sub

    Private Sub lnkDevID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDevID.Click
        If lnkDevID.Text.StartsWith("<") Then
            StartSipEntry("DEVID", "Device ID", "")
        End If
    End Sub

    ''' <summary>
    ''' The entry overlay is stretched to cover the whole form. Tag records which question is being
    ''' asked, so that mySIP_eSIPcomplete knows where to store the answer. PIN uses numeric entry,
    ''' device ID uses text entry, and other questions use text entry prefilled with the default
    ''' value.
    ''' </summary>
    Private Sub StartSipEntry(ByVal sQuestion As String, ByVal sPrompt As String, Optional ByVal sDefault As String = "")
        mySIP.Top = 0
        mySIP.Left = 0
        mySIP.Width = Me.Width
        mySIP.Height = Me.Height
        mySIP.Visible = True
        mySIP.BringToFront()
        mySIP.Tag = sQuestion
        If sQuestion = "PIN" Then
            mySIP.ShowNumeric(sPrompt, "", "", 4, 0, "", "")
        ElseIf sQuestion = "DEVID" Then
            mySIP.ShowText(sPrompt, "", "", 8)
        Else
            mySIP.ShowText(sPrompt, sDefault, "", 32)
        End If
    End Sub

    Private Sub lnkUser_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUser.Click
        If lnkUser.Text = lnkDevID.Text Then Exit Sub
        StartSipEntry("USER", "Change UserName", lnkUser.Text)
    End Sub

    Private Sub mySIP_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub mySIP_Click_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles mySIP.Click

    End Sub

    Private Function isPINok(ByVal sEnteredPIN As String)
        ' The expected PIN is derived from the company and user names as currently displayed. If
        ' either is unset, the placeholder text is what gets passed.
        Dim sPIN As String = pelritoUtils.GeneratePIN(lnkCompany.Text, lnkUser.Text)
        If (sEnteredPIN = sPIN) Then
            ' A timestamped file records that the PIN was accepted.
            pelritoUtils.WriteCompleteFile("\Temp\Validated.txt", pelritoUtils.StandardDate(Date.Now, True)) 'create the validation file
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The overlay is hidden whether the entry was accepted or cancelled. A wrong PIN simply closes
    ''' it without starting anything, and the user can tap again.
    ''' </summary>
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete
        If bAccepted Then
            If mySIP.Tag = "USER" Then
                'save to screen and store
                Me.lnkUser.Text = sNewValue
                pelritoUtils.SetConfigSetting("USERNAME", sNewValue)
            ElseIf mySIP.Tag = "PIN" Then
                If isPINok(sNewValue) Then
                    StartMainApp()
                End If
            ElseIf mySIP.Tag = "DEVID" Then
                'save to screen and store
                Me.lnkDevID.Text = sNewValue
                pelritoUtils.SetConfigSetting("DEVICE", sNewValue)
            ElseIf mySIP.Tag = "COMPANY" Then
                'save to screen and store
                Me.lnkCompany.Text = sNewValue
                pelritoUtils.SetConfigSetting("COMPANY", sNewValue)
            End If
        End If
        mySIP.Visible = False

    End Sub

    Private Sub lnkCompany_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCompany.Click
        ' The company name can only be entered here while it still shows the placeholder. Once
        ' set, it cannot be changed from this form.
        If lnkCompany.Text.StartsWith("<") Then
            StartSipEntry("COMPANY", "Company", "")
        End If
    End Sub

    Private Function CheckForPowerDown() As Boolean
        'Goose uses this method to shut the device down in an orderly way
        Dim sPowerdowncommand As String = pelritoUtils.GetTempFolder() & "\PowerDown.mrk"
        If System.IO.File.Exists(sPowerdowncommand) Then
            ' The marker file is deleted before the power app is launched, so each request is
            ' acted on once. Returning True tells the caller to skip the remaining startup checks.
            pelritoUtils.DeleteFile(sPowerdowncommand)
            pelritoUtils.StartNewApp(pelritoUtils.getAppPath & "\pelritoPower.exe", "", True, False, False)
            Return True
        End If
        Return False
    End Function

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' The timer is disabled first so that these checks run only once. A pending power-down
        ' takes priority over the alert and shock-sensor launches.
        TimerStart.Enabled = False
        If CheckForPowerDown() Then Exit Sub
        CheckForAlert()
        StartShockSensor()
    End Sub
End Class
