<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm2Dist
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
        Me.btnCreate = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblXYZ1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblXYZ2 = New System.Windows.Forms.Label
        Me.btnD1 = New System.Windows.Forms.Button
        Me.btnD2 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.lblSummary = New System.Windows.Forms.Label
        Me.btnCreatePt = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(82, 162)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(91, 43)
        Me.btnCreate.TabIndex = 0
        Me.btnCreate.Text = "Show Circles"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(7, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 19)
        Me.Label1.Text = "Control 1"
        '
        'lblXYZ1
        '
        Me.lblXYZ1.Location = New System.Drawing.Point(68, 6)
        Me.lblXYZ1.Name = "lblXYZ1"
        Me.lblXYZ1.Size = New System.Drawing.Size(149, 20)
        Me.lblXYZ1.Text = "<XYZ>"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(7, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 19)
        Me.Label3.Text = "Control 2"
        '
        'lblXYZ2
        '
        Me.lblXYZ2.Location = New System.Drawing.Point(68, 71)
        Me.lblXYZ2.Name = "lblXYZ2"
        Me.lblXYZ2.Size = New System.Drawing.Size(149, 20)
        Me.lblXYZ2.Text = "<XYZ>"
        '
        'btnD1
        '
        Me.btnD1.BackColor = System.Drawing.Color.White
        Me.btnD1.Location = New System.Drawing.Point(68, 25)
        Me.btnD1.Name = "btnD1"
        Me.btnD1.Size = New System.Drawing.Size(149, 31)
        Me.btnD1.TabIndex = 13
        '
        'btnD2
        '
        Me.btnD2.BackColor = System.Drawing.Color.White
        Me.btnD2.Location = New System.Drawing.Point(68, 94)
        Me.btnD2.Name = "btnD2"
        Me.btnD2.Size = New System.Drawing.Size(149, 31)
        Me.btnD2.TabIndex = 14
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(7, 162)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(69, 43)
        Me.Button1.TabIndex = 15
        Me.Button1.Text = "Cancel"
        '
        'lblSummary
        '
        Me.lblSummary.Location = New System.Drawing.Point(7, 135)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(210, 19)
        Me.lblSummary.Text = "<Summary>"
        '
        'btnCreatePt
        '
        Me.btnCreatePt.Enabled = False
        Me.btnCreatePt.Location = New System.Drawing.Point(179, 162)
        Me.btnCreatePt.Name = "btnCreatePt"
        Me.btnCreatePt.Size = New System.Drawing.Size(69, 43)
        Me.btnCreatePt.TabIndex = 18
        Me.btnCreatePt.Text = "Create"
        '
        'frm2Dist
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCreatePt)
        Me.Controls.Add(Me.btnD2)
        Me.Controls.Add(Me.btnD1)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblXYZ2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblXYZ1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCreate)
        Me.MinimizeBox = False
        Me.Name = "frm2Dist"
        Me.Text = "2 Distance Intersect Tool"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblXYZ1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblXYZ2 As System.Windows.Forms.Label
    Friend WithEvents btnD1 As System.Windows.Forms.Button
    Friend WithEvents btnD2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents btnCreatePt As System.Windows.Forms.Button
End Class
