' Two-stage inventory test: the first Run call switches to the inventory test file and calls
' AtomicPositionUpdate. The second call reads the inventory model and passes the carried objects
' to CheckNotTwice. It then walks the actions of one carried object and fetches render modifiers
' for three others by id. Done is true after two calls.
Imports System.Collections
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client

Namespace Testing

Public Class InventoryTest1
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides Function GetName() As String
        Return "InventoryTest1"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("invtest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2
            'check the inventory model is as expected
            Dim inv As InventoryModel
            inv = CommandQueueClient.GetWorldServer().GetInventoryModel()

            ' Check for duplicates
            Dim carriedById As Collection
            carriedById = CheckNotTwice(inv.CarriedObjects)

            ' Objects are looked up by id string and the following calls use the results directly,
            ' so the test file must carry ids 102 and 108 to 110.
            Dim wo As WorldObject = inv.CarriedObjects.GetWO("102")
            Dim actions As PlayerActionSet = wo.GetActions()
            Dim actionEnum As IEnumerator = actions.GetEnumerator()

            While actionEnum.MoveNext()
                Dim action As PlayerAction = actionEnum.Current
                Dim parameters As Collection = action.Parameters()
                ' The VB Collection is 1-based, so Item(1) is each action's first parameter; an
                ' action with no parameters makes this index throw.
                Dim para1 As PlayerActionParameter = parameters.Item(1)
            End While

            Dim carriedItem As Item
            ' carriedItem is typed Item, so each object fetched into it must be an Item for the
            ' assignment to succeed.
            carriedItem = inv.CarriedObjects.GetWO("107")

            Dim rmList As Collections.Generic.LinkedList(Of RenderModifier)

            ' Items aren't modified and tested on the client, just current state, all done server side.

            carriedItem = inv.CarriedObjects.GetWO("108")
            rmList = carriedItem.GetRenderModifiers()

            carriedItem = inv.CarriedObjects.GetWO("109")
            rmList = carriedItem.GetRenderModifiers()

            carriedItem = inv.CarriedObjects.GetWO("110")
            rmList = carriedItem.GetRenderModifiers()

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
