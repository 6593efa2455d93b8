Imports System.Collections.Generic

''' <summary>
''' Runs jobs in FIFO order, one at a time, on a single thread-pool worker that is started on
''' demand.
''' </summary>
Public Class JobQueue
    Private queueLock As Object
    Private queue As Queue(Of IJob)
    Private state As ExecutorState
    Private name As String

    Public Sub New(ByVal name As String)
        Me.name = name
        queueLock = New Object
        queue = New Queue(Of IJob)
        state = ExecutorState.STOPPED
    End Sub

    Public Sub EnqueueJob(ByVal job As IJob)
        SyncLock queueLock
            queue.Enqueue(job)
            ' State and queue share one lock, so at most one worker runs. A job enqueued after the
            ' worker sets STOPPED starts a new worker, so no job is left waiting.
            If state = ExecutorState.STOPPED Then
                state = ExecutorState.RUNNING
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf JobExecutor, Nothing)
            End If
        End SyncLock
    End Sub

    Private Sub JobExecutor(ByVal useless As Object)
        Dim job As IJob = Nothing
        Dim ending As Boolean = False

        Do
            SyncLock queueLock
                ' Only this worker dequeues, and it loops only while items remain, so this always
                ' takes a new job.
                If (queue.Count > 0) Then
                    job = queue.Dequeue()
                End If
            End SyncLock

            If (job IsNot Nothing) Then
                ' Runs outside the lock so that a long job does not block EnqueueJob. A job that
                ' throws must not end the worker, or the state stays RUNNING and no job runs again.
                Try
                    job.Execute()
                Catch ex As Exception
                End Try
            End If

            SyncLock queueLock
                If (queue.Count = 0) Then
                    state = ExecutorState.STOPPED
                    ending = True
                End If
            End SyncLock
        Loop Until ending
    End Sub


    Private Enum ExecutorState
        STOPPED
        RUNNING
    End Enum
End Class
