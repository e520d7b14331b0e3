<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverMan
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
        Me.lstOverlays = New System.Windows.Forms.ListBox()
        Me.btnGoto = New System.Windows.Forms.Button()
        Me.btnShow = New System.Windows.Forms.Button()
        Me.btnMoveUp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lstZoomLevel = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnMoveDown = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lstOverlays
        '
        Me.lstOverlays.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstOverlays.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lstOverlays.Location = New System.Drawing.Point(39, 20)
        Me.lstOverlays.Name = "lstOverlays"
        Me.lstOverlays.Size = New System.Drawing.Size(196, 211)
        Me.lstOverlays.TabIndex = 0
        '
        'btnGoto
        '
        Me.btnGoto.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnGoto.BackColor = System.Drawing.Color.Black
        Me.btnGoto.ForeColor = System.Drawing.Color.White
        Me.btnGoto.Location = New System.Drawing.Point(0, 244)
        Me.btnGoto.Name = "btnGoto"
        Me.btnGoto.Size = New System.Drawing.Size(60, 50)
        Me.btnGoto.TabIndex = 1
        Me.btnGoto.Text = "Goto"
        '
        'btnShow
        '
        Me.btnShow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnShow.BackColor = System.Drawing.Color.Black
        Me.btnShow.ForeColor = System.Drawing.Color.White
        Me.btnShow.Location = New System.Drawing.Point(60, 244)
        Me.btnShow.Name = "btnShow"
        Me.btnShow.Size = New System.Drawing.Size(60, 50)
        Me.btnShow.TabIndex = 4
        Me.btnShow.Text = "Show"
        '
        'btnMoveUp
        '
        Me.btnMoveUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMoveUp.BackColor = System.Drawing.Color.Black
        Me.btnMoveUp.ForeColor = System.Drawing.Color.White
        Me.btnMoveUp.Location = New System.Drawing.Point(120, 244)
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.Size = New System.Drawing.Size(60, 28)
        Me.btnMoveUp.TabIndex = 5
        Me.btnMoveUp.Text = "^"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.Black
        Me.btnClose.ForeColor = System.Drawing.Color.White
        Me.btnClose.Location = New System.Drawing.Point(180, 244)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(60, 50)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "X"
        '
        'lstZoomLevel
        '
        Me.lstZoomLevel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstZoomLevel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lstZoomLevel.Items.Add("10")
        Me.lstZoomLevel.Items.Add("9")
        Me.lstZoomLevel.Items.Add("8")
        Me.lstZoomLevel.Items.Add("7")
        Me.lstZoomLevel.Items.Add("6")
        Me.lstZoomLevel.Items.Add("5")
        Me.lstZoomLevel.Items.Add("4")
        Me.lstZoomLevel.Items.Add("3")
        Me.lstZoomLevel.Items.Add("2")
        Me.lstZoomLevel.Items.Add("1")
        Me.lstZoomLevel.Location = New System.Drawing.Point(6, 20)
        Me.lstZoomLevel.Name = "lstZoomLevel"
        Me.lstZoomLevel.Size = New System.Drawing.Size(28, 211)
        Me.lstZoomLevel.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(100, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 15)
        Me.Label1.Text = "Overlay"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(4, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 15)
        Me.Label2.Text = "Level"
        '
        'btnMoveDown
        '
        Me.btnMoveDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMoveDown.BackColor = System.Drawing.Color.Black
        Me.btnMoveDown.ForeColor = System.Drawing.Color.White
        Me.btnMoveDown.Location = New System.Drawing.Point(120, 269)
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.Size = New System.Drawing.Size(60, 25)
        Me.btnMoveDown.TabIndex = 9
        Me.btnMoveDown.Text = "v"
        '
        'frmOverMan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.btnMoveDown)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lstZoomLevel)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnMoveUp)
        Me.Controls.Add(Me.btnShow)
        Me.Controls.Add(Me.btnGoto)
        Me.Controls.Add(Me.lstOverlays)
        Me.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Name = "frmOverMan"
        Me.Text = "Map Manager"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstOverlays As System.Windows.Forms.ListBox
    Friend WithEvents btnGoto As System.Windows.Forms.Button
    Friend WithEvents btnShow As System.Windows.Forms.Button
    Friend WithEvents btnMoveUp As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lstZoomLevel As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnMoveDown As System.Windows.Forms.Button
End Class
