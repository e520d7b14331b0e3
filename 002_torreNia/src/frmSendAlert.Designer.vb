<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendAlert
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
        Me.TimerRepeatSend = New System.Windows.Forms.Timer
        Me.myProgress = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'myProgress
        '
        Me.myProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.myProgress.Location = New System.Drawing.Point(9, 294)
        Me.myProgress.Name = "myProgress"
        Me.myProgress.Size = New System.Drawing.Size(222, 22)
        '
        'frmSendAlert
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.myProgress)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "frmSendAlert"
        Me.Text = "Lone Worker"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TimerRepeatSend As System.Windows.Forms.Timer
    Friend WithEvents myProgress As System.Windows.Forms.ProgressBar

End Class
