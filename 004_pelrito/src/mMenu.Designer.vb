<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mMenu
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
        Me.TimerClear = New System.Windows.Forms.Timer
        Me.pictureBackground = New System.Windows.Forms.PictureBox
        Me.lstFeatures = New System.Windows.Forms.ListBox
        Me.lstRunningFeatures = New System.Windows.Forms.ListBox
        Me.btnQuickClose = New System.Windows.Forms.Button
        Me.mButton11 = New pelrito.mButton
        Me.mButton12 = New pelrito.mButton
        Me.mButton13 = New pelrito.mButton
        Me.mButton14 = New pelrito.mButton
        Me.mButton15 = New pelrito.mButton
        Me.mButton10 = New pelrito.mButton
        Me.mButton9 = New pelrito.mButton
        Me.mButton8 = New pelrito.mButton
        Me.mButton7 = New pelrito.mButton
        Me.mButton6 = New pelrito.mButton
        Me.mButton5 = New pelrito.mButton
        Me.mButton4 = New pelrito.mButton
        Me.mButton3 = New pelrito.mButton
        Me.mButton2 = New pelrito.mButton
        Me.mButton1 = New pelrito.mButton
        Me.SuspendLayout()
        '
        'TimerClear
        '
        Me.TimerClear.Interval = 10
        '
        'pictureBackground
        '
        Me.pictureBackground.Location = New System.Drawing.Point(82, 243)
        Me.pictureBackground.Name = "pictureBackground"
        Me.pictureBackground.Size = New System.Drawing.Size(117, 97)
        '
        'lstFeatures
        '
        Me.lstFeatures.BackColor = System.Drawing.Color.Black
        Me.lstFeatures.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Regular)
        Me.lstFeatures.ForeColor = System.Drawing.Color.DarkOrange
        Me.lstFeatures.Location = New System.Drawing.Point(82, 346)
        Me.lstFeatures.Name = "lstFeatures"
        Me.lstFeatures.Size = New System.Drawing.Size(136, 31)
        Me.lstFeatures.TabIndex = 15
        Me.lstFeatures.Visible = False
        '
        'lstRunningFeatures
        '
        Me.lstRunningFeatures.BackColor = System.Drawing.Color.Black
        Me.lstRunningFeatures.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lstRunningFeatures.ForeColor = System.Drawing.Color.DarkOrange
        Me.lstRunningFeatures.Location = New System.Drawing.Point(82, 383)
        Me.lstRunningFeatures.Name = "lstRunningFeatures"
        Me.lstRunningFeatures.Size = New System.Drawing.Size(136, 18)
        Me.lstRunningFeatures.TabIndex = 17
        Me.lstRunningFeatures.Visible = False
        '
        'btnQuickClose
        '
        Me.btnQuickClose.BackColor = System.Drawing.Color.DarkOrange
        Me.btnQuickClose.ForeColor = System.Drawing.Color.White
        Me.btnQuickClose.Location = New System.Drawing.Point(136, 419)
        Me.btnQuickClose.Name = "btnQuickClose"
        Me.btnQuickClose.Size = New System.Drawing.Size(81, 46)
        Me.btnQuickClose.TabIndex = 19
        Me.btnQuickClose.Text = "Quick Close"
        Me.btnQuickClose.Visible = False
        '
        'mButton11
        '
        Me.mButton11.BackColor = System.Drawing.Color.Blue
        Me.mButton11.Location = New System.Drawing.Point(82, 195)
        Me.mButton11.Name = "mButton11"
        Me.mButton11.Size = New System.Drawing.Size(73, 42)
        Me.mButton11.TabIndex = 14
        Me.mButton11.Visible = False
        '
        'mButton12
        '
        Me.mButton12.BackColor = System.Drawing.Color.Blue
        Me.mButton12.Location = New System.Drawing.Point(82, 147)
        Me.mButton12.Name = "mButton12"
        Me.mButton12.Size = New System.Drawing.Size(73, 42)
        Me.mButton12.TabIndex = 13
        Me.mButton12.Visible = False
        '
        'mButton13
        '
        Me.mButton13.BackColor = System.Drawing.Color.Blue
        Me.mButton13.Location = New System.Drawing.Point(82, 99)
        Me.mButton13.Name = "mButton13"
        Me.mButton13.Size = New System.Drawing.Size(73, 42)
        Me.mButton13.TabIndex = 12
        Me.mButton13.Visible = False
        '
        'mButton14
        '
        Me.mButton14.BackColor = System.Drawing.Color.Blue
        Me.mButton14.Location = New System.Drawing.Point(82, 51)
        Me.mButton14.Name = "mButton14"
        Me.mButton14.Size = New System.Drawing.Size(73, 42)
        Me.mButton14.TabIndex = 11
        Me.mButton14.Visible = False
        '
        'mButton15
        '
        Me.mButton15.BackColor = System.Drawing.Color.Blue
        Me.mButton15.Location = New System.Drawing.Point(82, 3)
        Me.mButton15.Name = "mButton15"
        Me.mButton15.Size = New System.Drawing.Size(73, 42)
        Me.mButton15.TabIndex = 10
        Me.mButton15.Visible = False
        '
        'mButton10
        '
        Me.mButton10.BackColor = System.Drawing.Color.Blue
        Me.mButton10.Location = New System.Drawing.Point(3, 435)
        Me.mButton10.Name = "mButton10"
        Me.mButton10.Size = New System.Drawing.Size(73, 42)
        Me.mButton10.TabIndex = 9
        Me.mButton10.Visible = False
        '
        'mButton9
        '
        Me.mButton9.BackColor = System.Drawing.Color.Blue
        Me.mButton9.Location = New System.Drawing.Point(3, 387)
        Me.mButton9.Name = "mButton9"
        Me.mButton9.Size = New System.Drawing.Size(73, 42)
        Me.mButton9.TabIndex = 8
        Me.mButton9.Visible = False
        '
        'mButton8
        '
        Me.mButton8.BackColor = System.Drawing.Color.Blue
        Me.mButton8.Location = New System.Drawing.Point(3, 339)
        Me.mButton8.Name = "mButton8"
        Me.mButton8.Size = New System.Drawing.Size(73, 42)
        Me.mButton8.TabIndex = 7
        Me.mButton8.Visible = False
        '
        'mButton7
        '
        Me.mButton7.BackColor = System.Drawing.Color.Blue
        Me.mButton7.Location = New System.Drawing.Point(3, 291)
        Me.mButton7.Name = "mButton7"
        Me.mButton7.Size = New System.Drawing.Size(73, 42)
        Me.mButton7.TabIndex = 6
        Me.mButton7.Visible = False
        '
        'mButton6
        '
        Me.mButton6.BackColor = System.Drawing.Color.Blue
        Me.mButton6.Location = New System.Drawing.Point(3, 243)
        Me.mButton6.Name = "mButton6"
        Me.mButton6.Size = New System.Drawing.Size(73, 42)
        Me.mButton6.TabIndex = 5
        Me.mButton6.Visible = False
        '
        'mButton5
        '
        Me.mButton5.BackColor = System.Drawing.Color.Blue
        Me.mButton5.Location = New System.Drawing.Point(3, 195)
        Me.mButton5.Name = "mButton5"
        Me.mButton5.Size = New System.Drawing.Size(73, 42)
        Me.mButton5.TabIndex = 4
        Me.mButton5.Visible = False
        '
        'mButton4
        '
        Me.mButton4.BackColor = System.Drawing.Color.Blue
        Me.mButton4.Location = New System.Drawing.Point(3, 147)
        Me.mButton4.Name = "mButton4"
        Me.mButton4.Size = New System.Drawing.Size(73, 42)
        Me.mButton4.TabIndex = 3
        Me.mButton4.Visible = False
        '
        'mButton3
        '
        Me.mButton3.BackColor = System.Drawing.Color.Blue
        Me.mButton3.Location = New System.Drawing.Point(3, 99)
        Me.mButton3.Name = "mButton3"
        Me.mButton3.Size = New System.Drawing.Size(73, 42)
        Me.mButton3.TabIndex = 2
        Me.mButton3.Visible = False
        '
        'mButton2
        '
        Me.mButton2.BackColor = System.Drawing.Color.Blue
        Me.mButton2.Location = New System.Drawing.Point(3, 51)
        Me.mButton2.Name = "mButton2"
        Me.mButton2.Size = New System.Drawing.Size(73, 42)
        Me.mButton2.TabIndex = 1
        Me.mButton2.Visible = False
        '
        'mButton1
        '
        Me.mButton1.BackColor = System.Drawing.Color.Blue
        Me.mButton1.Location = New System.Drawing.Point(3, 3)
        Me.mButton1.Name = "mButton1"
        Me.mButton1.Size = New System.Drawing.Size(73, 42)
        Me.mButton1.TabIndex = 0
        Me.mButton1.Visible = False
        '
        'mMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.btnQuickClose)
        Me.Controls.Add(Me.lstRunningFeatures)
        Me.Controls.Add(Me.lstFeatures)
        Me.Controls.Add(Me.pictureBackground)
        Me.Controls.Add(Me.mButton11)
        Me.Controls.Add(Me.mButton12)
        Me.Controls.Add(Me.mButton13)
        Me.Controls.Add(Me.mButton14)
        Me.Controls.Add(Me.mButton15)
        Me.Controls.Add(Me.mButton10)
        Me.Controls.Add(Me.mButton9)
        Me.Controls.Add(Me.mButton8)
        Me.Controls.Add(Me.mButton7)
        Me.Controls.Add(Me.mButton6)
        Me.Controls.Add(Me.mButton5)
        Me.Controls.Add(Me.mButton4)
        Me.Controls.Add(Me.mButton3)
        Me.Controls.Add(Me.mButton2)
        Me.Controls.Add(Me.mButton1)
        Me.Name = "mMenu"
        Me.Size = New System.Drawing.Size(247, 644)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mButton1 As pelrito.mButton
    Friend WithEvents mButton2 As pelrito.mButton
    Friend WithEvents mButton3 As pelrito.mButton
    Friend WithEvents mButton4 As pelrito.mButton
    Friend WithEvents mButton5 As pelrito.mButton
    Friend WithEvents mButton6 As pelrito.mButton
    Friend WithEvents mButton7 As pelrito.mButton
    Friend WithEvents mButton8 As pelrito.mButton
    Friend WithEvents TimerClear As System.Windows.Forms.Timer
    Friend WithEvents mButton9 As pelrito.mButton
    Friend WithEvents mButton10 As pelrito.mButton
    Friend WithEvents mButton11 As pelrito.mButton
    Friend WithEvents mButton12 As pelrito.mButton
    Friend WithEvents mButton13 As pelrito.mButton
    Friend WithEvents mButton14 As pelrito.mButton
    Friend WithEvents mButton15 As pelrito.mButton
    Friend WithEvents pictureBackground As System.Windows.Forms.PictureBox
    Friend WithEvents lstFeatures As System.Windows.Forms.ListBox
    Friend WithEvents lstRunningFeatures As System.Windows.Forms.ListBox
    Friend WithEvents btnQuickClose As System.Windows.Forms.Button

End Class
