<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.picSplash = New System.Windows.Forms.PictureBox
        Me.lblStarting = New System.Windows.Forms.Label
        Me.lnkCompany = New System.Windows.Forms.LinkLabel
        Me.TimerExit = New System.Windows.Forms.Timer
        Me.lnkDevID = New System.Windows.Forms.LinkLabel
        Me.lnkUser = New System.Windows.Forms.LinkLabel
        Me.txtFocus = New System.Windows.Forms.TextBox
        Me.mySIP = New pelrito.pelritoSIPControl
        Me.TimerStart = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'picSplash
        '
        Me.picSplash.Location = New System.Drawing.Point(12, 28)
        Me.picSplash.Name = "picSplash"
        Me.picSplash.Size = New System.Drawing.Size(197, 221)
        '
        'lblStarting
        '
        Me.lblStarting.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblStarting.Location = New System.Drawing.Point(0, 303)
        Me.lblStarting.Name = "lblStarting"
        Me.lblStarting.Size = New System.Drawing.Size(240, 18)
        Me.lblStarting.Text = "Starting K Mobile...."
        Me.lblStarting.Visible = False
        '
        'lnkCompany
        '
        Me.lnkCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lnkCompany.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lnkCompany.ForeColor = System.Drawing.Color.Gray
        Me.lnkCompany.Location = New System.Drawing.Point(3, 39)
        Me.lnkCompany.Name = "lnkCompany"
        Me.lnkCompany.Size = New System.Drawing.Size(171, 26)
        Me.lnkCompany.TabIndex = 2
        Me.lnkCompany.Text = "<Company>"
        '
        'TimerExit
        '
        Me.TimerExit.Interval = 1000
        '
        'lnkDevID
        '
        Me.lnkDevID.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lnkDevID.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lnkDevID.ForeColor = System.Drawing.Color.Gray
        Me.lnkDevID.Location = New System.Drawing.Point(4, 16)
        Me.lnkDevID.Name = "lnkDevID"
        Me.lnkDevID.Size = New System.Drawing.Size(134, 26)
        Me.lnkDevID.TabIndex = 3
        Me.lnkDevID.Text = "<DeviceID>"
        '
        'lnkUser
        '
        Me.lnkUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lnkUser.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lnkUser.ForeColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkUser.Location = New System.Drawing.Point(4, 289)
        Me.lnkUser.Name = "lnkUser"
        Me.lnkUser.Size = New System.Drawing.Size(232, 32)
        Me.lnkUser.TabIndex = 4
        Me.lnkUser.Text = "<User>"
        '
        'txtFocus
        '
        Me.txtFocus.Location = New System.Drawing.Point(31, 67)
        Me.txtFocus.Name = "txtFocus"
        Me.txtFocus.Size = New System.Drawing.Size(15, 21)
        Me.txtFocus.TabIndex = 0
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(44, 111)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(114, 101)
        Me.mySIP.TabIndex = 8
        Me.mySIP.Visible = False
        '
        'TimerStart
        '
        Me.TimerStart.Interval = 1000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.txtFocus)
        Me.Controls.Add(Me.lnkUser)
        Me.Controls.Add(Me.lnkDevID)
        Me.Controls.Add(Me.lnkCompany)
        Me.Controls.Add(Me.lblStarting)
        Me.Controls.Add(Me.picSplash)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "Form1"
        Me.Text = "Device Startup"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picSplash As System.Windows.Forms.PictureBox
    Friend WithEvents lblStarting As System.Windows.Forms.Label
    Friend WithEvents lnkCompany As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerExit As System.Windows.Forms.Timer
    Friend WithEvents lnkDevID As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkUser As System.Windows.Forms.LinkLabel
    Friend WithEvents txtFocus As System.Windows.Forms.TextBox
    Friend WithEvents mySIP As pelrito.pelritoSIPControl
    Friend WithEvents TimerStart As System.Windows.Forms.Timer

End Class
