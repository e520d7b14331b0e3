<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverMan2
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
        Me.btnGoto = New System.Windows.Forms.Button()
        Me.btnZoom = New System.Windows.Forms.Button()
        Me.btnMoveUp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnMoveDown = New System.Windows.Forms.Button()
        Me.gridOverlays = New Resco.Controls.SmartGrid.SmartGrid()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.panrlZoomSelect = New System.Windows.Forms.Panel()
        Me.btnZoomGo = New System.Windows.Forms.Button()
        Me.btnZoomCancel = New System.Windows.Forms.Button()
        Me.lstSubOverlays = New System.Windows.Forms.ListBox()
        Me.chkRoadSideView = New System.Windows.Forms.CheckBox()
        Me.chkWMS = New System.Windows.Forms.CheckBox()
        Me.panrlZoomSelect.SuspendLayout()
        Me.SuspendLayout()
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
        Me.btnGoto.Text = "Cancel"
        '
        'btnZoom
        '
        Me.btnZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnZoom.BackColor = System.Drawing.Color.Black
        Me.btnZoom.ForeColor = System.Drawing.Color.White
        Me.btnZoom.Location = New System.Drawing.Point(60, 244)
        Me.btnZoom.Name = "btnZoom"
        Me.btnZoom.Size = New System.Drawing.Size(60, 50)
        Me.btnZoom.TabIndex = 4
        Me.btnZoom.Text = "Zoom"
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
        Me.btnClose.Text = "OK"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(28, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 12)
        Me.Label1.Text = "Overlay"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.Location = New System.Drawing.Point(159, 5)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(47, 12)
        Me.Label2.Text = "<----->"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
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
        'gridOverlays
        '
        Me.gridOverlays.AlternatingBackColor = System.Drawing.Color.Gainsboro
        Me.gridOverlays.AlternatingForeColor = System.Drawing.Color.Black
        Me.gridOverlays.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gridOverlays.BackColor = System.Drawing.Color.White
        Me.gridOverlays.BackgroundColor = System.Drawing.Color.White
        Me.gridOverlays.Border = False
        Me.gridOverlays.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gridOverlays.ColumnHeaderHeight = 0
        Me.gridOverlays.ColumnHeadersVisible = False
        Me.gridOverlays.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.gridOverlays.ForeColor = System.Drawing.Color.Black
        Me.gridOverlays.FreeSpaceWidth = 5
        Me.gridOverlays.FullRowSelect = True
        Me.gridOverlays.GridLineColor = System.Drawing.Color.LightGray
        Me.gridOverlays.GridLines = True
        Me.gridOverlays.HeaderBackColor = System.Drawing.Color.Black
        Me.gridOverlays.HeaderFont = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.gridOverlays.HeaderForeColor = System.Drawing.Color.White
        Me.gridOverlays.KeyNavigation = True
        Me.gridOverlays.Location = New System.Drawing.Point(4, 21)
        Me.gridOverlays.Name = "gridOverlays"
        Me.gridOverlays.RowHeight = 50
        Me.gridOverlays.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.gridOverlays.ScrollHeight = 0
        Me.gridOverlays.ScrollVFullPage = True
        Me.gridOverlays.ScrollWidth = 6
        Me.gridOverlays.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.gridOverlays.SelectionForeColor = System.Drawing.Color.White
        Me.gridOverlays.Size = New System.Drawing.Size(232, 197)
        Me.gridOverlays.TabIndex = 12
        Me.gridOverlays.TouchScrolling = True
        Me.gridOverlays.TouchSensitivity = 5
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.Location = New System.Drawing.Point(206, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 12)
        Me.Label3.Text = "Street"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.Location = New System.Drawing.Point(120, 6)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(39, 12)
        Me.Label4.Text = "National"
        '
        'panrlZoomSelect
        '
        Me.panrlZoomSelect.Controls.Add(Me.btnZoomGo)
        Me.panrlZoomSelect.Controls.Add(Me.btnZoomCancel)
        Me.panrlZoomSelect.Controls.Add(Me.lstSubOverlays)
        Me.panrlZoomSelect.Location = New System.Drawing.Point(28, 21)
        Me.panrlZoomSelect.Name = "panrlZoomSelect"
        Me.panrlZoomSelect.Size = New System.Drawing.Size(189, 204)
        Me.panrlZoomSelect.Visible = False
        '
        'btnZoomGo
        '
        Me.btnZoomGo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZoomGo.BackColor = System.Drawing.Color.Black
        Me.btnZoomGo.ForeColor = System.Drawing.Color.White
        Me.btnZoomGo.Location = New System.Drawing.Point(126, 151)
        Me.btnZoomGo.Name = "btnZoomGo"
        Me.btnZoomGo.Size = New System.Drawing.Size(60, 50)
        Me.btnZoomGo.TabIndex = 8
        Me.btnZoomGo.Text = "OK"
        '
        'btnZoomCancel
        '
        Me.btnZoomCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnZoomCancel.BackColor = System.Drawing.Color.Black
        Me.btnZoomCancel.ForeColor = System.Drawing.Color.White
        Me.btnZoomCancel.Location = New System.Drawing.Point(3, 151)
        Me.btnZoomCancel.Name = "btnZoomCancel"
        Me.btnZoomCancel.Size = New System.Drawing.Size(60, 50)
        Me.btnZoomCancel.TabIndex = 7
        Me.btnZoomCancel.Text = "Cancel"
        '
        'lstSubOverlays
        '
        Me.lstSubOverlays.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstSubOverlays.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lstSubOverlays.Location = New System.Drawing.Point(12, 3)
        Me.lstSubOverlays.Name = "lstSubOverlays"
        Me.lstSubOverlays.Size = New System.Drawing.Size(163, 128)
        Me.lstSubOverlays.TabIndex = 0
        '
        'chkRoadSideView
        '
        Me.chkRoadSideView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkRoadSideView.Location = New System.Drawing.Point(1, 222)
        Me.chkRoadSideView.Name = "chkRoadSideView"
        Me.chkRoadSideView.Size = New System.Drawing.Size(235, 18)
        Me.chkRoadSideView.TabIndex = 15
        Me.chkRoadSideView.Text = "Optimised RoadSide MasterMap"
        '
        'chkWMS
        '
        Me.chkWMS.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkWMS.Location = New System.Drawing.Point(145, 222)
        Me.chkWMS.Name = "chkWMS"
        Me.chkWMS.Size = New System.Drawing.Size(92, 18)
        Me.chkWMS.TabIndex = 21
        Me.chkWMS.Text = "Live WMS"
        Me.chkWMS.Visible = False
        '
        'frmOverMan2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.chkWMS)
        Me.Controls.Add(Me.chkRoadSideView)
        Me.Controls.Add(Me.panrlZoomSelect)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.gridOverlays)
        Me.Controls.Add(Me.btnMoveDown)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnMoveUp)
        Me.Controls.Add(Me.btnZoom)
        Me.Controls.Add(Me.btnGoto)
        Me.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Name = "frmOverMan2"
        Me.Text = "Map Manager"
        Me.panrlZoomSelect.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnGoto As System.Windows.Forms.Button
    Friend WithEvents btnZoom As System.Windows.Forms.Button
    Friend WithEvents btnMoveUp As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnMoveDown As System.Windows.Forms.Button
    Private WithEvents gridOverlays As Resco.Controls.SmartGrid.SmartGrid
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents panrlZoomSelect As System.Windows.Forms.Panel
    Friend WithEvents btnZoomGo As System.Windows.Forms.Button
    Friend WithEvents btnZoomCancel As System.Windows.Forms.Button
    Friend WithEvents lstSubOverlays As System.Windows.Forms.ListBox
    Friend WithEvents chkRoadSideView As System.Windows.Forms.CheckBox
    Friend WithEvents chkWMS As System.Windows.Forms.CheckBox
End Class
