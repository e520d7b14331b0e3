<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mDataEntry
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
        Me.components = New System.ComponentModel.Container
        Me.lstDataEntry = New Resco.Controls.SmartGrid.SmartGrid
        Me.ColumnValue = New Resco.Controls.SmartGrid.Column
        Me.ColumnData = New Resco.Controls.SmartGrid.Column
        Me.StyleLabel = New Resco.Controls.SmartGrid.Style
        Me.StyleValue = New Resco.Controls.SmartGrid.Style
        Me.StyleLongValue = New Resco.Controls.SmartGrid.Style
        Me.myVScroll = New System.Windows.Forms.VScrollBar
        Me.mySIP = New pelrito.pelritoSIPControl
        Me.TimerAutoAccept = New System.Windows.Forms.Timer(Me.components)
        Me.timerAutoAcceptNMEAList = New System.Windows.Forms.Timer(Me.components)
        Me.panelAutoAccepting = New System.Windows.Forms.Panel
        Me.lblAutoSaveMessage = New System.Windows.Forms.Label
        Me.lblCancel = New System.Windows.Forms.Label
        Me.panelBusy = New System.Windows.Forms.Panel
        Me.panelAutoAccepting.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstDataEntry
        '
        Me.lstDataEntry.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDataEntry.BackColor = System.Drawing.Color.White
        Me.lstDataEntry.BackgroundColor = System.Drawing.Color.White
        Me.lstDataEntry.Border = False
        Me.lstDataEntry.ColumnHeaderHeight = 0
        Me.lstDataEntry.ColumnHeadersVisible = False
        Me.lstDataEntry.Columns.Add(Me.ColumnValue)
        Me.lstDataEntry.Columns.Add(Me.ColumnData)
        Me.lstDataEntry.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.lstDataEntry.ForeColor = System.Drawing.Color.Black
        Me.lstDataEntry.FullRowSelect = True
        Me.lstDataEntry.GridLines = False
        Me.lstDataEntry.KeyNavigation = True
        Me.lstDataEntry.Location = New System.Drawing.Point(0, 0)
        Me.lstDataEntry.Name = "lstDataEntry"
        Me.lstDataEntry.RowHeight = 44
        Me.lstDataEntry.ScrollWidth = 0
        Me.lstDataEntry.SelectionBackColor = System.Drawing.Color.DarkOrange
        Me.lstDataEntry.SelectionForeColor = System.Drawing.Color.White
        Me.lstDataEntry.Size = New System.Drawing.Size(440, 588)
        Me.lstDataEntry.Styles.Add(Me.StyleLabel)
        Me.lstDataEntry.Styles.Add(Me.StyleValue)
        Me.lstDataEntry.Styles.Add(Me.StyleLongValue)
        Me.lstDataEntry.TabIndex = 0
        Me.lstDataEntry.TouchScrolling = True
        '
        'ColumnValue
        '
        Me.ColumnValue.CustomizeCells = True
        Me.ColumnValue.GridLine = False
        Me.ColumnValue.Name = "Value"
        Me.ColumnValue.Width = 440
        '
        'ColumnData
        '
        Me.ColumnData.GridLine = False
        Me.ColumnData.Name = "Data"
        Me.ColumnData.Width = 0
        '
        'StyleLabel
        '
        Me.StyleLabel.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.StyleLabel.ForeColor = System.Drawing.Color.DimGray
        Me.StyleLabel.Name = "Label"
        Me.StyleLabel.TextAlignment = Resco.Controls.SmartGrid.Alignment.TopLeft
        '
        'StyleValue
        '
        Me.StyleValue.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.StyleValue.ForeColor = System.Drawing.Color.Black
        Me.StyleValue.Name = "Value"
        Me.StyleValue.TextAlignment = Resco.Controls.SmartGrid.Alignment.TopLeft
        '
        'StyleLongValue
        '
        Me.StyleLongValue.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.StyleLongValue.ForeColor = System.Drawing.Color.Black
        Me.StyleLongValue.Name = "LongValue"
        Me.StyleLongValue.TextAlignment = Resco.Controls.SmartGrid.Alignment.TopLeft
        '
        'myVScroll
        '
        Me.myVScroll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.myVScroll.Location = New System.Drawing.Point(440, 0)
        Me.myVScroll.Name = "myVScroll"
        Me.myVScroll.Size = New System.Drawing.Size(40, 588)
        Me.myVScroll.TabIndex = 1
        Me.myVScroll.Visible = False
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(0, 0)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(480, 588)
        Me.mySIP.TabIndex = 2
        Me.mySIP.Visible = False
        '
        'TimerAutoAccept
        '
        Me.TimerAutoAccept.Interval = 500
        '
        'timerAutoAcceptNMEAList
        '
        Me.timerAutoAcceptNMEAList.Interval = 500
        '
        'panelAutoAccepting
        '
        Me.panelAutoAccepting.BackColor = System.Drawing.Color.DarkOrange
        Me.panelAutoAccepting.Controls.Add(Me.lblCancel)
        Me.panelAutoAccepting.Controls.Add(Me.lblAutoSaveMessage)
        Me.panelAutoAccepting.Location = New System.Drawing.Point(10, 480)
        Me.panelAutoAccepting.Name = "panelAutoAccepting"
        Me.panelAutoAccepting.Size = New System.Drawing.Size(460, 98)
        Me.panelAutoAccepting.TabIndex = 3
        Me.panelAutoAccepting.Visible = False
        '
        'lblAutoSaveMessage
        '
        Me.lblAutoSaveMessage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAutoSaveMessage.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblAutoSaveMessage.ForeColor = System.Drawing.Color.White
        Me.lblAutoSaveMessage.Location = New System.Drawing.Point(3, 3)
        Me.lblAutoSaveMessage.Name = "lblAutoSaveMessage"
        Me.lblAutoSaveMessage.Size = New System.Drawing.Size(350, 92)
        Me.lblAutoSaveMessage.Text = "Autosaving"
        '
        'lblCancel
        '
        Me.lblCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lblCancel.ForeColor = System.Drawing.Color.White
        Me.lblCancel.Location = New System.Drawing.Point(360, 3)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Size = New System.Drawing.Size(97, 92)
        Me.lblCancel.Text = "Cancel"
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'panelBusy
        '
        Me.panelBusy.BackColor = System.Drawing.Color.White
        Me.panelBusy.Location = New System.Drawing.Point(0, 0)
        Me.panelBusy.Name = "panelBusy"
        Me.panelBusy.Size = New System.Drawing.Size(480, 588)
        Me.panelBusy.TabIndex = 4
        Me.panelBusy.Visible = False
        '
        'mDataEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.panelBusy)
        Me.Controls.Add(Me.panelAutoAccepting)
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.myVScroll)
        Me.Controls.Add(Me.lstDataEntry)
        Me.Name = "mDataEntry"
        Me.Size = New System.Drawing.Size(480, 588)
        Me.panelAutoAccepting.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ColumnValue As Resco.Controls.SmartGrid.Column
    Friend WithEvents ColumnData As Resco.Controls.SmartGrid.Column
    Friend WithEvents StyleLabel As Resco.Controls.SmartGrid.Style
    Friend WithEvents StyleValue As Resco.Controls.SmartGrid.Style
    Friend WithEvents StyleLongValue As Resco.Controls.SmartGrid.Style

End Class
