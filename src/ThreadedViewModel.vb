''' <summary>
''' Runs queued actions on one low-priority background thread, started by the constructor, and
''' reports IsBusy while a batch runs. PushAsyncAction enqueues under SyncObject. On each pass, the
''' thread moves the whole pending queue into a local queue under the lock, then invokes the actions
''' outside it. An action can therefore push more work without blocking, and that work runs in a
''' later pass. IsBusy is set before each action and cleared after a batch's last one, only while
''' running, and is raised on the worker thread. Dispose stops the loop, drains once more, joins,
''' then clears IsBusy.
''' </summary>
Public MustInherit Class ThreadedViewModel
    Inherits ViewModel
    Implements IDisposable

    Private ReadOnly AsyncQueue As New Queue(Of Action)
    Private AsyncThread As Threading.Thread
    Private ReadOnly SyncObject As New Object
    Private IsRunning As Boolean

    Public Sub New()
        StartAsyncThread()
    End Sub

    Private _IsBusy As Boolean
    Public ReadOnly Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
    End Property

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        StopAsyncThread()
    End Sub

    Protected Sub PushAsyncAction(action As Action)
        SyncLock SyncObject
            AsyncQueue.Enqueue(action)
        End SyncLock
    End Sub

    Private Sub ExecuteAsyncActions()
        Dim Queue As New Queue(Of Action)
        SyncLock SyncObject
            If AsyncQueue.Count = 0 Then Exit Sub

            Do While AsyncQueue.Count > 0
                Queue.Enqueue(AsyncQueue.Dequeue)
            Loop
        End SyncLock

        Do While Queue.Count > 0
            If IsRunning Then SetField(_IsBusy, True, NameOf(IsBusy))
            Queue.Dequeue.Invoke
            If Queue.Count = 0 AndAlso IsRunning Then SetField(_IsBusy, False, NameOf(IsBusy))
        Loop
    End Sub

    Private Sub StartAsyncThread()
        IsRunning = True
        AsyncThread = New Threading.Thread(Sub()
                                               Do While IsRunning
                                                   ExecuteAsyncActions()
                                               Loop
                                               ExecuteAsyncActions()
                                           End Sub) With {.Priority = Threading.ThreadPriority.Lowest, .IsBackground = True}
        AsyncThread.Start
    End Sub

    Private Sub StopAsyncThread(Optional immediate As Boolean = False)
        IsRunning = False

        If immediate Then
            AsyncThread.Abort
        Else
            AsyncThread.Join
            AsyncThread = Nothing
        End If

        SetField(_IsBusy, False, NameOf(IsBusy))
    End Sub
End Class
