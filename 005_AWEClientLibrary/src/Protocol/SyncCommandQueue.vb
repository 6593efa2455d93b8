Namespace Protocol
    ''' <summary>This class encapsulates a queue with the added functionalitiy, synchronized access from
    ''' multiple threads.</summary>
    Public Class SyncCommandQueue
        Private QueueLockObject As Object = New Object()
        ''' <summary>
        ''' CommandQueue holds every command in send order. UserCommandQueue mirrors only the
        ''' user-triggered ones, in the same order, so its head is always the oldest user command
        ''' still in CommandQueue.
        ''' </summary>
        Private CommandQueue As Queue
        Private UserCommandQueue As Queue
        Private heartbeatCommand As UpdatePosCommand
        Private peeked As Boolean = False
        Private qObserver As QueueObserver

        Public Sub New(ByVal qObserver As QueueObserver)
            Me.qObserver = qObserver
            CommandQueue = New Queue()
            UserCommandQueue = New Queue()
        End Sub

        Public Sub SyncClear()
            SyncLock QueueLockObject
                CommandQueue.Clear()
                UserCommandQueue.Clear()
                qObserver.NotifyUserCommands(GetUsrCmndIds())
            End SyncLock
        End Sub

        ''' <summary>The "Heartbeat Command" is always appended at the end of the queue,
        ''' thus giving this command a fixed point in time, when it will be next sent.
        ''' </summary>
        Public Property SyncHeartbeatCmnd() As UpdatePosCommand
            Get
                SyncLock QueueLockObject
                    Return heartbeatCommand
                End SyncLock
            End Get
            Set(ByVal Value As UpdatePosCommand)
                SyncLock QueueLockObject
                    heartbeatCommand = Value
                End SyncLock
            End Set
        End Property

        Public Function SyncEnqueueCommand(ByVal c As ServerCommand) As Boolean
            Dim success As Boolean = False
            SyncLock QueueLockObject
                ' Non-user commands are always accepted. User commands are refused once three are
                ' pending, and the caller then gets False.
                If UserCommandQueue.Count < 3 Or Not c.IsUserTriggered() Then
                    CommandQueue.Enqueue(c)
                    If c.IsUserTriggered() Then
                        'only the number of the last three user commads are cient-influnced commands,
                        'so only these three must be visible to the view.
                        UserCommandQueue.Enqueue(c)
                        ' The observer is notified while the lock is held, so it sees the list as
                        ' it stands after this enqueue.
                        qObserver.NotifyUserCommands(GetUsrCmndIds())
                    End If
                    success = True
                End If
            End SyncLock
            Return success
        End Function

        ''' <summary>This method makes sure that a command, made visible via the peek() command is
        ''' never removed (via dequeue) in a different place of the stack than it is shown
        ''' by the peek() directive. In all other cases, peek() returns the same object as well as
        ''' the next dequeue command.</summary>
        Public Function SyncPeek() As ServerCommand
            Dim result As ServerCommand = Nothing
            SyncLock QueueLockObject
                peeked = True
                ' Queue.Peek throws InvalidOperationException on an empty queue, so callers need a
                ' non-empty queue.
                result = CType(CommandQueue.Peek(), ServerCommand)
            End SyncLock
            Return result
        End Function

        Public Function SyncDequeueCommand() As ServerCommand
            Dim result As ServerCommand = Nothing
            SyncLock QueueLockObject
                ' Throws InvalidOperationException when the queue is empty, as Queue.Dequeue does.
                result = CType(CommandQueue.Dequeue(), ServerCommand)
                If result.IsUserTriggered() Then
                    ' Both queues keep user commands in the same order, so the command just
                    ' dequeued is the head of UserCommandQueue.
                    UserCommandQueue.Dequeue()
                    qObserver.NotifyUserCommands(GetUsrCmndIds())
                End If
                peeked = False
            End SyncLock
            Return result
        End Function

        ''' <summary>Enqueues the heartbeat <code>UpdatePosCommand</code> at the end
        ''' of the Command Queue.</summary>
        Public Function SyncEnqueueHeartbeat() As Boolean
            Dim enqueued As Boolean = False
            SyncLock QueueLockObject
                If Not heartbeatCommand Is Nothing Then
                    ' The same heartbeat object is appended on every call, so several references
                    ' to it can sit in the queue at once. UpdatePosCommand reports itself as not
                    ' user triggered, so it never counts toward the cap.
                    CommandQueue.Enqueue(heartbeatCommand)
                    enqueued = True
                End If
            End SyncLock
            Return enqueued
        End Function

        ''' <summary>Returns the current number of elements within the command queue.</summary>
        Public Function SyncCount() As Integer
            Dim count As Integer = 0
            SyncLock QueueLockObject
                count = CommandQueue.Count
            End SyncLock
            Return count
        End Function

        ''' <summary>Not synchronized.
        ''' Use only while holding the queue lock.</summary>
        Private Function GetUsrCmndIds() As String()
            ' Three slots match the cap in SyncEnqueueCommand, so i never passes 2. Unused slots
            ' stay empty strings; one pending unequip gives {"unequip", "", ""}.
            Dim tempQueue() As String = {"", "", ""}

            Dim i As Integer = 0
            Dim currentCommand As ServerCommand
            For Each currentCommand In UserCommandQueue
                tempQueue(i) = currentCommand.GetCommandId()
                i += 1
            Next

            Return tempQueue
        End Function


    End Class

End Namespace
