' Four-stage message history test in which each Run call performs one stage, keyed on RunCount.
' RunCount is advanced only at the end of Run, so the separate If blocks never run twice in one
' call. Stages 1 to 3 each end by switching to the next msgtest file and calling
' AtomicPositionUpdate, and stages 2 to 4 first read the history list. Done is true after four
' calls.
Imports System.Collections
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client

Namespace Testing

''' <summary>
''' Download xml messages 1 by 1 and check the values in the history
''' </summary>
''' <remarks></remarks>
Public Class MessageHistoryTest
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides Function GetName() As String
        Return "MessageHistoryTest"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("msgtest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2
            'check the message history is as expected
            Dim history As ArrayList
            history = CommandQueueClient.GetWorldServer().GetMsgHistory().GetHistory()
            ' Stage 2 needs at least three history entries, because indexing past the end throws
            ' ArgumentOutOfRangeException; each entry is converted to MessageModel as it is read.
            For index As Integer = 0 To 2
                Dim msg As MessageModel = history(index)
                If index = 2 Then
                End If
                If index = 1 Then
                End If
                If index = 0 Then
                End If
            Next
            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("msgtest2.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 2) Then
            ' STAGE 3
            'check the message history is as expected
            Dim history As ArrayList
            history = CommandQueueClient.GetWorldServer().GetMsgHistory().GetHistory()
            ' After the second file, only the first history entry is read.
            Dim msg As MessageModel = history(0)
            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("msgtest3.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()


        End If
        If (RunCount = 3) Then
            ' STAGE 4
            'check the message history is as expected
            Dim history As ArrayList
            history = CommandQueueClient.GetWorldServer().GetMsgHistory().GetHistory()
            ' After the third file, the history must hold at least six entries.
            For index As Integer = 0 To 5
                Dim msg As MessageModel = history(index)
                If index = 0 Then
                End If
                If index = 1 Then
                End If
                If index = 2 Then
                End If
                If index = 3 Then
                    ' The fourth entry is searched for a SolveRiddle action, and the result is
                    ' then used to fetch its answer parameter.
                    Dim action As PlayerAction = msg.Actions.GetAction("SolveRiddle")
                    Dim param As PlayerActionParameter = action.GetParameter("answer")
                End If
                If index = 4 Then
                End If
                If index = 5 Then
                End If
            Next

        End If
        RunCount += 1
    End Sub

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            ' True once Run has been called four times, after stage 4.
            Return (RunCount > 3)
        End Get
    End Property
End Class
End Namespace
