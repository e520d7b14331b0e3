''' <summary>
''' Posts an alert to a tracker server and posts it again on a timer until the server acknowledges
''' it or the user aborts. Loading creates the tracker and starts the timer, and SendAlertMessage
''' stores the query text and posts it once. A reply of ACK:999, or a confirmed abort, runs
''' CloseSendDown, which removes the cached alert files, stops the timer and sets bAcked for the
''' polling caller.
''' </summary>
Public Class frmSendAlert

    ''' <summary>
    ''' Public so the caller's wait loop can poll it; only CloseSendDown sets it True, and each post
    ''' resets it to False.
    ''' </summary>
    Public bAcked As Boolean = False
    Private _myTracker As pelritoTracker.Tracker
    Private _bTrackingEnabled As Boolean = False
    Private _sMsg As String

    Private Sub CloseSendDown()

        Dim sActPath As String = ""

        ' Removing both cache files keeps the next launch from posting the alert again or counting
        ' toward a new one.
        sActPath = pelritoUtils.GetMyDaldarixFolder & "\Cache\alert.act"
        If System.IO.File.Exists(sActPath) Then System.IO.File.Delete(sActPath)

        sActPath = pelritoUtils.GetMyDaldarixFolder & "\Cache\alert.cnt"
        If System.IO.File.Exists(sActPath) Then System.IO.File.Delete(sActPath)

        Me.TimerRepeatSend.Enabled = False
        Me.bAcked = True
    End Sub

    Private Sub TrackerResponce(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim args As pelritoTracker.QueueChangedEventArgs = e
            ' Requires at least two characters after ACK:, so for ACK:999 the text from index 4 is
            ' 999, the same msgId the alert carries.
            If args.sStatus.StartsWith("ACK:") AndAlso args.sStatus.Length > 5 Then
                Dim sCMD As String = args.sStatus.Substring(4)
                If sCMD = "999" Then
                    CloseSendDown()
                End If
            End If
        Catch
            MessageBox.Show("Responce Err")
        End Try
    End Sub

    Private Sub initTracking()
        _myTracker = New pelritoTracker.Tracker()
        Dim sServer As String = pelritoUtils.GetConfigSetting("TRACKERSERVER")
        ' The reply handler is attached only when a server is configured.
        If sServer <> "" Then
            _bTrackingEnabled = True
            _myTracker.SetServer(sServer)
            AddHandler _myTracker.QueueChanged, New EventHandler(AddressOf TrackerResponce)
        End If
    End Sub

    Private Sub SendNow()
        bAcked = False
        _myTracker.PostURL("/Tracker/kmobileAlert?" & _sMsg)
    End Sub

    Public Sub SendAlertMessage(ByVal sMsg As String)
        Me._sMsg = sMsg
        SendNow()

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        initTracking()
        TimerRepeatSend.Enabled = True

    End Sub

    Private Sub TimerRepeatSend_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRepeatSend.Tick
        ' A resend happens once every Maximum ticks, and the bar restarts from zero after each
        ' one.
        myProgress.Value += 1
        If myProgress.Value = myProgress.Maximum Then 'resend
            myProgress.Value = 0
            SendNow()
        End If
    End Sub

    Private Sub frmSendAlert_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Static keeps the count between clicks, so four presses in a row in the top eighth of the
        ' app area bring up the abort prompt, and any press lower down resets the count.
        Static iCount As Integer = 0
        If e.Y < pelritoUtils.GetAppArea(True) / 8 Then
            iCount += 1
        Else
            iCount = 0
        End If
        If iCount > 3 Then
            If MessageBox.Show("Abort?", "k-mobile", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                CloseSendDown()
            End If
        End If
    End Sub
End Class
