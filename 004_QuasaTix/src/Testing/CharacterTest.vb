' Two-stage test: the first Run call switches to the character test file and calls
' AtomicPositionUpdate, and the second fetches the player character model from the world server.
' Done is true after two calls.
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client

Namespace Testing

Public Class CharacterTest
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides Function GetName() As String
        Return "CharacterTest"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("chartest.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        ' PC is passed ByVal, so the model fetched in this stage replaces only the local
        ' reference, not the caller's.
        If (RunCount = 1) Then
            ' STAGE 2
            'check the character model is as expected
            PC = CommandQueueClient.GetWorldServer().GetPCModel()

        End If
        RunCount += 1
    End Sub

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunCount >= 2)
        End Get
    End Property
End Class
End Namespace
