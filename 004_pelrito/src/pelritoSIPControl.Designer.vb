<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pelritoSIPControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lnkAirCam = New System.Windows.Forms.LinkLabel
        Me.chkReview = New System.Windows.Forms.CheckBox
        Me.lnkFilter = New System.Windows.Forms.LinkLabel
        Me.lblLength = New System.Windows.Forms.Label
        Me.lnkMarkup = New System.Windows.Forms.LinkLabel
        Me.lblDesc = New System.Windows.Forms.Label
        Me.txtText = New System.Windows.Forms.TextBox
        Me.gridList = New Resco.Controls.SmartGrid.SmartGrid
        Me.Column1 = New Resco.Controls.SmartGrid.Column
        Me.TimerAutoAccept = New System.Windows.Forms.Timer
        Me.picPreview = New System.Windows.Forms.PictureBox
        Me.panelCamera = New System.Windows.Forms.Panel
        Me.lblCameraStart = New System.Windows.Forms.Label
        Me.TimerNewPhoto = New System.Windows.Forms.Timer
        Me.picKeyboard = New System.Windows.Forms.PictureBox
        Me.mButtonNext = New pelrito.mButton
        Me.mButtonAccept = New pelrito.mButton
        Me.mButtonCancel = New pelrito.mButton
        Me.TimerRFIDClean = New System.Windows.Forms.Timer
        Me.panelEasyDate = New System.Windows.Forms.Panel
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.panelAnother = New System.Windows.Forms.Panel
        Me.lblAdd = New System.Windows.Forms.Label
        Me.PanelRailMilage = New System.Windows.Forms.Panel
        Me.cboRailMile7 = New System.Windows.Forms.ComboBox
        Me.cboRailMile6 = New System.Windows.Forms.ComboBox
        Me.cboRailMile5 = New System.Windows.Forms.ComboBox
        Me.cboRailMile4 = New System.Windows.Forms.ComboBox
        Me.cboRailMile3 = New System.Windows.Forms.ComboBox
        Me.cboRailMile2 = New System.Windows.Forms.ComboBox
        Me.cboRailMile1 = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.panelDel = New System.Windows.Forms.Panel
        Me.lblRemove = New System.Windows.Forms.Label
        Me.lblExtraDesc = New System.Windows.Forms.Label
        Me.TimerBarcode = New System.Windows.Forms.Timer
        Me.lnkClosePreview = New System.Windows.Forms.LinkLabel
        Me.TimerReecentPhotoRefresh = New System.Windows.Forms.Timer
        Me.lnkClear = New System.Windows.Forms.LinkLabel
        Me.Panel1.SuspendLayout()
        Me.panelCamera.SuspendLayout()
        Me.panelEasyDate.SuspendLayout()
        Me.panelAnother.SuspendLayout()
        Me.PanelRailMilage.SuspendLayout()
        Me.panelDel.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Panel1.Controls.Add(Me.lnkClear)
        Me.Panel1.Controls.Add(Me.lnkAirCam)
        Me.Panel1.Controls.Add(Me.chkReview)
        Me.Panel1.Controls.Add(Me.lnkFilter)
        Me.Panel1.Controls.Add(Me.lblLength)
        Me.Panel1.Controls.Add(Me.lnkMarkup)
        Me.Panel1.Controls.Add(Me.lblDesc)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(755, 26)
        '
        'lnkAirCam
        '
        Me.lnkAirCam.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkAirCam.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkAirCam.ForeColor = System.Drawing.Color.White
        Me.lnkAirCam.Location = New System.Drawing.Point(535, 3)
        Me.lnkAirCam.Name = "lnkAirCam"
        Me.lnkAirCam.Size = New System.Drawing.Size(65, 19)
        Me.lnkAirCam.TabIndex = 10
        Me.lnkAirCam.Text = "AirCam"
        Me.lnkAirCam.Visible = False
        '
        'chkReview
        '
        Me.chkReview.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkReview.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.chkReview.ForeColor = System.Drawing.Color.White
        Me.chkReview.Location = New System.Drawing.Point(605, 3)
        Me.chkReview.Name = "chkReview"
        Me.chkReview.Size = New System.Drawing.Size(82, 18)
        Me.chkReview.TabIndex = 7
        Me.chkReview.Text = "Review"
        Me.chkReview.Visible = False
        '
        'lnkFilter
        '
        Me.lnkFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkFilter.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkFilter.ForeColor = System.Drawing.Color.White
        Me.lnkFilter.Location = New System.Drawing.Point(706, 1)
        Me.lnkFilter.Name = "lnkFilter"
        Me.lnkFilter.Size = New System.Drawing.Size(49, 19)
        Me.lnkFilter.TabIndex = 4
        Me.lnkFilter.Text = "Filter"
        Me.lnkFilter.Visible = False
        '
        'lblLength
        '
        Me.lblLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLength.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblLength.ForeColor = System.Drawing.Color.White
        Me.lblLength.Location = New System.Drawing.Point(716, 2)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(36, 21)
        Me.lblLength.Text = "999"
        Me.lblLength.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lnkMarkup
        '
        Me.lnkMarkup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkMarkup.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkMarkup.ForeColor = System.Drawing.Color.White
        Me.lnkMarkup.Location = New System.Drawing.Point(690, 1)
        Me.lnkMarkup.Name = "lnkMarkup"
        Me.lnkMarkup.Size = New System.Drawing.Size(62, 19)
        Me.lnkMarkup.TabIndex = 2
        Me.lnkMarkup.Text = "Markup"
        Me.lnkMarkup.Visible = False
        '
        'lblDesc
        '
        Me.lblDesc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDesc.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblDesc.ForeColor = System.Drawing.Color.White
        Me.lblDesc.Location = New System.Drawing.Point(1, 1)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(723, 24)
        Me.lblDesc.Text = "Enter/Select/Take"
        '
        'txtText
        '
        Me.txtText.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.txtText.Location = New System.Drawing.Point(0, 26)
        Me.txtText.Multiline = True
        Me.txtText.Name = "txtText"
        Me.txtText.Size = New System.Drawing.Size(235, 71)
        Me.txtText.TabIndex = 18
        '
        'gridList
        '
        Me.gridList.AlternatingBackColor = System.Drawing.Color.Gainsboro
        Me.gridList.AlternatingForeColor = System.Drawing.Color.Black
        Me.gridList.BackColor = System.Drawing.Color.White
        Me.gridList.BackgroundColor = System.Drawing.Color.White
        Me.gridList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gridList.ColumnHeadersVisible = False
        Me.gridList.DoubleBuffered = False
        Me.gridList.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.gridList.ForeColor = System.Drawing.Color.Black
        Me.gridList.FullRowSelect = True
        Me.gridList.GridLines = False
        Me.gridList.HeaderBackColor = System.Drawing.Color.Black
        Me.gridList.HeaderForeColor = System.Drawing.Color.White
        Me.gridList.HeaderVistaStyle = True
        Me.gridList.Location = New System.Drawing.Point(300, 30)
        Me.gridList.Name = "gridList"
        Me.gridList.RowHeight = 32
        Me.gridList.ScrollHeight = 0
        Me.gridList.ScrollWidth = 5
        Me.gridList.SelectionBackColor = System.Drawing.Color.DarkOrange
        Me.gridList.SelectionForeColor = System.Drawing.Color.White
        Me.gridList.Size = New System.Drawing.Size(218, 247)
        Me.gridList.TabIndex = 18
        Me.gridList.TouchScrolling = True
        Me.gridList.TouchSensitivity = 20
        '
        'Column1
        '
        Me.Column1.GridLine = False
        Me.Column1.Name = ""
        '
        'TimerAutoAccept
        '
        Me.TimerAutoAccept.Interval = 500
        '
        'picPreview
        '
        Me.picPreview.BackColor = System.Drawing.Color.LightGray
        Me.picPreview.Location = New System.Drawing.Point(524, 31)
        Me.picPreview.Name = "picPreview"
        Me.picPreview.Size = New System.Drawing.Size(207, 150)
        Me.picPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'panelCamera
        '
        Me.panelCamera.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelCamera.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelCamera.Controls.Add(Me.lblCameraStart)
        Me.panelCamera.Location = New System.Drawing.Point(41, 527)
        Me.panelCamera.Name = "panelCamera"
        Me.panelCamera.Size = New System.Drawing.Size(156, 36)
        '
        'lblCameraStart
        '
        Me.lblCameraStart.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblCameraStart.ForeColor = System.Drawing.Color.White
        Me.lblCameraStart.Location = New System.Drawing.Point(11, 9)
        Me.lblCameraStart.Name = "lblCameraStart"
        Me.lblCameraStart.Size = New System.Drawing.Size(135, 21)
        Me.lblCameraStart.Text = "Activate Camera"
        '
        'TimerNewPhoto
        '
        Me.TimerNewPhoto.Interval = 500
        '
        'picKeyboard
        '
        Me.picKeyboard.Location = New System.Drawing.Point(166, 289)
        Me.picKeyboard.Name = "picKeyboard"
        Me.picKeyboard.Size = New System.Drawing.Size(240, 167)
        Me.picKeyboard.Visible = False
        '
        'mButtonNext
        '
        Me.mButtonNext.Location = New System.Drawing.Point(436, 462)
        Me.mButtonNext.Name = "mButtonNext"
        Me.mButtonNext.Size = New System.Drawing.Size(96, 68)
        Me.mButtonNext.TabIndex = 36
        '
        'mButtonAccept
        '
        Me.mButtonAccept.Location = New System.Drawing.Point(306, 462)
        Me.mButtonAccept.Name = "mButtonAccept"
        Me.mButtonAccept.Size = New System.Drawing.Size(96, 68)
        Me.mButtonAccept.TabIndex = 35
        '
        'mButtonCancel
        '
        Me.mButtonCancel.Location = New System.Drawing.Point(166, 462)
        Me.mButtonCancel.Name = "mButtonCancel"
        Me.mButtonCancel.Size = New System.Drawing.Size(96, 68)
        Me.mButtonCancel.TabIndex = 25
        '
        'TimerRFIDClean
        '
        Me.TimerRFIDClean.Interval = 1000
        '
        'panelEasyDate
        '
        Me.panelEasyDate.Controls.Add(Me.Label2)
        Me.panelEasyDate.Controls.Add(Me.Label1)
        Me.panelEasyDate.Location = New System.Drawing.Point(469, 306)
        Me.panelEasyDate.Name = "panelEasyDate"
        Me.panelEasyDate.Size = New System.Drawing.Size(237, 36)
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(161, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 21)
        Me.Label2.Text = "Next Day"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(3, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(107, 21)
        Me.Label1.Text = "Previous Day"
        '
        'panelAnother
        '
        Me.panelAnother.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelAnother.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelAnother.Controls.Add(Me.lblAdd)
        Me.panelAnother.Location = New System.Drawing.Point(408, 530)
        Me.panelAnother.Name = "panelAnother"
        Me.panelAnother.Size = New System.Drawing.Size(97, 36)
        '
        'lblAdd
        '
        Me.lblAdd.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblAdd.ForeColor = System.Drawing.Color.White
        Me.lblAdd.Location = New System.Drawing.Point(28, 9)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Size = New System.Drawing.Size(40, 21)
        Me.lblAdd.Text = "Add"
        '
        'PanelRailMilage
        '
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile7)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile6)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile5)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile4)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile3)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile2)
        Me.PanelRailMilage.Controls.Add(Me.cboRailMile1)
        Me.PanelRailMilage.Controls.Add(Me.Label5)
        Me.PanelRailMilage.Controls.Add(Me.Label4)
        Me.PanelRailMilage.Location = New System.Drawing.Point(3, 148)
        Me.PanelRailMilage.Name = "PanelRailMilage"
        Me.PanelRailMilage.Size = New System.Drawing.Size(232, 129)
        '
        'cboRailMile7
        '
        Me.cboRailMile7.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile7.Items.Add("0")
        Me.cboRailMile7.Items.Add("1")
        Me.cboRailMile7.Items.Add("2")
        Me.cboRailMile7.Items.Add("3")
        Me.cboRailMile7.Items.Add("4")
        Me.cboRailMile7.Items.Add("5")
        Me.cboRailMile7.Items.Add("6")
        Me.cboRailMile7.Items.Add("7")
        Me.cboRailMile7.Items.Add("8")
        Me.cboRailMile7.Items.Add("9")
        Me.cboRailMile7.Location = New System.Drawing.Point(177, 86)
        Me.cboRailMile7.Name = "cboRailMile7"
        Me.cboRailMile7.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile7.TabIndex = 6
        '
        'cboRailMile6
        '
        Me.cboRailMile6.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile6.Items.Add("0")
        Me.cboRailMile6.Items.Add("1")
        Me.cboRailMile6.Items.Add("2")
        Me.cboRailMile6.Items.Add("3")
        Me.cboRailMile6.Items.Add("4")
        Me.cboRailMile6.Items.Add("5")
        Me.cboRailMile6.Items.Add("6")
        Me.cboRailMile6.Items.Add("7")
        Me.cboRailMile6.Items.Add("8")
        Me.cboRailMile6.Items.Add("9")
        Me.cboRailMile6.Location = New System.Drawing.Point(119, 86)
        Me.cboRailMile6.Name = "cboRailMile6"
        Me.cboRailMile6.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile6.TabIndex = 5
        '
        'cboRailMile5
        '
        Me.cboRailMile5.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile5.Items.Add("0")
        Me.cboRailMile5.Items.Add("1")
        Me.cboRailMile5.Items.Add("2")
        Me.cboRailMile5.Items.Add("3")
        Me.cboRailMile5.Items.Add("4")
        Me.cboRailMile5.Items.Add("5")
        Me.cboRailMile5.Items.Add("6")
        Me.cboRailMile5.Items.Add("7")
        Me.cboRailMile5.Items.Add("8")
        Me.cboRailMile5.Items.Add("9")
        Me.cboRailMile5.Location = New System.Drawing.Point(61, 86)
        Me.cboRailMile5.Name = "cboRailMile5"
        Me.cboRailMile5.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile5.TabIndex = 4
        '
        'cboRailMile4
        '
        Me.cboRailMile4.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile4.Items.Add("0")
        Me.cboRailMile4.Items.Add("1")
        Me.cboRailMile4.Location = New System.Drawing.Point(3, 86)
        Me.cboRailMile4.Name = "cboRailMile4"
        Me.cboRailMile4.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile4.TabIndex = 3
        '
        'cboRailMile3
        '
        Me.cboRailMile3.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile3.Items.Add("0")
        Me.cboRailMile3.Items.Add("1")
        Me.cboRailMile3.Items.Add("2")
        Me.cboRailMile3.Items.Add("3")
        Me.cboRailMile3.Items.Add("4")
        Me.cboRailMile3.Items.Add("5")
        Me.cboRailMile3.Items.Add("6")
        Me.cboRailMile3.Items.Add("7")
        Me.cboRailMile3.Items.Add("8")
        Me.cboRailMile3.Items.Add("9")
        Me.cboRailMile3.Location = New System.Drawing.Point(119, 26)
        Me.cboRailMile3.Name = "cboRailMile3"
        Me.cboRailMile3.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile3.TabIndex = 2
        '
        'cboRailMile2
        '
        Me.cboRailMile2.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile2.Items.Add("0")
        Me.cboRailMile2.Items.Add("1")
        Me.cboRailMile2.Items.Add("2")
        Me.cboRailMile2.Items.Add("3")
        Me.cboRailMile2.Items.Add("4")
        Me.cboRailMile2.Items.Add("5")
        Me.cboRailMile2.Items.Add("6")
        Me.cboRailMile2.Items.Add("7")
        Me.cboRailMile2.Items.Add("8")
        Me.cboRailMile2.Items.Add("9")
        Me.cboRailMile2.Location = New System.Drawing.Point(61, 26)
        Me.cboRailMile2.Name = "cboRailMile2"
        Me.cboRailMile2.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile2.TabIndex = 1
        '
        'cboRailMile1
        '
        Me.cboRailMile1.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.cboRailMile1.Items.Add("0")
        Me.cboRailMile1.Items.Add("1")
        Me.cboRailMile1.Location = New System.Drawing.Point(3, 26)
        Me.cboRailMile1.Name = "cboRailMile1"
        Me.cboRailMile1.Size = New System.Drawing.Size(52, 36)
        Me.cboRailMile1.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(3, 66)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(107, 19)
        Me.Label5.Text = "Yards"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(3, 7)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(107, 21)
        Me.Label4.Text = "Miles"
        '
        'panelDel
        '
        Me.panelDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelDel.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelDel.Controls.Add(Me.lblRemove)
        Me.panelDel.Location = New System.Drawing.Point(306, 530)
        Me.panelDel.Name = "panelDel"
        Me.panelDel.Size = New System.Drawing.Size(84, 36)
        '
        'lblRemove
        '
        Me.lblRemove.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblRemove.ForeColor = System.Drawing.Color.White
        Me.lblRemove.Location = New System.Drawing.Point(8, 9)
        Me.lblRemove.Name = "lblRemove"
        Me.lblRemove.Size = New System.Drawing.Size(66, 21)
        Me.lblRemove.Text = "Remove"
        '
        'lblExtraDesc
        '
        Me.lblExtraDesc.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblExtraDesc.ForeColor = System.Drawing.Color.Red
        Me.lblExtraDesc.Location = New System.Drawing.Point(10, 289)
        Me.lblExtraDesc.Name = "lblExtraDesc"
        Me.lblExtraDesc.Size = New System.Drawing.Size(150, 39)
        Me.lblExtraDesc.Text = "Extra field desc"
        Me.lblExtraDesc.Visible = False
        '
        'TimerBarcode
        '
        Me.TimerBarcode.Interval = 1000
        '
        'lnkClosePreview
        '
        Me.lnkClosePreview.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkClosePreview.BackColor = System.Drawing.Color.DarkOrange
        Me.lnkClosePreview.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkClosePreview.ForeColor = System.Drawing.Color.White
        Me.lnkClosePreview.Location = New System.Drawing.Point(641, 224)
        Me.lnkClosePreview.Name = "lnkClosePreview"
        Me.lnkClosePreview.Size = New System.Drawing.Size(49, 20)
        Me.lnkClosePreview.TabIndex = 40
        Me.lnkClosePreview.Text = "Close"
        Me.lnkClosePreview.Visible = False
        '
        'TimerReecentPhotoRefresh
        '
        Me.TimerReecentPhotoRefresh.Interval = 500
        '
        'lnkClear
        '
        Me.lnkClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkClear.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkClear.ForeColor = System.Drawing.Color.White
        Me.lnkClear.Location = New System.Drawing.Point(657, 1)
        Me.lnkClear.Name = "lnkClear"
        Me.lnkClear.Size = New System.Drawing.Size(48, 19)
        Me.lnkClear.TabIndex = 13
        Me.lnkClear.Text = "Clear"
        Me.lnkClear.Visible = False
        '
        'pelritoSIPControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.lnkClosePreview)
        Me.Controls.Add(Me.lblExtraDesc)
        Me.Controls.Add(Me.panelDel)
        Me.Controls.Add(Me.PanelRailMilage)
        Me.Controls.Add(Me.panelAnother)
        Me.Controls.Add(Me.panelEasyDate)
        Me.Controls.Add(Me.picKeyboard)
        Me.Controls.Add(Me.mButtonNext)
        Me.Controls.Add(Me.mButtonAccept)
        Me.Controls.Add(Me.mButtonCancel)
        Me.Controls.Add(Me.panelCamera)
        Me.Controls.Add(Me.picPreview)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtText)
        Me.Controls.Add(Me.gridList)
        Me.Name = "pelritoSIPControl"
        Me.Size = New System.Drawing.Size(755, 618)
        Me.Panel1.ResumeLayout(False)
        Me.panelCamera.ResumeLayout(False)
        Me.panelEasyDate.ResumeLayout(False)
        Me.panelAnother.ResumeLayout(False)
        Me.PanelRailMilage.ResumeLayout(False)
        Me.panelDel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents txtText As System.Windows.Forms.TextBox
    Private WithEvents gridList As Resco.Controls.SmartGrid.SmartGrid
    Private WithEvents Column1 As Resco.Controls.SmartGrid.Column
    Friend WithEvents TimerAutoAccept As System.Windows.Forms.Timer
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox
    Friend WithEvents panelCamera As System.Windows.Forms.Panel
    Friend WithEvents lblCameraStart As System.Windows.Forms.Label
    Friend WithEvents TimerNewPhoto As System.Windows.Forms.Timer
    Friend WithEvents mButtonCancel As pelrito.mButton
    Friend WithEvents mButtonAccept As pelrito.mButton
    Friend WithEvents mButtonNext As pelrito.mButton
    Friend WithEvents picKeyboard As System.Windows.Forms.PictureBox
    Friend WithEvents lblLength As System.Windows.Forms.Label
    Friend WithEvents lnkMarkup As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkFilter As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerRFIDClean As System.Windows.Forms.Timer
    Friend WithEvents panelEasyDate As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents panelAnother As System.Windows.Forms.Panel
    Friend WithEvents lblAdd As System.Windows.Forms.Label
    Friend WithEvents chkReview As System.Windows.Forms.CheckBox
    Friend WithEvents PanelRailMilage As System.Windows.Forms.Panel
    Friend WithEvents cboRailMile7 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile6 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile5 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile4 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile3 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile2 As System.Windows.Forms.ComboBox
    Friend WithEvents cboRailMile1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents panelDel As System.Windows.Forms.Panel
    Friend WithEvents lblRemove As System.Windows.Forms.Label
    Friend WithEvents lblExtraDesc As System.Windows.Forms.Label
    Friend WithEvents TimerBarcode As System.Windows.Forms.Timer
    Friend WithEvents lnkAirCam As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkClosePreview As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerReecentPhotoRefresh As System.Windows.Forms.Timer
    Friend WithEvents lnkClear As System.Windows.Forms.LinkLabel

End Class
