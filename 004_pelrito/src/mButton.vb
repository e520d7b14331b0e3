''' <summary>
''' A tile-style menu button that lays itself out on a grid derived from scaled tile sizes, shows an
''' image and captions chosen by its command, and can slide in from the left. ConfigureButton places
''' the tile off-screen, records TargetLeft and ScrollSpeed for the scroll-in, and picks a caption
''' and extra-text layout by command prefix; ManualConfigure instead places a one-tile button
''' directly. Clicks on the control, the picture or (on PC) the extra label all reach mButton_Click,
''' which raises eClicked with the stored command. Painting the picture overlays a corner message
''' and an LED circle, and raises eRequestSymbolPreview while a placeholder preview is showing.
''' </summary>
Public Class mButton
    Inherits UserControl

    ''' <summary>
    ''' Set True only when a scroll-out button is clicked; ConfigureButton resets it and isClicked
    ''' exposes it.
    ''' </summary>
    Private _bClicked As Boolean
    Public gbScrollOut As Boolean

    Public Delegate Sub eClickedEventHandler(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String)
    Public Event eClicked As eClickedEventHandler

    Public Delegate Sub eRequestSymbolPreviewEventHandler(ByRef pic As PictureBox, ByVal sFeature As String)
    Public Event eRequestSymbolPreview As eRequestSymbolPreviewEventHandler

    ''' <summary>
    ''' BX and BY are the column and row pitch and BXG the gap between tiles; all are set in New and
    ''' must be set before any positioning call.
    ''' </summary>
    Dim BX, BY, BXG As Integer 'Internal tile width/height
    Dim IMAINMENUROWS As Integer
    Public ScrollSpeed As Integer
    Public TargetLeft As Integer
    Dim _sCmd As String
    Dim _bRequestSymbolPreview As Boolean = False 'set True if a symbol needs to be load on the form or if it needs a feature preview
    Dim _sCornerMessage As String = ""
    Dim _bShowWaitingMessages As Boolean = False
    ''' <summary>
    ''' Black means "no LED": CornerCircle draws nothing for pure black, so this default hides the
    ''' circle.
    ''' </summary>
    Dim _cLED As Color = Color.Black

    ''' <summary>
    ''' True only for the ELTAREL mobile build on PC; it switches the grid to taller rows and a
    ''' narrow gap, and hides captions on black tiles.
    ''' </summary>
    Dim _bMGISSMENU As Boolean = False

    ''' <summary>
    ''' Rows below 50 count down from the top; larger rows are anchored to the parent's bottom edge.
    ''' For example, with BY 116, row 98 gives 98-99 = -1, so the result is Parent.Height - 87 + 1,
    ''' placing a 3/4-height bottom row. That branch needs a parent.
    ''' </summary>
    Public Function GetRowPixel(ByVal iRow As Integer) As Long
        If iRow < 50 Then
            Return iRow * BY
        Else
            iRow = iRow - 99
            Return Me.Parent.Height + iRow * BY * 3 / 4 + 1
        End If
    End Function

    ''' <summary>
    ''' Example with BX 116 and BXG 12: column index 2 gives 12 + 232 + 2 = 246.
    ''' </summary>
    Public Function GetColPixel(ByVal iCol As Integer) As Long
        Return BXG + iCol * BX + 2
    End Function

    ''' <summary>
    ''' Spans iCols pitches minus one gap, so one column with BX 116 and BXG 12 is 104 wide.
    ''' </summary>
    Public Function GetTileWidth(ByVal iCols As Integer) As Long
        Return iCols * BX - BXG
    End Function

    ''' <summary>
    ''' Uses the horizontal gap BXG for height as well.
    ''' </summary>
    Public Function GetTileHeight(ByVal iRows As Integer) As Long
        Return iRows * BY - BXG
    End Function

    ''' <summary>
    ''' Tries the PNG first, then the BMP. On success, the image's top-left pixel becomes the back
    ''' colour of the control and the picture, so the tile blends with the image. Returns False and
    ''' clears the image when neither file exists.
    ''' </summary>
    Private Function LoadImage(ByVal sMenuItem As String) As Boolean
        Dim sImagePath As String = pelritoUtils.GetMyMobileResourcesFile(sMenuItem & ".PNG")
        If Not IO.File.Exists(sImagePath) Then
            sImagePath = pelritoUtils.GetMyMobileResourcesFile(sMenuItem & ".BMP")
        End If
        If IO.File.Exists(sImagePath) Then
            Dim bmp As New Bitmap(sImagePath.Replace("\", "/"))
            Me.BackColor = bmp.GetPixel(0, 0)
            picBtn.BackColor = Me.BackColor
            picBtn.Image = bmp
        Else
            picBtn.Image = Nothing
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Places a one-tile button at a 1-based row and column. c = 99 means the last column (5 in
    ''' non-split landscape, else 4), and r = -99 leaves position and size untouched. Unlike
    ''' ConfigureButton, it does not reset the preview flag, the LED or the clicked state.
    ''' </summary>
    Public Sub ManualConfigure(ByVal r As Integer, ByVal c As Integer, ByVal sText As String, ByVal sCmd As String)

        gbScrollOut = False

        If c = 99 Then
            If pelritoUtils.isLandscape AndAlso Not pelritoUtils.isSplitView Then 'Landscape
                c = 5
            Else
                c = 4
            End If
        End If

        If r <> -99 Then
            Me.Top = GetRowPixel(r - 1)
            Me.Left = GetColPixel(c - 1)
            Me.Width = GetTileWidth(1)

            Me.Height = GetTileHeight(1)
            ' Buttons placed here are three quarters of a full tile's height.
            Me.Height = Me.Height * 3 / 4

        End If

        _sCornerMessage = ""
        lblCaption.ForeColor = Color.White
        lblCaption.Text = sText
        ' The result is ignored; without an image the picture is cleared and the current back
        ' colour stays.
        LoadImage(sText)
        picBtn.BackColor = Me.BackColor

        lblCaption.Visible = True
        lblExtraText.Visible = False
        picBtn.Visible = True
        _sCmd = sCmd
        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Falls back to a generic FeaturePreview image and sets the flag that makes ShowImage and
    ''' picBtn_Paint ask the owner for a preview.
    ''' </summary>
    Private Sub LoadSymbologyPreview(ByVal sFeatureName As String)
        If Not LoadImage("Symbols\" & sFeatureName) Then
            LoadImage("FeaturePreview")
            _bRequestSymbolPreview = True
        End If
    End Sub

    ''' <summary>
    ''' Adds a space before an uppercase letter only when a lowercase letter came after the last
    ''' inserted space. "RoadSignPost" becomes "Road Sign Post", "GPSPoint" is unchanged, and digits
    ''' keep the flag, so "Road2Sign" becomes "Road2 Sign".
    ''' </summary>
    Private Function InsertSpaces(ByVal sText As String) As String
        Dim sReturn As String = ""
        Dim bAppendSpaceNext As Boolean = False
        For i2 As Integer = 0 To sText.Length - 1

            If Char.IsUpper(sText, i2) Then
                If bAppendSpaceNext Then
                    sReturn &= " "
                End If
                bAppendSpaceNext = False
            End If

            If Char.IsLower(sText, i2) Then
                bAppendSpaceNext = True
            End If

            sReturn &= sText.Substring(i2, 1)
        Next
        Return sReturn
    End Function

    ''' <summary>
    ''' Counts each job subfolder whose status is "Ongoing" or "New", ignoring other statuses. Three
    ''' ongoing and none new give "(3 Ongoing Jobs)"; three ongoing and two new give "(3 Ongoing
    ''' Jobs / 2 New Jobs)". The ongoing count is shown even when it is zero.
    ''' </summary>
    Private Function AddJobTotals() As String


        Dim sFiles As String = pelritoUtils.GetMyJobDataFolder()
        Dim dirs() As String = IO.Directory.GetDirectories(sFiles)
        Dim newJobs As Integer
        Dim ongoingJobs As Integer
        Dim sFilePath As String
        Dim sJobFolder As String
        Dim sVal As String
        newJobs = 0
        ongoingJobs = 0


        For Each sJobFolder In dirs
            sFilePath = pelritoUtils.GetJobPath(IO.Path.GetFileName(sJobFolder))
            sVal = pelritoUtils.GetJobStatus(sFilePath)
            If sVal = "Ongoing" Then
                ongoingJobs = ongoingJobs + 1
            ElseIf sVal = "New" Then
                newJobs = newJobs + 1
            End If
        Next

        Dim sReturn As String = ""
        sReturn = "(" & ongoingJobs.ToString & " Ongoing Jobs"
        If newJobs > 0 Then
            sReturn = sReturn & " / " & newJobs.ToString & " New Jobs)"
        Else
            sReturn = sReturn & ")"
        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Sums unsent counts stored as text in .unsyncd files: the current job's path with its
    ''' extension swapped, plus every such file in the Outbox. For example, "4" plus Outbox files
    ''' holding "2" and "1" gives 7. A missing current file adds nothing.
    ''' </summary>
    Public Function CalcUnSyncedCounts() As Integer

        Dim sFileName As String = pelritoUtils.GetConfigSetting("CURRENTJOB")
        sFileName = IO.Path.ChangeExtension(sFileName, ".unsyncd")
        Dim iCount As Integer = 0
        Dim sCount As String = ""

        If IO.File.Exists(sFileName) Then
            sCount = pelritoUtils.ReadCompleteFile(sFileName)
            iCount = pelritoUtils.ToInt(sCount)
        End If

        'also get the data in the Outbox...
        For Each sFile As String In IO.Directory.GetFiles(pelritoUtils.GetMyDaldarixFolder & "\Outbox", "*.unsyncd")
            sCount = pelritoUtils.ReadCompleteFile(sFile)
            iCount += pelritoUtils.ToInt(sCount)

        Next

        Return iCount

    End Function

    ''' <summary>
    ''' Draws the message near the top-left of the picture, in black on ELTAREL mobile and white
    ''' otherwise.
    ''' </summary>
    Private Sub TopText(ByVal g As Graphics, ByVal sMsg As String)

        Dim iSize As Integer = picBtn.Height / 2
        Dim r As New Rectangle(picBtn.Width - iSize, 0, iSize, iSize)


        Dim cText As Color = Color.White
        If pelritoUtils.isELTARELMobile Then
            cText = Color.Black
        End If
        ' Numeric counts from the Sync branch gain a suffix, so "7" is drawn as "7 unsent
        ' form(s)"; job names, which contain "Job", are drawn as given.
        If Not sMsg.Contains("Job") Then
            sMsg = sMsg + " unsent form(s)"
        End If
        g.DrawString(sMsg, New Font("Tahoma", 8, FontStyle.Regular), New SolidBrush(cText), pelritoUtils.pixels(4), pelritoUtils.pixels(1))

    End Sub


    ''' <summary>
    ''' Draws a filled circle a quarter of the picture's height wide, inset two scaled pixels from
    ''' the top-right corner. Only the RGB channels are tested, so any fully black colour suppresses
    ''' it.
    ''' </summary>
    Private Sub CornerCircle(ByVal g As Graphics, ByVal c As Color)

        Dim iSize As Integer = picBtn.Height / 4

        If c.R = 0 And c.G = 0 And c.B = 0 Then Exit Sub

        Dim r As New Rectangle(picBtn.Width - iSize - pelritoUtils.pixels(2), pelritoUtils.pixels(2), iSize, iSize)

        g.FillEllipse(New SolidBrush(c), r)
        g.DrawEllipse(New Pen(Color.White, 2), r)

    End Sub

    ''' <summary>
    ''' W and H are spans in tiles and sColor is a colour name. The tile starts five tile widths off
    ''' the left edge, with TargetLeft and ScrollSpeed stored for the scroll-in. r = 99 marks the
    ''' bottom row (see GetRowPixel) with 3/4 height, and c = 99 the last column.
    ''' </summary>
    Public Sub ConfigureButton(ByVal r As Integer, ByVal c As Integer, _
                ByVal W As Integer, ByVal H As Integer, ByVal sColor As String, _
                ByVal sText As String, ByVal bScrollOut As Boolean, ByVal sCmd As String)


        _bRequestSymbolPreview = False

        If c = 99 Then
            If pelritoUtils.isLandscape AndAlso Not pelritoUtils.isSplitView Then 'Landscape
                c = 5
            Else
                c = 4
            End If
        End If

        Me.Top = GetRowPixel(r - 1)
        TargetLeft = GetColPixel(c - 1)
        Me.Width = GetTileWidth(W)

        ' In landscape, a tile in column 5 is widened by 32 scaled pixels.
        If c = 5 AndAlso pelritoUtils.isLandscape Then
            Me.Width += pelritoUtils.pixels(32)
        End If

        Me.Height = GetTileHeight(H)
        If r = 99 Then
            Me.Height = Me.Height * 3 / 4
        End If

        Me.BackColor = pelritoUtils.GetColorFromName(sColor)
        Me.Left = -Me.GetTileWidth(5)


        lblCaption.ForeColor = Color.White

        lblCaption.Text = sText
        LoadImage(sText)
        picBtn.BackColor = Me.BackColor

        lblCaption.Visible = True
        ' On the ELTAREL PC menu, black tiles show only their picture.
        If _bMGISSMENU And sColor = "Black" Then
            lblCaption.Visible = False
        End If
        ' Keeps the caption above the picture, which fills the tile on the ELTAREL menu.
        lblCaption.BringToFront()
        lblExtraText.Visible = False

        _sCornerMessage = ""
        _cLED = Color.Black

        _sCmd = sCmd

        ' Tiles are reconfigured repeatedly, and the JobManager and DoRecord/DoSelect branches
        ' change this font, so it is restored to 11 first.
        If lblExtraText.Font.Size <> 11 Then
            lblExtraText.Font = New Font(lblExtraText.Font.Name, 11, lblExtraText.Font.Style)
        End If

        lblExtraText.TextAlign = ContentAlignment.TopLeft
        lblExtraText.ForeColor = Color.White

        ' On ELTAREL PC, only the current job's name is shown, as a corner message. Otherwise
        ' sText moves to the extra label and the caption shows job totals; a "Farm" command
        ' relabels it Task Manager and resets the stored command to plain "JobManager".
        If sCmd.StartsWith("JobManager") Then
            If pelritoUtils.isELTARELMobile And pelritoUtils.isPC Then
                _sCornerMessage = "Job:" & IO.Path.GetFileNameWithoutExtension(pelritoUtils.GetConfigSetting("CURRENTJOB"))
            Else


                'Normal Daldarix menu
                lblExtraText.Text = sText
                lblExtraText.Visible = True
                lblExtraText.Left = pelritoUtils.pixels(72)

                ' Text over 25 characters on non-PC uses the smaller caption font.
                If sText.Length > 25 AndAlso Not pelritoUtils.isPC Then
                    lblExtraText.Font = lblCaption.Font
                End If

                lblExtraText.Width = Me.Width
                lblExtraText.Top = Me.GetTileHeight(1) / 6
                lblExtraText.Height = pelritoUtils.pixels(60)

                lblCaption.Text = "Job Manager " + AddJobTotals()

                LoadImage("Job Manager")

                If sCmd.Contains("Farm") Then

                    lblCaption.Text = "Task Manager " + AddJobTotals()
                    _sCmd = "JobManager"

                End If

            End If
        ElseIf sCmd = "GPS" Then 'Normal GPS menu
            ' The caption is fixed, and sText is centred in the extra label with a four-pixel
            ' inset on each side.
            lblCaption.Text = "GPS"
            lblExtraText.Visible = True
            lblExtraText.Text = sText
            lblExtraText.Left = pelritoUtils.pixels(4)
            lblExtraText.Top = Me.GetTileHeight(1) / 6
            lblExtraText.Width = Me.Width - lblExtraText.Left * 2
            lblExtraText.Height = pelritoUtils.pixels(60)
            lblExtraText.TextAlign = ContentAlignment.TopCenter
            If pelritoUtils.isELTARELMobile Then
                lblExtraText.Height = pelritoUtils.pixels(20)
                lblExtraText.ForeColor = Color.Black
                lblExtraText.BackColor = pelritoUtils.GetHeroColor
            End If

        ElseIf sCmd = "Sync" Then
            ' Both counts are shown only on tiles wider than one column; the cached-message count
            ' also requires _bShowWaitingMessages.
            If _bShowWaitingMessages Then
                Dim iWaitingForSync = pelritoUtils.GetFileCount(pelritoUtils.GetMyDaldarixFolder() & "\Cache", "*.msg")
                If iWaitingForSync > 0 And W > 1 Then
                    lblCaption.Text &= " (" & iWaitingForSync & " msgs)"
                End If
            End If
            Dim iWaitingForSend = CalcUnSyncedCounts()
            If iWaitingForSend > 0 And W > 1 Then
                _sCornerMessage = iWaitingForSend.ToString
            End If
        ElseIf sCmd.StartsWith("DoRecord") Or sCmd.StartsWith("DoSelect") Then
            'Enter Feature menu
            If W = 2 Then
                '2 wide 
                lblExtraText.Text = sText
                ' On two-wide tiles, the feature name moves into a small label to the right of the
                ' picture and the caption is cleared. Names over 10 characters move up, take the
                ' picture's height and, if they have no spaces, are split by InsertSpaces.
                lblExtraText.Font = New Font(lblExtraText.Font.Name, pelritoUtils.FixedFontSize(8), lblExtraText.Font.Style)
                lblExtraText.Visible = True
                lblExtraText.Left = pelritoUtils.pixels(80)
                lblExtraText.Width = Me.Width - lblExtraText.Left
                lblExtraText.Top = picBtn.Top + pelritoUtils.pixels(30)
                If sText.Length > 10 Then
                    If Not sText.Contains(" ") Then
                        lblExtraText.Text = InsertSpaces(sText)
                    End If
                    lblExtraText.Top = picBtn.Top + pelritoUtils.pixels(10)
                    lblExtraText.Height = picBtn.Height
                End If
                lblCaption.Text = ""

            End If
            ' Runs for every DoRecord/DoSelect tile, replacing the image loaded from sText with
            ' the symbol or the placeholder.
            LoadSymbologyPreview(sText)
        End If

        ' Example: TargetLeft 246 and Width 104 give a speed of 350 / 5 = 70, with a floor of 5.
        ScrollSpeed = (TargetLeft + Me.Width) / 5
        If ScrollSpeed < 5 Then ScrollSpeed = 5
        Me.Visible = True
        _bClicked = False
        gbScrollOut = bScrollOut
    End Sub

    ''' <summary>
    ''' A scroll-out button hides its picture, turns the hero colour and stays marked clicked; any
    ''' other button is unmarked. Either way, eClicked carries the command, the scroll-out flag and
    ''' the control name.
    ''' </summary>
    Private Sub mButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
        _bClicked = True
        If gbScrollOut Then
            picBtn.Visible = False
            Me.BackColor = pelritoUtils.GetHeroColor
        Else
            _bClicked = False
        End If
        RaiseEvent eClicked(_sCmd, gbScrollOut, Me.Name)
    End Sub

    ''' <summary>
    ''' Attached in New, on PC only.
    ''' </summary>
    Private Sub myLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mButton_Click(Me, e)
    End Sub

    Public Function isClicked() As Boolean
        Return _bClicked
    End Function

    ''' <summary>
    ''' Shows the picture only if one is loaded. While a placeholder is pending, it waits 0.1 s and
    ''' then requests the preview, passing the command without its first nine characters as the
    ''' feature name.
    ''' </summary>
    Public Sub ShowImage(ByVal bShow As Boolean)
        If bShow And Me.picBtn.Image IsNot Nothing Then
            picBtn.Visible = True
            If _bRequestSymbolPreview Then
                pelritoUtils.pauseForSecs(0.1)
                RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))
            End If
        Else
            picBtn.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Makes a text-only option tile without changing its position or image. Centred options are
    ''' light grey with black centred text; others are dark grey (64,64,64) with white left-aligned
    ''' text.
    ''' </summary>
    Public Sub ConfigureOptionButton(ByVal sText As String, ByVal bCentre As Boolean, ByVal sCmd As String)

        lblCaption.Visible = False

        lblExtraText.Visible = True
        lblExtraText.Text = sText
        _sCmd = sCmd
        If bCentre Then
            lblExtraText.Top = pelritoUtils.pixels(16)
            lblExtraText.ForeColor = Color.Black
            Me.BackColor = Color.LightGray
            lblExtraText.TextAlign = ContentAlignment.TopCenter
        Else
            lblExtraText.Top = pelritoUtils.pixels(10)
            lblExtraText.ForeColor = Color.White
            Me.BackColor = Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
            lblExtraText.TextAlign = ContentAlignment.TopLeft
        End If

    End Sub

    Private Sub picBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBtn.Click
        mButton_Click(sender, e)
    End Sub

    Private Sub picBtn_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picBtn.Paint

        ' The request is raised on every paint while the flag is set, and the handler receives
        ' picBtn by reference and the feature name, as ShowImage passes it.
        If _bRequestSymbolPreview Then
            RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))
        End If

        ' The corner message and then the LED are drawn over the picture on every paint, so both
        ' survive refreshes.
        If _sCornerMessage <> "" Then
            TopText(e.Graphics, _sCornerMessage)
        End If

        CornerCircle(e.Graphics, _cLED)

    End Sub

    Private Sub lblExtraText_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblExtraText.ParentChanged

    End Sub

    ''' <summary>
    ''' Sizes below 8 act as multipliers and larger ones as absolute point sizes; for example, a
    ''' size-10 font with iSize 2 becomes 20.
    ''' </summary>
    Private Function NewFontSize(ByVal f As Font, ByVal iSize As Integer) As Font
        If iSize < 8 Then iSize = f.Size * iSize
        Dim F2 As New Font(f.Name, iSize, f.Style)
        Return F2
    End Function

    ''' <summary>
    ''' Refreshes immediately so the circle appears or, with Black, disappears at once.
    ''' </summary>
    Public Sub SetLED(ByVal c As Color)
        _cLED = c
        picBtn.Refresh()
    End Sub

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        If pelritoUtils.isPC Then
            lblExtraText.Font = New Font("Tahoma", 18, FontStyle.Regular)
            lblExtraText.Height = pelritoUtils.pixels(64)
            AddHandler lblExtraText.Click, AddressOf myLabel_Click
        End If

        ' The default grid is a 116-pixel pitch with a 12-pixel gap, scaled for the display.
        BX = pelritoUtils.pixels(116)
        BY = pelritoUtils.pixels(116)
        BXG = pelritoUtils.pixels(12)

        If pelritoUtils.isELTARELMobile And pelritoUtils.isPC Then
            _bMGISSMENU = True
        End If


        If _bMGISSMENU Then
            ' The ELTAREL menu uses taller rows and a narrower gap.
            BY = pelritoUtils.pixels(124)
            BXG = pelritoUtils.pixels(4)
            ' The picture fills the whole tile on this menu.
            picBtn.Dock = DockStyle.Fill
            lblExtraText.ForeColor = Color.Black
        End If

    End Sub


End Class
