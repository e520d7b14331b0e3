<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mDataView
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
        Me.lstDataView = New Resco.Controls.SmartGrid.SmartGrid
        Me.timerGridLoad = New System.Windows.Forms.Timer
        Me.PanelRelocateTools = New System.Windows.Forms.Panel
        Me.btnExpand = New System.Windows.Forms.Button
        Me.btnClr = New System.Windows.Forms.Button
        Me.btnShowEdited = New System.Windows.Forms.Button
        Me.btnAdvance = New System.Windows.Forms.Button
        Me.btnSearch = New System.Windows.Forms.Button
        Me.myVscrollBar = New System.Windows.Forms.VScrollBar
        Me.panelTreeNavigation = New System.Windows.Forms.Panel
        Me.btnNavigateBranch = New System.Windows.Forms.Button
        Me.btnResetTreeFilter = New System.Windows.Forms.Button
        Me.PanelRelocateTools.SuspendLayout()
        Me.panelTreeNavigation.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstDataView
        '
        Me.lstDataView.AlternatingBackColor = System.Drawing.Color.Gainsboro
        Me.lstDataView.AlternatingForeColor = System.Drawing.Color.Black
        Me.lstDataView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstDataView.BackColor = System.Drawing.Color.White
        Me.lstDataView.BackgroundColor = System.Drawing.Color.White
        Me.lstDataView.Border = False
        Me.lstDataView.ColumnHeaderHeight = 0
        Me.lstDataView.ColumnHeadersVisible = False
        Me.lstDataView.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lstDataView.ForeColor = System.Drawing.Color.Black
        Me.lstDataView.FreeSpaceWidth = 5
        Me.lstDataView.FullRowSelect = True
        Me.lstDataView.GridLineColor = System.Drawing.Color.White
        Me.lstDataView.GridLines = True
        Me.lstDataView.HeaderBackColor = System.Drawing.Color.Black
        Me.lstDataView.HeaderFont = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lstDataView.HeaderForeColor = System.Drawing.Color.White
        Me.lstDataView.KeyNavigation = True
        Me.lstDataView.Location = New System.Drawing.Point(1, 1)
        Me.lstDataView.Name = "lstDataView"
        Me.lstDataView.RowHeight = 50
        Me.lstDataView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lstDataView.ScrollHeight = 0
        Me.lstDataView.ScrollVFullPage = True
        Me.lstDataView.ScrollWidth = 12
        Me.lstDataView.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lstDataView.SelectionForeColor = System.Drawing.Color.White
        Me.lstDataView.Size = New System.Drawing.Size(479, 456)
        Me.lstDataView.TabIndex = 2
        Me.lstDataView.TouchScrolling = True
        Me.lstDataView.TouchSensitivity = 5
        '
        'timerGridLoad
        '
        '
        'PanelRelocateTools
        '
        Me.PanelRelocateTools.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelRelocateTools.Controls.Add(Me.btnExpand)
        Me.PanelRelocateTools.Controls.Add(Me.btnClr)
        Me.PanelRelocateTools.Controls.Add(Me.btnShowEdited)
        Me.PanelRelocateTools.Controls.Add(Me.btnAdvance)
        Me.PanelRelocateTools.Controls.Add(Me.btnSearch)
        Me.PanelRelocateTools.Location = New System.Drawing.Point(3, 0)
        Me.PanelRelocateTools.Name = "PanelRelocateTools"
        Me.PanelRelocateTools.Size = New System.Drawing.Size(477, 43)
        Me.PanelRelocateTools.Visible = False
        '
        'btnExpand
        '
        Me.btnExpand.BackColor = System.Drawing.Color.DarkOrange
        Me.btnExpand.ForeColor = System.Drawing.Color.White
        Me.btnExpand.Location = New System.Drawing.Point(437, 4)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(37, 34)
        Me.btnExpand.TabIndex = 4
        Me.btnExpand.Text = ">>"
        '
        'btnClr
        '
        Me.btnClr.BackColor = System.Drawing.Color.DarkOrange
        Me.btnClr.ForeColor = System.Drawing.Color.White
        Me.btnClr.Location = New System.Drawing.Point(129, 4)
        Me.btnClr.Name = "btnClr"
        Me.btnClr.Size = New System.Drawing.Size(37, 34)
        Me.btnClr.TabIndex = 3
        Me.btnClr.Text = "Clr"
        '
        'btnShowEdited
        '
        Me.btnShowEdited.BackColor = System.Drawing.Color.DarkOrange
        Me.btnShowEdited.ForeColor = System.Drawing.Color.White
        Me.btnShowEdited.Location = New System.Drawing.Point(195, 4)
        Me.btnShowEdited.Name = "btnShowEdited"
        Me.btnShowEdited.Size = New System.Drawing.Size(119, 35)
        Me.btnShowEdited.TabIndex = 2
        Me.btnShowEdited.Text = "Edited:Shown"
        '
        'btnAdvance
        '
        Me.btnAdvance.BackColor = System.Drawing.Color.DarkOrange
        Me.btnAdvance.ForeColor = System.Drawing.Color.White
        Me.btnAdvance.Location = New System.Drawing.Point(316, 4)
        Me.btnAdvance.Name = "btnAdvance"
        Me.btnAdvance.Size = New System.Drawing.Size(119, 35)
        Me.btnAdvance.TabIndex = 1
        Me.btnAdvance.Text = "Advance: Down"
        '
        'btnSearch
        '
        Me.btnSearch.BackColor = System.Drawing.Color.DarkOrange
        Me.btnSearch.ForeColor = System.Drawing.Color.White
        Me.btnSearch.Location = New System.Drawing.Point(3, 4)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(124, 34)
        Me.btnSearch.TabIndex = 0
        Me.btnSearch.Text = "Search"
        '
        'myVscrollBar
        '
        Me.myVscrollBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.myVscrollBar.Location = New System.Drawing.Point(398, 41)
        Me.myVscrollBar.Name = "myVscrollBar"
        Me.myVscrollBar.Size = New System.Drawing.Size(40, 417)
        Me.myVscrollBar.TabIndex = 3
        Me.myVscrollBar.Visible = False
        '
        'panelTreeNavigation
        '
        Me.panelTreeNavigation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelTreeNavigation.Controls.Add(Me.btnResetTreeFilter)
        Me.panelTreeNavigation.Controls.Add(Me.btnNavigateBranch)
        Me.panelTreeNavigation.Location = New System.Drawing.Point(3, 208)
        Me.panelTreeNavigation.Name = "panelTreeNavigation"
        Me.panelTreeNavigation.Size = New System.Drawing.Size(477, 43)
        Me.panelTreeNavigation.Visible = False
        '
        'btnNavigateBranch
        '
        Me.btnNavigateBranch.BackColor = System.Drawing.Color.DarkOrange
        Me.btnNavigateBranch.ForeColor = System.Drawing.Color.White
        Me.btnNavigateBranch.Location = New System.Drawing.Point(316, 4)
        Me.btnNavigateBranch.Name = "btnNavigateBranch"
        Me.btnNavigateBranch.Size = New System.Drawing.Size(158, 34)
        Me.btnNavigateBranch.TabIndex = 4
        Me.btnNavigateBranch.Text = ">>"
        '
        'btnResetTreeFilter
        '
        Me.btnResetTreeFilter.BackColor = System.Drawing.Color.DarkOrange
        Me.btnResetTreeFilter.ForeColor = System.Drawing.Color.White
        Me.btnResetTreeFilter.Location = New System.Drawing.Point(3, 4)
        Me.btnResetTreeFilter.Name = "btnResetTreeFilter"
        Me.btnResetTreeFilter.Size = New System.Drawing.Size(158, 34)
        Me.btnResetTreeFilter.TabIndex = 5
        Me.btnResetTreeFilter.Text = "<<"
        '
        'mDataView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.panelTreeNavigation)
        Me.Controls.Add(Me.myVscrollBar)
        Me.Controls.Add(Me.PanelRelocateTools)
        Me.Controls.Add(Me.lstDataView)
        Me.Name = "mDataView"
        Me.Size = New System.Drawing.Size(483, 458)
        Me.PanelRelocateTools.ResumeLayout(False)
        Me.panelTreeNavigation.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lstDataView As Resco.Controls.SmartGrid.SmartGrid
    Friend WithEvents timerGridLoad As System.Windows.Forms.Timer
    Friend WithEvents PanelRelocateTools As System.Windows.Forms.Panel
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents btnAdvance As System.Windows.Forms.Button
    Friend WithEvents btnShowEdited As System.Windows.Forms.Button
    Friend WithEvents btnClr As System.Windows.Forms.Button
    Friend WithEvents btnExpand As System.Windows.Forms.Button
    Friend WithEvents myVscrollBar As System.Windows.Forms.VScrollBar
    Friend WithEvents panelTreeNavigation As System.Windows.Forms.Panel
    Friend WithEvents btnResetTreeFilter As System.Windows.Forms.Button
    Friend WithEvents btnNavigateBranch As System.Windows.Forms.Button

End Class
