''' <summary>
''' Acts either as a blocking question dialog or as a non-blocking function menu. askQuestion lays
''' out the question label and one numbered button per option, or a list with an Accept button when
''' there are more options than allowed buttons (4, or 7 on PC). It then polls until a button click
''' stores an answer in the shared response field. popupMenu instead tags each button with its own
''' text and returns at once, so a click raises ePopupOption with that text. The click handler
''' serves both modes and hides the control afterwards.
''' </summary>
Public Class mPopup
    ''' <summary>
    ''' Holds -999 while a question is unanswered, otherwise the 1-based number of the chosen
    ''' option.
    ''' </summary>
    Private _mResponce As Integer
    Public Event ePopupOption(ByVal sOption As String)

    Private Function WaitForAnswer() As Integer
        _mResponce = -999
        ' The tap that asked still holds the mouse capture; taking and letting it go frees the answer buttons.
        Me.Capture = True : Me.Capture = False
        ' askQuestion does not return until the click handler replaces the -999 marker, checking
        ' every tenth of a second.
        Do
            pauseForSecs(0.1)
        Loop While _mResponce = -999
        Return _mResponce
    End Function

    ''' <summary>
    ''' Set to True only when the last question used the list layout.
    ''' </summary>
    Private _bBig As Boolean = False
    Private Sub PositionControl(ByVal bAsQuestion As Boolean)
        If bAsQuestion Then
            Me.Top = pixels(40)
            Me.Left = pixels(40)
            ' Leaves the same margin on both sides of the parent, so the question fills the parent
            ' minus a border.
            Me.Width = Me.Parent.Width - (Me.Left * 2)
            Me.Height = Me.Parent.Height - (Me.Top * 2)
            ' On a wide PC area the box is fixed at 480 and centred: with an area of 800, Left
            ' grows by (800 - 480) / 2 = 160.
            If isPC() And GetAppArea(False) > 600 Then
                Me.Width = 480
                Me.Left = Me.Left + (GetAppArea(False) - 480) / 2
            End If
        Else
            Me.Left = 0
            ' The menu takes three quarters of the parent width, or three eighths on PC.
            Me.Width = Me.Parent.Width * 3 / 4
            If isPC() Then
                Me.Width = Me.Width / 2
            End If
        End If
    End Sub

    Public Function askQuestion(ByVal sQuestion As String, ByVal sOptions As String) As Integer
        Dim i As Integer = 0
        Dim ctlC As Control
        Dim cmdC As mButton
        Dim iTop As Integer
        Dim iNumOptions As Integer
        Dim iMaxButtons As Integer
        Dim iWidest As Integer
        Dim sLine As String

        lblQuestion.Text = sQuestion
        lblQuestion.Visible = True

        lblTitle.Text = " " & GetAppName() & " question"
        lblTitle.BackColor = GetHeroColor()
        ' Option count is the comma count plus one, so "Yes,No,Cancel" gives 3.
        iNumOptions = getCharCount(sOptions, ",") + 1

        PositionControl(True)

        _bBig = False
        lstOptions.Visible = False

        iMaxButtons = 4
        iWidest = 0

        If isPC() Then iMaxButtons = 7

        If iNumOptions <= iMaxButtons Then
            ' Buttons are filled in the order Me.Controls lists them, and i counts only mButton
            ' controls; the tag i + 1 becomes the answer.
            For Each ctlC In Me.Controls
                If ctlC.Name.StartsWith("mButton") Then
                    cmdC = ctlC
                    sLine = getCSVField(i, sOptions, ",")

                    If sLine <> "" Then
                        cmdC.ConfigureOptionButton(sLine, True, i + 1)
                        cmdC.Height = pixels(80)
                        cmdC.Visible = True
                        cmdC.Left = pixels(10)
                        cmdC.Width = Me.Width - (cmdC.Left * 2)
                        ' Stacks buttons up from the bottom: with 3 options, the first sits 3
                        ' button-plus-10 steps above the bottom and the last sits one step above
                        ' it.
                        cmdC.Top = Me.Height - ((iNumOptions - i) * (cmdC.Height + 10))
                        If i = 0 Then iTop = cmdC.Top
                    Else
                        ctlC.Visible = False
                    End If
                    i = i + 1
                End If
            Next
            ' The label then fills the space above the first button.
            lblQuestion.Height = iTop - lblQuestion.Top - 5
        Else
            lstOptions.SelectedIndex = -1
            lstOptions.Visible = True
            lstOptions.Items.Clear()
            If isPC() Then lstOptions.Font = New System.Drawing.Font("Tahoma", 28.0!, FontStyle.Regular)

            For i = 0 To iNumOptions - 1
                sLine = getCSVField(i, sOptions, ",")
                lstOptions.Items.Add(sLine)
                If sLine.Length > iWidest Then iWidest = sLine.Length
            Next

            ' On PC, options longer than 16 characters double the width, and Left moves back by
            ' half the old width to keep the box centred.
            If iWidest > 16 And isPC() Then
                Me.Left = Me.Left - (Me.Width / 2)
                Me.Width = Me.Width + Me.Width
            End If

            ' Tag 99 marks Accept; the click handler turns it into the list selection.
            mButton1.ConfigureOptionButton("Accept", True, 99)
            mButton1.Height = pixels(80)
            mButton1.Visible = True
            mButton1.Left = pixels(10)
            mButton1.Width = Me.Width - (mButton1.Left * 2)
            mButton1.Top = Me.Height - (mButton1.Height + 10)
            lstOptions.Left = mButton1.Left
            lstOptions.Width = mButton1.Width
            lstOptions.Height = mButton1.Top - lstOptions.Top - 10
            mButton2.Visible = False
            mButton3.Visible = False
            mButton4.Visible = False
            mButton5.Visible = False
            mButton6.Visible = False
            mButton7.Visible = False
            mButton8.Visible = False
            mButton9.Visible = False

            _bBig = True

            lstOptions.BringToFront()
        End If
        Me.BringToFront()
        Me.Visible = True

        Return WaitForAnswer()
    End Function


    Public Sub popupMenu(ByVal sOptions As String, ByVal iBottom As Integer)

        Dim i As Integer = 0
        Dim ctlC As Control
        Dim cmdC As mButton
        Dim iTop As Integer
        Dim sLine As String

        lblQuestion.Visible = False
        lstOptions.Visible = False

        PositionControl(False)
        Me.BringToFront()

        lblTitle.Text = " Select Function"
        lblTitle.BackColor = GetHeroColor()
        pauseForSecs(0.1)

        For Each ctlC In Me.Controls
            If ctlC.Name.StartsWith("mButton") Then
                cmdC = ctlC
                sLine = getCSVField(i, sOptions, ",")
                If sLine <> "" Then
                    ' The option text is the button's function, so a click is raised as
                    ' ePopupOption rather than stored as an answer.
                    cmdC.ConfigureOptionButton(sLine, False, sLine)
                    cmdC.Height = pixels(60)
                    cmdC.Left = pixels(-5)
                    cmdC.Width = Me.Width + pixels(10)
                    cmdC.Visible = True
                    ' Buttons stack down from under the title, each overlapping the one above by
                    ' one pixel.
                    cmdC.Top = lblTitle.Height + (i * (cmdC.Height - 1))
                    iTop = cmdC.Top + cmdC.Height
                Else
                    ctlC.Visible = False
                End If
                i = i + 1
            End If
        Next

        ' Height ends at the last visible button, and Top is chosen so the menu's bottom edge sits
        ' at iBottom.
        Me.Height = iTop
        Me.Top = iBottom - Me.Height
        Me.Visible = True


    End Sub

    Private Sub mPopup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click

    End Sub

    Private Sub mButton1_eClicked(ByVal sFuction As String, ByVal bScroll As Boolean, ByVal sSenderName As String) Handles mButton1.eClicked, mButton2.eClicked, mButton3.eClicked, mButton4.eClicked, mButton5.eClicked, mButton6.eClicked, mButton7.eClicked, mButton8.eClicked, mButton9.eClicked
        ' Text of at most two characters that converts to a positive number is read as a question
        ' answer tag; any other text is a menu function.
        If sFuction.Length <= 2 AndAlso ToInt(sFuction) > 0 Then
            Dim i As Integer = Convert.ToInt16(sFuction)
            If i = 99 Then
                If lstOptions.SelectedIndex = -1 Then
                    ' Accept with nothing selected keeps the popup visible, so the wait keeps
                    ' going.
                    Exit Sub
                Else
                    _mResponce = lstOptions.SelectedIndex + 1
                End If
            Else
                _mResponce = i
            End If
        Else
            RaiseEvent ePopupOption(sFuction)
        End If
        ' Hiding happens for every handled click except an empty Accept.
        Me.Visible = False
    End Sub


    Private Sub lblQuestion_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblQuestion.ParentChanged

    End Sub

    Private Sub mButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButton1.Click

    End Sub
End Class
