<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mJobManager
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
        Me.lstJobView = New Resco.Controls.SmartGrid.SmartGrid
        Me.SuspendLayout()
        '
        'lstJobView
        '
        Me.lstJobView.AlternatingBackColor = System.Drawing.Color.Gainsboro
        Me.lstJobView.AlternatingForeColor = System.Drawing.Color.Black
        Me.lstJobView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstJobView.BackColor = System.Drawing.Color.White
        Me.lstJobView.BackgroundColor = System.Drawing.Color.White
        Me.lstJobView.Border = False
        Me.lstJobView.ColumnHeaderHeight = 0
        Me.lstJobView.ColumnHeadersVisible = False
        Me.lstJobView.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lstJobView.ForeColor = System.Drawing.Color.Black
        Me.lstJobView.FreeSpaceWidth = 5
        Me.lstJobView.FullRowSelect = True
        Me.lstJobView.GridLineColor = System.Drawing.Color.White
        Me.lstJobView.GridLines = False
        Me.lstJobView.HeaderBackColor = System.Drawing.Color.Black
        Me.lstJobView.HeaderFont = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lstJobView.HeaderForeColor = System.Drawing.Color.White
        Me.lstJobView.KeyNavigation = True
        Me.lstJobView.Location = New System.Drawing.Point(0, 0)
        Me.lstJobView.Name = "lstJobView"
        Me.lstJobView.RowHeight = 50
        Me.lstJobView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lstJobView.ScrollHeight = 0
        Me.lstJobView.ScrollVFullPage = True
        Me.lstJobView.ScrollWidth = 6
        Me.lstJobView.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lstJobView.SelectionForeColor = System.Drawing.Color.White
        Me.lstJobView.Size = New System.Drawing.Size(481, 456)
        Me.lstJobView.TabIndex = 2
        Me.lstJobView.TouchScrolling = True
        Me.lstJobView.TouchSensitivity = 20
        '
        'mJobManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.lstJobView)
        Me.Name = "mJobManager"
        Me.Size = New System.Drawing.Size(483, 458)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lstJobView As Resco.Controls.SmartGrid.SmartGrid

End Class
