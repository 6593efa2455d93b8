' Two-stage test driven by repeated calls to Run. The first call switches the configuration to the
' airnotes test file and calls AtomicPositionUpdate, and the second call reads the airnotes model.
' Done becomes true once Run has been called twice.
Imports System.Collections
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client

Namespace Testing

Public Class AirnoteTest
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunCount > 1)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "AirnoteTest"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("airnotestest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2
            'check the airnotes model is as expected
            Dim airnotemodel As AirnotesModel = CommandQueueClient.GetConfigurationInstance().GetAirnotes
            Dim notes As ArrayList = airnotemodel.AirNotes

            ' The model must hold at least three notes, or the ArrayList index throws
            ' ArgumentOutOfRangeException.
            Dim note As MessageModel = notes(0)
            note = notes(1)
            note = notes(2)

        End If
        ' The counter is advanced after the stage checks, so each call runs exactly one stage.
        RunCount += 1
    End Sub

End Class
End Namespace
