Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.panelLogin = New System.Windows.Forms.Panel
        Me.Label4 = New System.Windows.Forms.Label
        Me.lnkCompany = New System.Windows.Forms.LinkLabel
        Me.Label3 = New System.Windows.Forms.Label
        Me.lnkPin = New System.Windows.Forms.LinkLabel
        Me.Label2 = New System.Windows.Forms.Label
        Me.lnkName = New System.Windows.Forms.LinkLabel
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.picAlert = New System.Windows.Forms.PictureBox
        Me.lblWait = New System.Windows.Forms.Label
        Me.pictureBackground = New System.Windows.Forms.PictureBox
        Me.panelLock = New System.Windows.Forms.Panel
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblPopUp = New System.Windows.Forms.Label
        Me.TimerRemovePopup = New System.Windows.Forms.Timer
        Me.PanelXYZ = New System.Windows.Forms.Panel
        Me.btnCopy = New System.Windows.Forms.Button
        Me.LblZ = New System.Windows.Forms.Label
        Me.LblY = New System.Windows.Forms.Label
        Me.lblX = New System.Windows.Forms.Label
        Me.timerPDFopened = New System.Windows.Forms.Timer
        Me.PanelPPcapture = New System.Windows.Forms.Panel
        Me.lblPPTimeRemain = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.panelAveraging = New System.Windows.Forms.Panel
        Me.Label13 = New System.Windows.Forms.Label
        Me.lblAvSpread = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.lblAvTargetAcc = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.lblAvAcc = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.btnAveragingCancel = New System.Windows.Forms.Button
        Me.lblAvCount = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.panelBigXYZ = New System.Windows.Forms.Panel
        Me.lblBigAcc = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.btnCloseBig = New System.Windows.Forms.Button
        Me.lblBigFix = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.lblBigAh = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.btnReconnect = New System.Windows.Forms.Button
        Me.lblBigN = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.lblBigE = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.lblBigZ = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.NMEA = New pelrito.NmeaGPS
        Me.mDriveLines = New pelrito.mDriveLines
        Me.myJobManager = New pelrito.mJobManager
        Me.myMenu = New pelrito.mMenu
        Me.myMapView = New pelrito.mMapView
        Me.myPopup = New pelrito.mPopup
        Me.myDataEntry = New pelrito.mDataEntry
        Me.myDataView = New pelrito.mDataView
        Me.panelLogin.SuspendLayout()
        Me.panelLock.SuspendLayout()
        Me.PanelXYZ.SuspendLayout()
        Me.PanelPPcapture.SuspendLayout()
        Me.panelAveraging.SuspendLayout()
        Me.panelBigXYZ.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'panelLogin
        '
        Me.panelLogin.BackColor = System.Drawing.Color.White
        Me.panelLogin.Controls.Add(Me.Label4)
        Me.panelLogin.Controls.Add(Me.lnkCompany)
        Me.panelLogin.Controls.Add(Me.Label3)
        Me.panelLogin.Controls.Add(Me.lnkPin)
        Me.panelLogin.Controls.Add(Me.Label2)
        Me.panelLogin.Controls.Add(Me.lnkName)
        Me.panelLogin.Controls.Add(Me.Label1)
        Me.panelLogin.Location = New System.Drawing.Point(42, 133)
        Me.panelLogin.Name = "panelLogin"
        Me.panelLogin.Size = New System.Drawing.Size(212, 265)
        Me.panelLogin.Visible = False
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.Location = New System.Drawing.Point(16, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(173, 34)
        Me.Label4.Text = "Device Locked"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lnkCompany
        '
        Me.lnkCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkCompany.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lnkCompany.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkCompany.Location = New System.Drawing.Point(9, 149)
        Me.lnkCompany.Name = "lnkCompany"
        Me.lnkCompany.Size = New System.Drawing.Size(197, 26)
        Me.lnkCompany.TabIndex = 7
        Me.lnkCompany.Text = "Demo Company"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.Location = New System.Drawing.Point(5, 134)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(78, 14)
        Me.Label3.Text = "Company"
        '
        'lnkPin
        '
        Me.lnkPin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkPin.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lnkPin.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkPin.Location = New System.Drawing.Point(14, 231)
        Me.lnkPin.Name = "lnkPin"
        Me.lnkPin.Size = New System.Drawing.Size(80, 30)
        Me.lnkPin.TabIndex = 3
        Me.lnkPin.Text = "****"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.Location = New System.Drawing.Point(5, 215)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 14)
        Me.Label2.Text = "Pin Number"
        '
        'lnkName
        '
        Me.lnkName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkName.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lnkName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkName.Location = New System.Drawing.Point(12, 189)
        Me.lnkName.Name = "lnkName"
        Me.lnkName.Size = New System.Drawing.Size(197, 26)
        Me.lnkName.TabIndex = 1
        Me.lnkName.Text = "Demo.User"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(5, 175)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 14)
        Me.Label1.Text = "User Name"
        '
        'Button1
        '
        Me.Button1.ForeColor = System.Drawing.Color.Yellow
        Me.Button1.Location = New System.Drawing.Point(3, 3)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(63, 31)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "Button1"
        '
        'picAlert
        '
        Me.picAlert.BackColor = System.Drawing.Color.Black
        Me.picAlert.Image = CType(resources.GetObject("picAlert.Image"), System.Drawing.Image)
        Me.picAlert.Location = New System.Drawing.Point(770, 3)
        Me.picAlert.Name = "picAlert"
        Me.picAlert.Size = New System.Drawing.Size(64, 64)
        Me.picAlert.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picAlert.Visible = False
        '
        'lblWait
        '
        Me.lblWait.BackColor = System.Drawing.Color.Black
        Me.lblWait.ForeColor = System.Drawing.Color.White
        Me.lblWait.Location = New System.Drawing.Point(3, 499)
        Me.lblWait.Name = "lblWait"
        Me.lblWait.Size = New System.Drawing.Size(176, 23)
        Me.lblWait.Text = "Reloading current job..."
        Me.lblWait.Visible = False
        '
        'pictureBackground
        '
        Me.pictureBackground.Location = New System.Drawing.Point(698, 402)
        Me.pictureBackground.Name = "pictureBackground"
        Me.pictureBackground.Size = New System.Drawing.Size(117, 97)
        '
        'panelLock
        '
        Me.panelLock.BackColor = System.Drawing.Color.Black
        Me.panelLock.Controls.Add(Me.Label6)
        Me.panelLock.Controls.Add(Me.Label5)
        Me.panelLock.Location = New System.Drawing.Point(674, 290)
        Me.panelLock.Name = "panelLock"
        Me.panelLock.Size = New System.Drawing.Size(142, 72)
        Me.panelLock.Visible = False
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Location = New System.Drawing.Point(2, 33)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(138, 18)
        Me.Label6.Text = "Screen Locked"
        '
        'Label5
        '
        Me.Label5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(3, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(138, 18)
        Me.Label5.Text = "Double tap to release"
        '
        'lblPopUp
        '
        Me.lblPopUp.BackColor = System.Drawing.Color.Black
        Me.lblPopUp.ForeColor = System.Drawing.Color.White
        Me.lblPopUp.Location = New System.Drawing.Point(321, 499)
        Me.lblPopUp.Name = "lblPopUp"
        Me.lblPopUp.Size = New System.Drawing.Size(176, 16)
        Me.lblPopUp.Text = "popup msg"
        Me.lblPopUp.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblPopUp.Visible = False
        '
        'TimerRemovePopup
        '
        Me.TimerRemovePopup.Interval = 3000
        '
        'PanelXYZ
        '
        Me.PanelXYZ.BackColor = System.Drawing.Color.Black
        Me.PanelXYZ.Controls.Add(Me.btnCopy)
        Me.PanelXYZ.Controls.Add(Me.LblZ)
        Me.PanelXYZ.Controls.Add(Me.LblY)
        Me.PanelXYZ.Controls.Add(Me.lblX)
        Me.PanelXYZ.Location = New System.Drawing.Point(534, 404)
        Me.PanelXYZ.Name = "PanelXYZ"
        Me.PanelXYZ.Size = New System.Drawing.Size(142, 111)
        Me.PanelXYZ.Visible = False
        '
        'btnCopy
        '
        Me.btnCopy.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnCopy.ForeColor = System.Drawing.Color.White
        Me.btnCopy.Location = New System.Drawing.Point(7, 69)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(124, 39)
        Me.btnCopy.TabIndex = 3
        Me.btnCopy.Text = "Copy"
        '
        'LblZ
        '
        Me.LblZ.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblZ.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.LblZ.ForeColor = System.Drawing.Color.White
        Me.LblZ.Location = New System.Drawing.Point(4, 47)
        Me.LblZ.Name = "LblZ"
        Me.LblZ.Size = New System.Drawing.Size(138, 18)
        Me.LblZ.Text = "Z:"
        '
        'LblY
        '
        Me.LblY.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblY.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.LblY.ForeColor = System.Drawing.Color.White
        Me.LblY.Location = New System.Drawing.Point(4, 29)
        Me.LblY.Name = "LblY"
        Me.LblY.Size = New System.Drawing.Size(138, 18)
        Me.LblY.Text = "Y:"
        '
        'lblX
        '
        Me.lblX.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblX.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblX.ForeColor = System.Drawing.Color.White
        Me.lblX.Location = New System.Drawing.Point(4, 11)
        Me.lblX.Name = "lblX"
        Me.lblX.Size = New System.Drawing.Size(138, 18)
        Me.lblX.Text = "X:"
        '
        'timerPDFopened
        '
        Me.timerPDFopened.Interval = 1000
        '
        'PanelPPcapture
        '
        Me.PanelPPcapture.BackColor = System.Drawing.Color.Black
        Me.PanelPPcapture.Controls.Add(Me.lblPPTimeRemain)
        Me.PanelPPcapture.Controls.Add(Me.Label7)
        Me.PanelPPcapture.Controls.Add(Me.Label8)
        Me.PanelPPcapture.Location = New System.Drawing.Point(331, 233)
        Me.PanelPPcapture.Name = "PanelPPcapture"
        Me.PanelPPcapture.Size = New System.Drawing.Size(115, 64)
        Me.PanelPPcapture.Visible = False
        '
        'lblPPTimeRemain
        '
        Me.lblPPTimeRemain.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblPPTimeRemain.ForeColor = System.Drawing.Color.White
        Me.lblPPTimeRemain.Location = New System.Drawing.Point(50, 21)
        Me.lblPPTimeRemain.Name = "lblPPTimeRemain"
        Me.lblPPTimeRemain.Size = New System.Drawing.Size(25, 20)
        Me.lblPPTimeRemain.Text = "5"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(6, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(109, 18)
        Me.Label7.Text = "CAPTURING GPS "
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label8.ForeColor = System.Drawing.Color.White
        Me.Label8.Location = New System.Drawing.Point(5, 46)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(161, 18)
        Me.Label8.Text = "Please Stand Still"
        '
        'panelAveraging
        '
        Me.panelAveraging.BackColor = System.Drawing.Color.Black
        Me.panelAveraging.Controls.Add(Me.Label13)
        Me.panelAveraging.Controls.Add(Me.lblAvSpread)
        Me.panelAveraging.Controls.Add(Me.Label14)
        Me.panelAveraging.Controls.Add(Me.lblAvTargetAcc)
        Me.panelAveraging.Controls.Add(Me.Label12)
        Me.panelAveraging.Controls.Add(Me.lblAvAcc)
        Me.panelAveraging.Controls.Add(Me.Label9)
        Me.panelAveraging.Controls.Add(Me.btnAveragingCancel)
        Me.panelAveraging.Controls.Add(Me.lblAvCount)
        Me.panelAveraging.Controls.Add(Me.Label10)
        Me.panelAveraging.Controls.Add(Me.Label11)
        Me.panelAveraging.Location = New System.Drawing.Point(516, 225)
        Me.panelAveraging.Name = "panelAveraging"
        Me.panelAveraging.Size = New System.Drawing.Size(190, 195)
        Me.panelAveraging.Visible = False
        '
        'Label13
        '
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Location = New System.Drawing.Point(7, 45)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(109, 18)
        Me.Label13.Text = "Location Spread"
        '
        'lblAvSpread
        '
        Me.lblAvSpread.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAvSpread.ForeColor = System.Drawing.Color.White
        Me.lblAvSpread.Location = New System.Drawing.Point(133, 43)
        Me.lblAvSpread.Name = "lblAvSpread"
        Me.lblAvSpread.Size = New System.Drawing.Size(51, 20)
        Me.lblAvSpread.Text = "99cm"
        '
        'Label14
        '
        Me.Label14.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label14.ForeColor = System.Drawing.Color.White
        Me.Label14.Location = New System.Drawing.Point(8, 65)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(104, 18)
        Me.Label14.Text = "Target Accuracy"
        '
        'lblAvTargetAcc
        '
        Me.lblAvTargetAcc.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAvTargetAcc.ForeColor = System.Drawing.Color.White
        Me.lblAvTargetAcc.Location = New System.Drawing.Point(134, 63)
        Me.lblAvTargetAcc.Name = "lblAvTargetAcc"
        Me.lblAvTargetAcc.Size = New System.Drawing.Size(50, 20)
        Me.lblAvTargetAcc.Text = "99cm"
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label12.ForeColor = System.Drawing.Color.White
        Me.Label12.Location = New System.Drawing.Point(8, 25)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(109, 18)
        Me.Label12.Text = "Current Accuracy"
        '
        'lblAvAcc
        '
        Me.lblAvAcc.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAvAcc.ForeColor = System.Drawing.Color.White
        Me.lblAvAcc.Location = New System.Drawing.Point(134, 23)
        Me.lblAvAcc.Name = "lblAvAcc"
        Me.lblAvAcc.Size = New System.Drawing.Size(51, 20)
        Me.lblAvAcc.Text = "99cm"
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label9.ForeColor = System.Drawing.Color.White
        Me.Label9.Location = New System.Drawing.Point(8, 84)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(50, 18)
        Me.Label9.Text = "Count"
        '
        'btnAveragingCancel
        '
        Me.btnAveragingCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnAveragingCancel.ForeColor = System.Drawing.Color.White
        Me.btnAveragingCancel.Location = New System.Drawing.Point(33, 143)
        Me.btnAveragingCancel.Name = "btnAveragingCancel"
        Me.btnAveragingCancel.Size = New System.Drawing.Size(124, 39)
        Me.btnAveragingCancel.TabIndex = 4
        Me.btnAveragingCancel.Text = "Cancel"
        '
        'lblAvCount
        '
        Me.lblAvCount.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblAvCount.ForeColor = System.Drawing.Color.White
        Me.lblAvCount.Location = New System.Drawing.Point(134, 82)
        Me.lblAvCount.Name = "lblAvCount"
        Me.lblAvCount.Size = New System.Drawing.Size(35, 20)
        Me.lblAvCount.Text = "5/5"
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label10.ForeColor = System.Drawing.Color.White
        Me.Label10.Location = New System.Drawing.Point(43, 2)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(109, 18)
        Me.Label10.Text = "CAPTURING GPS "
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label11.ForeColor = System.Drawing.Color.White
        Me.Label11.Location = New System.Drawing.Point(30, 117)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(144, 18)
        Me.Label11.Text = "PLEASE STAND STILL"
        '
        'panelBigXYZ
        '
        Me.panelBigXYZ.BackColor = System.Drawing.Color.Black
        Me.panelBigXYZ.Controls.Add(Me.lblBigAcc)
        Me.panelBigXYZ.Controls.Add(Me.Label18)
        Me.panelBigXYZ.Controls.Add(Me.btnCloseBig)
        Me.panelBigXYZ.Controls.Add(Me.lblBigFix)
        Me.panelBigXYZ.Controls.Add(Me.Label23)
        Me.panelBigXYZ.Controls.Add(Me.lblBigAh)
        Me.panelBigXYZ.Controls.Add(Me.Label21)
        Me.panelBigXYZ.Controls.Add(Me.btnReconnect)
        Me.panelBigXYZ.Controls.Add(Me.lblBigN)
        Me.panelBigXYZ.Controls.Add(Me.Label19)
        Me.panelBigXYZ.Controls.Add(Me.lblBigE)
        Me.panelBigXYZ.Controls.Add(Me.Label15)
        Me.panelBigXYZ.Controls.Add(Me.lblBigZ)
        Me.panelBigXYZ.Controls.Add(Me.Label16)
        Me.panelBigXYZ.Location = New System.Drawing.Point(350, 33)
        Me.panelBigXYZ.Name = "panelBigXYZ"
        Me.panelBigXYZ.Size = New System.Drawing.Size(293, 255)
        Me.panelBigXYZ.Visible = False
        '
        'lblBigAcc
        '
        Me.lblBigAcc.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigAcc.ForeColor = System.Drawing.Color.White
        Me.lblBigAcc.Location = New System.Drawing.Point(84, 155)
        Me.lblBigAcc.Name = "lblBigAcc"
        Me.lblBigAcc.Size = New System.Drawing.Size(63, 18)
        Me.lblBigAcc.Text = "1.123"
        '
        'Label18
        '
        Me.Label18.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label18.ForeColor = System.Drawing.Color.White
        Me.Label18.Location = New System.Drawing.Point(6, 155)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(72, 18)
        Me.Label18.Text = "Accuracy"
        '
        'btnCloseBig
        '
        Me.btnCloseBig.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCloseBig.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnCloseBig.ForeColor = System.Drawing.Color.White
        Me.btnCloseBig.Location = New System.Drawing.Point(258, 4)
        Me.btnCloseBig.Name = "btnCloseBig"
        Me.btnCloseBig.Size = New System.Drawing.Size(31, 39)
        Me.btnCloseBig.TabIndex = 19
        Me.btnCloseBig.Text = "X"
        '
        'lblBigFix
        '
        Me.lblBigFix.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblBigFix.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigFix.ForeColor = System.Drawing.Color.White
        Me.lblBigFix.Location = New System.Drawing.Point(173, 209)
        Me.lblBigFix.Name = "lblBigFix"
        Me.lblBigFix.Size = New System.Drawing.Size(109, 18)
        Me.lblBigFix.Text = "None"
        '
        'Label23
        '
        Me.Label23.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label23.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label23.ForeColor = System.Drawing.Color.White
        Me.Label23.Location = New System.Drawing.Point(146, 209)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(29, 18)
        Me.Label23.Text = "Fix"
        '
        'lblBigAh
        '
        Me.lblBigAh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblBigAh.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigAh.ForeColor = System.Drawing.Color.White
        Me.lblBigAh.Location = New System.Drawing.Point(173, 230)
        Me.lblBigAh.Name = "lblBigAh"
        Me.lblBigAh.Size = New System.Drawing.Size(109, 18)
        Me.lblBigAh.Text = "1.000"
        '
        'Label21
        '
        Me.Label21.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label21.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label21.ForeColor = System.Drawing.Color.White
        Me.Label21.Location = New System.Drawing.Point(146, 230)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(29, 18)
        Me.Label21.Text = "Ah"
        '
        'btnReconnect
        '
        Me.btnReconnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnReconnect.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btnReconnect.ForeColor = System.Drawing.Color.White
        Me.btnReconnect.Location = New System.Drawing.Point(6, 209)
        Me.btnReconnect.Name = "btnReconnect"
        Me.btnReconnect.Size = New System.Drawing.Size(124, 39)
        Me.btnReconnect.TabIndex = 10
        Me.btnReconnect.Text = "Reconnect VRS"
        '
        'lblBigN
        '
        Me.lblBigN.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigN.ForeColor = System.Drawing.Color.White
        Me.lblBigN.Location = New System.Drawing.Point(84, 62)
        Me.lblBigN.Name = "lblBigN"
        Me.lblBigN.Size = New System.Drawing.Size(109, 18)
        Me.lblBigN.Text = "222222.222"
        '
        'Label19
        '
        Me.Label19.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label19.ForeColor = System.Drawing.Color.White
        Me.Label19.Location = New System.Drawing.Point(6, 62)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(72, 18)
        Me.Label19.Text = "Northing"
        '
        'lblBigE
        '
        Me.lblBigE.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigE.ForeColor = System.Drawing.Color.White
        Me.lblBigE.Location = New System.Drawing.Point(84, 21)
        Me.lblBigE.Name = "lblBigE"
        Me.lblBigE.Size = New System.Drawing.Size(109, 18)
        Me.lblBigE.Text = "111111.111"
        '
        'Label15
        '
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label15.ForeColor = System.Drawing.Color.White
        Me.Label15.Location = New System.Drawing.Point(6, 103)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(72, 18)
        Me.Label15.Text = "Level"
        '
        'lblBigZ
        '
        Me.lblBigZ.Font = New System.Drawing.Font("Tahoma", 24.0!, System.Drawing.FontStyle.Regular)
        Me.lblBigZ.ForeColor = System.Drawing.Color.White
        Me.lblBigZ.Location = New System.Drawing.Point(84, 100)
        Me.lblBigZ.Name = "lblBigZ"
        Me.lblBigZ.Size = New System.Drawing.Size(140, 46)
        Me.lblBigZ.Text = "99.999"
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Label16.ForeColor = System.Drawing.Color.White
        Me.Label16.Location = New System.Drawing.Point(6, 21)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(72, 18)
        Me.Label16.Text = "Easting"
        '
        'NMEA
        '
        Me.NMEA.Location = New System.Drawing.Point(14, 404)
        Me.NMEA.Name = "NMEA"
        Me.NMEA.Size = New System.Drawing.Size(263, 71)
        Me.NMEA.TabIndex = 9
        Me.NMEA.Visible = False
        '
        'mDriveLines
        '
        Me.mDriveLines.Location = New System.Drawing.Point(356, 361)
        Me.mDriveLines.Name = "mDriveLines"
        Me.mDriveLines.Size = New System.Drawing.Size(123, 112)
        Me.mDriveLines.TabIndex = 12
        Me.mDriveLines.Visible = False
        '
        'myJobManager
        '
        Me.myJobManager.Location = New System.Drawing.Point(684, 14)
        Me.myJobManager.Name = "myJobManager"
        Me.myJobManager.Size = New System.Drawing.Size(132, 217)
        Me.myJobManager.TabIndex = 6
        Me.myJobManager.Visible = False
        '
        'myMenu
        '
        Me.myMenu.BackColor = System.Drawing.Color.Black
        Me.myMenu.Location = New System.Drawing.Point(0, 0)
        Me.myMenu.Name = "myMenu"
        Me.myMenu.Size = New System.Drawing.Size(295, 522)
        Me.myMenu.TabIndex = 0
        '
        'myMapView
        '
        Me.myMapView.Location = New System.Drawing.Point(503, 251)
        Me.myMapView.Name = "myMapView"
        Me.myMapView.Size = New System.Drawing.Size(163, 169)
        Me.myMapView.TabIndex = 4
        Me.myMapView.Visible = False
        '
        'myPopup
        '
        Me.myPopup.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.myPopup.ForeColor = System.Drawing.Color.White
        Me.myPopup.Location = New System.Drawing.Point(331, 251)
        Me.myPopup.Name = "myPopup"
        Me.myPopup.Size = New System.Drawing.Size(166, 177)
        Me.myPopup.TabIndex = 3
        Me.myPopup.Visible = False
        '
        'myDataEntry
        '
        Me.myDataEntry.Location = New System.Drawing.Point(503, 0)
        Me.myDataEntry.Name = "myDataEntry"
        Me.myDataEntry.Size = New System.Drawing.Size(163, 219)
        Me.myDataEntry.TabIndex = 2
        Me.myDataEntry.Visible = False
        '
        'myDataView
        '
        Me.myDataView.Location = New System.Drawing.Point(321, 0)
        Me.myDataView.Name = "myDataView"
        Me.myDataView.Size = New System.Drawing.Size(176, 245)
        Me.myDataView.TabIndex = 1
        Me.myDataView.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(837, 538)
        Me.ControlBox = False
        Me.Controls.Add(Me.mDriveLines)
        Me.Controls.Add(Me.panelBigXYZ)
        Me.Controls.Add(Me.panelAveraging)
        Me.Controls.Add(Me.PanelPPcapture)
        Me.Controls.Add(Me.PanelXYZ)
        Me.Controls.Add(Me.lblPopUp)
        Me.Controls.Add(Me.panelLock)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblWait)
        Me.Controls.Add(Me.picAlert)
        Me.Controls.Add(Me.NMEA)
        Me.Controls.Add(Me.panelLogin)
        Me.Controls.Add(Me.myJobManager)
        Me.Controls.Add(Me.myMenu)
        Me.Controls.Add(Me.myMapView)
        Me.Controls.Add(Me.myPopup)
        Me.Controls.Add(Me.myDataEntry)
        Me.Controls.Add(Me.myDataView)
        Me.Controls.Add(Me.pictureBackground)
        Me.KeyPreview = True
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "K-Mobile"
        Me.panelLogin.ResumeLayout(False)
        Me.panelLock.ResumeLayout(False)
        Me.PanelXYZ.ResumeLayout(False)
        Me.PanelPPcapture.ResumeLayout(False)
        Me.panelAveraging.ResumeLayout(False)
        Me.panelBigXYZ.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
