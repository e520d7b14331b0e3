<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mDriveLines
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Control Form Designer
    'It can be modified using the Control Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstInstructions = New System.Windows.Forms.ListBox
        Me.btnPrev = New System.Windows.Forms.Button
        Me.btnDone = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lstInstructions
        '
        Me.lstInstructions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstInstructions.BackColor = System.Drawing.SystemColors.Window
        Me.lstInstructions.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lstInstructions.Location = New System.Drawing.Point(14, 13)
        Me.lstInstructions.Name = "lstInstructions"
        Me.lstInstructions.Size = New System.Drawing.Size(299, 268)
        Me.lstInstructions.TabIndex = 0
        '
        'btnPrev
        '
        Me.btnPrev.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPrev.BackColor = System.Drawing.Color.Black
        Me.btnPrev.ForeColor = System.Drawing.Color.White
        Me.btnPrev.Location = New System.Drawing.Point(3, 290)
        Me.btnPrev.Name = "btnPrev"
        Me.btnPrev.Size = New System.Drawing.Size(78, 46)
        Me.btnPrev.TabIndex = 1
        Me.btnPrev.Text = "Prev"
        '
        'btnDone
        '
        Me.btnDone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDone.BackColor = System.Drawing.Color.Black
        Me.btnDone.ForeColor = System.Drawing.Color.White
        Me.btnDone.Location = New System.Drawing.Point(246, 290)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(78, 46)
        Me.btnDone.TabIndex = 2
        Me.btnDone.Text = "Done"
        '
        'btnNext
        '
        Me.btnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnNext.BackColor = System.Drawing.Color.Black
        Me.btnNext.ForeColor = System.Drawing.Color.White
        Me.btnNext.Location = New System.Drawing.Point(87, 290)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(78, 46)
        Me.btnNext.TabIndex = 3
        Me.btnNext.Text = "Next"
        '
        'mDriveLines
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.btnPrev)
        Me.Controls.Add(Me.lstInstructions)
        Me.Name = "mDriveLines"
        Me.Size = New System.Drawing.Size(327, 339)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstInstructions As System.Windows.Forms.ListBox
    Friend WithEvents btnPrev As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button

End Class
