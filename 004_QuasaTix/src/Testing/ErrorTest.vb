' Two-stage test around the error test file: the first Run call loads it through ChangeTestfile
' and AtomicPositionUpdate. The second call does no checks and only advances the counter, so that
' Done becomes true.
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client

Namespace Testing

Public Class ErrorTest
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides Function GetName() As String
        ' The reported name carries a trailing 1 that the class name lacks.
        Return "ErrorTest1"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("errortest.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2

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
