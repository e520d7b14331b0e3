<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mMapView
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
        Me.picCanvas = New System.Windows.Forms.PictureBox
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.menuPan = New System.Windows.Forms.MenuItem
        Me.menuWindow = New System.Windows.Forms.MenuItem
        Me.menuContextAcceptGeomEdit = New System.Windows.Forms.MenuItem
        Me.picZoomBar = New System.Windows.Forms.PictureBox
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.TimerCollapse = New System.Windows.Forms.Timer
        Me.panelNavigate = New System.Windows.Forms.Panel
        Me.lblNavInstruction = New System.Windows.Forms.Label
        Me.picNav = New System.Windows.Forms.PictureBox
        Me.panelLaser = New System.Windows.Forms.Panel
        Me.btnLaserSim = New System.Windows.Forms.Button
        Me.cboDist = New System.Windows.Forms.ComboBox
        Me.cboBearing = New System.Windows.Forms.ComboBox
        Me.picScaleBar = New System.Windows.Forms.PictureBox
        Me.picGPSAcc = New System.Windows.Forms.PictureBox
        Me.lblAuditMode = New System.Windows.Forms.Label
        Me.panelLaserAudit = New System.Windows.Forms.Panel
        Me.PanelBirds = New System.Windows.Forms.Panel
        Me.btnRecord = New System.Windows.Forms.Button
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.ComboBox2 = New System.Windows.Forms.ComboBox
        Me.panelAnnoOn = New System.Windows.Forms.Panel
        Me.lblAnnoOn = New System.Windows.Forms.Label
        Me.lblDynoDist = New System.Windows.Forms.Label
        Me.timerCheckWMS = New System.Windows.Forms.Timer
        Me.panelNavigate.SuspendLayout()
        Me.panelLaser.SuspendLayout()
        Me.panelLaserAudit.SuspendLayout()
        Me.PanelBirds.SuspendLayout()
        Me.panelAnnoOn.SuspendLayout()
        Me.SuspendLayout()
        '
        'picCanvas
        '
        Me.picCanvas.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picCanvas.ContextMenu = Me.ContextMenu1
        Me.picCanvas.Location = New System.Drawing.Point(16, 42)
        Me.picCanvas.Name = "picCanvas"
        Me.picCanvas.Size = New System.Drawing.Size(120, 107)
        '
        'ContextMenu1
        '
        Me.ContextMenu1.MenuItems.Add(Me.menuPan)
        Me.ContextMenu1.MenuItems.Add(Me.menuWindow)
        Me.ContextMenu1.MenuItems.Add(Me.menuContextAcceptGeomEdit)
        '
        'menuPan
        '
        Me.menuPan.Text = "Pan Zoom"
        '
        'menuWindow
        '
        Me.menuWindow.Text = "Window Zoom"
        '
        'menuContextAcceptGeomEdit
        '
        Me.menuContextAcceptGeomEdit.Text = "Accept"
        '
        'picZoomBar
        '
        Me.picZoomBar.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.picZoomBar.Location = New System.Drawing.Point(49, 11)
        Me.picZoomBar.Name = "picZoomBar"
        Me.picZoomBar.Size = New System.Drawing.Size(63, 24)
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'TimerCollapse
        '
        Me.TimerCollapse.Interval = 500
        '
        'panelNavigate
        '
        Me.panelNavigate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelNavigate.Controls.Add(Me.lblNavInstruction)
        Me.panelNavigate.Controls.Add(Me.picNav)
        Me.panelNavigate.Location = New System.Drawing.Point(253, 217)
        Me.panelNavigate.Name = "panelNavigate"
        Me.panelNavigate.Size = New System.Drawing.Size(93, 95)
        Me.panelNavigate.Visible = False
        '
        'lblNavInstruction
        '
        Me.lblNavInstruction.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNavInstruction.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblNavInstruction.Location = New System.Drawing.Point(3, 71)
        Me.lblNavInstruction.Name = "lblNavInstruction"
        Me.lblNavInstruction.Size = New System.Drawing.Size(86, 19)
        Me.lblNavInstruction.Text = "888m to go"
        Me.lblNavInstruction.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'picNav
        '
        Me.picNav.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picNav.Location = New System.Drawing.Point(12, 5)
        Me.picNav.Name = "picNav"
        Me.picNav.Size = New System.Drawing.Size(70, 63)
        '
        'panelLaser
        '
        Me.panelLaser.BackColor = System.Drawing.Color.Black
        Me.panelLaser.Controls.Add(Me.btnLaserSim)
        Me.panelLaser.Controls.Add(Me.cboDist)
        Me.panelLaser.Controls.Add(Me.cboBearing)
        Me.panelLaser.Location = New System.Drawing.Point(155, 23)
        Me.panelLaser.Name = "panelLaser"
        Me.panelLaser.Size = New System.Drawing.Size(180, 36)
        Me.panelLaser.Visible = False
        '
        'btnLaserSim
        '
        Me.btnLaserSim.BackColor = System.Drawing.Color.White
        Me.btnLaserSim.Location = New System.Drawing.Point(98, 6)
        Me.btnLaserSim.Name = "btnLaserSim"
        Me.btnLaserSim.Size = New System.Drawing.Size(36, 22)
        Me.btnLaserSim.TabIndex = 6
        Me.btnLaserSim.Text = "sim"
        '
        'cboDist
        '
        Me.cboDist.Items.Add("1")
        Me.cboDist.Items.Add("2")
        Me.cboDist.Items.Add("3")
        Me.cboDist.Items.Add("4")
        Me.cboDist.Items.Add("5")
        Me.cboDist.Items.Add("10")
        Me.cboDist.Items.Add("15")
        Me.cboDist.Items.Add("20")
        Me.cboDist.Items.Add("25")
        Me.cboDist.Location = New System.Drawing.Point(51, 6)
        Me.cboDist.Name = "cboDist"
        Me.cboDist.Size = New System.Drawing.Size(46, 22)
        Me.cboDist.TabIndex = 5
        '
        'cboBearing
        '
        Me.cboBearing.Items.Add("0")
        Me.cboBearing.Items.Add("45")
        Me.cboBearing.Items.Add("90")
        Me.cboBearing.Items.Add("135")
        Me.cboBearing.Items.Add("180")
        Me.cboBearing.Items.Add("225")
        Me.cboBearing.Items.Add("270")
        Me.cboBearing.Items.Add("315")
        Me.cboBearing.Location = New System.Drawing.Point(3, 6)
        Me.cboBearing.Name = "cboBearing"
        Me.cboBearing.Size = New System.Drawing.Size(46, 22)
        Me.cboBearing.TabIndex = 4
        '
        'picScaleBar
        '
        Me.picScaleBar.Location = New System.Drawing.Point(-2, 0)
        Me.picScaleBar.Name = "picScaleBar"
        Me.picScaleBar.Size = New System.Drawing.Size(45, 24)
        Me.picScaleBar.Visible = False
        '
        'picGPSAcc
        '
        Me.picGPSAcc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picGPSAcc.Location = New System.Drawing.Point(301, 0)
        Me.picGPSAcc.Name = "picGPSAcc"
        Me.picGPSAcc.Size = New System.Drawing.Size(45, 24)
        Me.picGPSAcc.Visible = False
        '
        'lblAuditMode
        '
        Me.lblAuditMode.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblAuditMode.ForeColor = System.Drawing.Color.White
        Me.lblAuditMode.Location = New System.Drawing.Point(2, 5)
        Me.lblAuditMode.Name = "lblAuditMode"
        Me.lblAuditMode.Size = New System.Drawing.Size(35, 16)
        Me.lblAuditMode.Text = "Audit"
        '
        'panelLaserAudit
        '
        Me.panelLaserAudit.BackColor = System.Drawing.Color.Black
        Me.panelLaserAudit.Controls.Add(Me.lblAuditMode)
        Me.panelLaserAudit.Location = New System.Drawing.Point(104, 192)
        Me.panelLaserAudit.Name = "panelLaserAudit"
        Me.panelLaserAudit.Size = New System.Drawing.Size(40, 32)
        Me.panelLaserAudit.Visible = False
        '
        'PanelBirds
        '
        Me.PanelBirds.BackColor = System.Drawing.Color.Black
        Me.PanelBirds.Controls.Add(Me.btnRecord)
        Me.PanelBirds.Controls.Add(Me.ComboBox1)
        Me.PanelBirds.Controls.Add(Me.ComboBox2)
        Me.PanelBirds.Location = New System.Drawing.Point(3, 138)
        Me.PanelBirds.Name = "PanelBirds"
        Me.PanelBirds.Size = New System.Drawing.Size(316, 56)
        Me.PanelBirds.Visible = False
        '
        'btnRecord
        '
        Me.btnRecord.BackColor = System.Drawing.Color.White
        Me.btnRecord.Location = New System.Drawing.Point(274, 6)
        Me.btnRecord.Name = "btnRecord"
        Me.btnRecord.Size = New System.Drawing.Size(36, 36)
        Me.btnRecord.TabIndex = 6
        Me.btnRecord.Text = "Rec"
        '
        'ComboBox1
        '
        Me.ComboBox1.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.ComboBox1.Items.Add("Male")
        Me.ComboBox1.Items.Add("Female")
        Me.ComboBox1.Location = New System.Drawing.Point(171, 6)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(97, 36)
        Me.ComboBox1.TabIndex = 5
        '
        'ComboBox2
        '
        Me.ComboBox2.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.ComboBox2.Items.Add("Swallow")
        Me.ComboBox2.Items.Add("Thrush")
        Me.ComboBox2.Items.Add("Redwing")
        Me.ComboBox2.Location = New System.Drawing.Point(3, 6)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(162, 36)
        Me.ComboBox2.TabIndex = 4
        '
        'panelAnnoOn
        '
        Me.panelAnnoOn.BackColor = System.Drawing.Color.Black
        Me.panelAnnoOn.Controls.Add(Me.lblAnnoOn)
        Me.panelAnnoOn.Location = New System.Drawing.Point(106, 230)
        Me.panelAnnoOn.Name = "panelAnnoOn"
        Me.panelAnnoOn.Size = New System.Drawing.Size(32, 32)
        Me.panelAnnoOn.Visible = False
        '
        'lblAnnoOn
        '
        Me.lblAnnoOn.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblAnnoOn.ForeColor = System.Drawing.Color.White
        Me.lblAnnoOn.Location = New System.Drawing.Point(2, 9)
        Me.lblAnnoOn.Name = "lblAnnoOn"
        Me.lblAnnoOn.Size = New System.Drawing.Size(27, 16)
        Me.lblAnnoOn.Text = "ABC"
        '
        'lblDynoDist
        '
        Me.lblDynoDist.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDynoDist.BackColor = System.Drawing.Color.Black
        Me.lblDynoDist.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblDynoDist.ForeColor = System.Drawing.Color.White
        Me.lblDynoDist.Location = New System.Drawing.Point(4, 281)
        Me.lblDynoDist.Name = "lblDynoDist"
        Me.lblDynoDist.Size = New System.Drawing.Size(92, 26)
        Me.lblDynoDist.Text = "<0m>"
        Me.lblDynoDist.Visible = False
        '
        'timerCheckWMS
        '
        Me.timerCheckWMS.Interval = 1000
        '
        'mMapView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.lblDynoDist)
        Me.Controls.Add(Me.picZoomBar)
        Me.Controls.Add(Me.panelAnnoOn)
        Me.Controls.Add(Me.PanelBirds)
        Me.Controls.Add(Me.picScaleBar)
        Me.Controls.Add(Me.panelLaserAudit)
        Me.Controls.Add(Me.panelNavigate)
        Me.Controls.Add(Me.picGPSAcc)
        Me.Controls.Add(Me.panelLaser)
        Me.Controls.Add(Me.picCanvas)
        Me.Name = "mMapView"
        Me.Size = New System.Drawing.Size(346, 312)
        Me.panelNavigate.ResumeLayout(False)
        Me.panelLaser.ResumeLayout(False)
        Me.panelLaserAudit.ResumeLayout(False)
        Me.PanelBirds.ResumeLayout(False)
        Me.panelAnnoOn.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picCanvas As System.Windows.Forms.PictureBox
    Friend WithEvents picZoomBar As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TimerCollapse As System.Windows.Forms.Timer
    Friend WithEvents panelNavigate As System.Windows.Forms.Panel
    Friend WithEvents picNav As System.Windows.Forms.PictureBox
    Friend WithEvents lblNavInstruction As System.Windows.Forms.Label
    Friend WithEvents panelLaser As System.Windows.Forms.Panel
    Friend WithEvents btnLaserSim As System.Windows.Forms.Button
    Friend WithEvents cboDist As System.Windows.Forms.ComboBox
    Friend WithEvents cboBearing As System.Windows.Forms.ComboBox
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents menuPan As System.Windows.Forms.MenuItem
    Friend WithEvents menuWindow As System.Windows.Forms.MenuItem
    Friend WithEvents picScaleBar As System.Windows.Forms.PictureBox
    Friend WithEvents picGPSAcc As System.Windows.Forms.PictureBox
    Friend WithEvents lblAuditMode As System.Windows.Forms.Label
    Friend WithEvents panelLaserAudit As System.Windows.Forms.Panel
    Friend WithEvents PanelBirds As System.Windows.Forms.Panel
    Friend WithEvents btnRecord As System.Windows.Forms.Button
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents panelAnnoOn As System.Windows.Forms.Panel
    Friend WithEvents lblAnnoOn As System.Windows.Forms.Label
    Friend WithEvents lblDynoDist As System.Windows.Forms.Label
    Friend WithEvents menuContextAcceptGeomEdit As System.Windows.Forms.MenuItem
    Friend WithEvents timerCheckWMS As System.Windows.Forms.Timer

End Class
