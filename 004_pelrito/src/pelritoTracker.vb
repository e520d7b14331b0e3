Imports System.Net
Imports System.Threading

Namespace Global.pelritoTracker

    ''' <summary>Carries the tracker server's answer to one request.</summary>
    Public Class QueueChangedEventArgs
        Inherits EventArgs
        Public sStatus As String
    End Class

    ''' <summary>
    ''' Sends requests to the tracker server one at a time on a background thread, in the order
    ''' they were posted. A request stays queued until the server answers it; each answer raises
    ''' QueueChanged on the thread that created the Tracker (the forms' thread).
    ''' </summary>
    Public Class Tracker
        Public Event QueueChanged As EventHandler

        Private _sServer As String = ""
        Private ReadOnly _queue As New Queue(Of String)
        Private _bSending As Boolean = False
        ' Made on the thread that creates the Tracker (the forms' thread); answers are raised there.
        Private ReadOnly _invoker As New Control

        Public Sub New()
            _invoker.CreateControl()
        End Sub

        Public Sub SetServer(ByVal sURL As String)
            _sServer = sURL.TrimEnd("/"c)
        End Sub

        Public Sub PostURL(ByVal sURL As String)
            SyncLock _queue
                _queue.Enqueue(sURL)
                If _bSending Then Return
                _bSending = True
            End SyncLock
            Dim t As New Thread(AddressOf SendQueue)
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub SendQueue()
            Do
                Dim sURL As String
                SyncLock _queue
                    If _queue.Count = 0 Then
                        _bSending = False
                        Return
                    End If
                    sURL = _queue.Peek()
                End SyncLock
                Dim sAnswer As String
                Try
                    Using wc As New WebClient
                        sAnswer = wc.DownloadString(_sServer & sURL)
                    End Using
                Catch
                    ' Not sent: kept at the head of the queue and tried again.
                    Thread.Sleep(5000)
                    Continue Do
                End Try
                SyncLock _queue
                    _queue.Dequeue()
                End SyncLock
                Dim args As New QueueChangedEventArgs
                args.sStatus = sAnswer
                _invoker.BeginInvoke(New MethodInvoker(Sub() RaiseEvent QueueChanged(Me, args)))
            Loop
        End Sub
    End Class

End Namespace
