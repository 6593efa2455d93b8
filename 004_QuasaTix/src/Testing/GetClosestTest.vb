' Two-stage environment test: the first Run call switches to the environment test file and calls
' AtomicPositionUpdate. The second call asks the environment model for the closest object of three
' types to one fixed position and counts all world objects. Done is true after two calls.
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Types
Imports AWEClientLibrary.Client

Namespace Testing

Public Class GetClosestTest
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("envtest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        ' The GetWOType call with no argument supplies the general world-object type, which is
        ' queried alongside the trousers and ring types.
        If (RunCount = 1) Then
            ' STAGE 2
            'check the environment model is as expected
            Dim worldObjType As WorldObjectType = TypeSystem.GetWOType()
            Dim trouserType As WorldObjectType = TypeSystem.GetWOType("TROUSERS")
            Dim ringType As WorldObjectType = TypeSystem.GetWOType("RING")

            ' The position is built from coordinate strings, and the same position and the same
            ' True flag are used for all three closest-object queries.
            Dim position As New ZalleRex.TemporaryPosition("9.0", "57.0")
            Dim woPtr As WorldObject = CommandQueueClient.GetWorldServer().GetEnvironmentModel.GetClosestOfType(worldObjType, position, True)
            Dim woTrouserPtr As WorldObject = CommandQueueClient.GetWorldServer().GetEnvironmentModel.GetClosestOfType(trouserType, position, True)
            Dim woRingPtr As WorldObject = CommandQueueClient.GetWorldServer().GetEnvironmentModel.GetClosestOfType(ringType, position, True)

            Dim count As Integer = 0
            Dim wo As WorldObject

            ' The count is taken by enumeration, so WorldObjects only needs to be enumerable.
            For Each wo In CommandQueueClient.GetWorldServer().GetEnvironmentModel.WorldObjects
                count += 1
            Next

        End If
        RunCount += 1
    End Sub

    Public Overrides Function GetName() As String
        Return "GetClosestTest / Environment"
    End Function

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunCount >= 2)
        End Get
    End Property
End Class
End Namespace
