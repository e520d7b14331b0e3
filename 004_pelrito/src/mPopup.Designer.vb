<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mPopup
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
        Me.lblQuestion = New System.Windows.Forms.Label
        Me.lblTitle = New System.Windows.Forms.Label
        Me.lstOptions = New System.Windows.Forms.ListBox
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
        'lblQuestion
        '
        Me.lblQuestion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblQuestion.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblQuestion.ForeColor = System.Drawing.Color.White
        Me.lblQuestion.Location = New System.Drawing.Point(12, 35)
        Me.lblQuestion.Name = "lblQuestion"
        Me.lblQuestion.Size = New System.Drawing.Size(213, 73)
        Me.lblQuestion.Text = "Your Question Here"
        '
        'lblTitle
        '
        Me.lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(200, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(-1, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(247, 24)
        Me.lblTitle.Text = " K-mobile"
        '
        'lstOptions
        '
        Me.lstOptions.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.lstOptions.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lstOptions.Location = New System.Drawing.Point(9, 64)
        Me.lstOptions.Name = "lstOptions"
        Me.lstOptions.Size = New System.Drawing.Size(219, 173)
        Me.lstOptions.TabIndex = 6
        Me.lstOptions.Visible = False
        '
        'mButton9
        '
        Me.mButton9.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton9.Location = New System.Drawing.Point(4, 511)
        Me.mButton9.Name = "mButton9"
        Me.mButton9.Size = New System.Drawing.Size(225, 45)
        Me.mButton9.TabIndex = 15
        '
        'mButton8
        '
        Me.mButton8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton8.Location = New System.Drawing.Point(3, 463)
        Me.mButton8.Name = "mButton8"
        Me.mButton8.Size = New System.Drawing.Size(225, 45)
        Me.mButton8.TabIndex = 14
        '
        'mButton7
        '
        Me.mButton7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton7.Location = New System.Drawing.Point(5, 412)
        Me.mButton7.Name = "mButton7"
        Me.mButton7.Size = New System.Drawing.Size(225, 45)
        Me.mButton7.TabIndex = 13
        '
        'mButton6
        '
        Me.mButton6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton6.Location = New System.Drawing.Point(6, 361)
        Me.mButton6.Name = "mButton6"
        Me.mButton6.Size = New System.Drawing.Size(225, 45)
        Me.mButton6.TabIndex = 10
        '
        'mButton5
        '
        Me.mButton5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton5.Location = New System.Drawing.Point(6, 310)
        Me.mButton5.Name = "mButton5"
        Me.mButton5.Size = New System.Drawing.Size(225, 45)
        Me.mButton5.TabIndex = 7
        '
        'mButton4
        '
        Me.mButton4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton4.Location = New System.Drawing.Point(5, 264)
        Me.mButton4.Name = "mButton4"
        Me.mButton4.Size = New System.Drawing.Size(225, 45)
        Me.mButton4.TabIndex = 4
        '
        'mButton3
        '
        Me.mButton3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton3.Location = New System.Drawing.Point(5, 213)
        Me.mButton3.Name = "mButton3"
        Me.mButton3.Size = New System.Drawing.Size(225, 45)
        Me.mButton3.TabIndex = 2
        '
        'mButton2
        '
        Me.mButton2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton2.Location = New System.Drawing.Point(5, 162)
        Me.mButton2.Name = "mButton2"
        Me.mButton2.Size = New System.Drawing.Size(225, 45)
        Me.mButton2.TabIndex = 1
        '
        'mButton1
        '
        Me.mButton1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mButton1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mButton1.Location = New System.Drawing.Point(5, 111)
        Me.mButton1.Name = "mButton1"
        Me.mButton1.Size = New System.Drawing.Size(225, 45)
        Me.mButton1.TabIndex = 0
        '
        'mPopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.mButton9)
        Me.Controls.Add(Me.mButton8)
        Me.Controls.Add(Me.mButton7)
        Me.Controls.Add(Me.mButton6)
        Me.Controls.Add(Me.mButton5)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.mButton4)
        Me.Controls.Add(Me.lblQuestion)
        Me.Controls.Add(Me.mButton3)
        Me.Controls.Add(Me.mButton2)
        Me.Controls.Add(Me.mButton1)
        Me.Controls.Add(Me.lstOptions)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Name = "mPopup"
        Me.Size = New System.Drawing.Size(238, 546)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mButton1 As pelrito.mButton
    Friend WithEvents mButton2 As pelrito.mButton
    Friend WithEvents mButton3 As pelrito.mButton
    Friend WithEvents lblQuestion As System.Windows.Forms.Label
    Friend WithEvents mButton4 As pelrito.mButton
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lstOptions As System.Windows.Forms.ListBox
    Friend WithEvents mButton5 As pelrito.mButton
    Friend WithEvents mButton6 As pelrito.mButton
    Friend WithEvents mButton7 As pelrito.mButton
    Friend WithEvents mButton8 As pelrito.mButton
    Friend WithEvents mButton9 As pelrito.mButton

End Class
