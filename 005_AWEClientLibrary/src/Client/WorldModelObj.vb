' Holds the client's environment and inventory models and resolves world object ids across both.
' Either model may be unset.
Namespace Client

    Public Class WorldModelObj
        Private Env As WorldModel.EnvironmentModel
        Private Inv As WorldModel.InventoryModel

        Public Sub New()
        End Sub

        Public Property Environment() As WorldModel.EnvironmentModel
            Get
                Return Env
            End Get
            Set(ByVal Value As WorldModel.EnvironmentModel)
                Env = Value
            End Set
        End Property

        Public Property Inventory() As WorldModel.InventoryModel
            Get
                Return Inv
            End Get

            Set(ByVal Value As WorldModel.InventoryModel)
                Inv = Value
            End Set
        End Property

        ''' <summary>
        ''' Carried objects are searched first, so an id present in both models yields the inventory
        ''' copy. The environment is consulted only when that lookup gives Nothing, and Nothing is
        ''' returned when neither model is set or neither has the id.
        ''' </summary>
        Public Function WorldGetWO(ByVal id As String) As WorldModel.WorldObject
            Dim result As WorldModel.WorldObject = Nothing
            If Inv IsNot Nothing Then
                result = Inv.CarriedObjects.GetWO(id)
            End If
            If result Is Nothing Then
                If Env IsNot Nothing Then
                    result = Env.WorldObjects.GetWO(id)
                End If
            End If
            Return result
        End Function

    End Class

End Namespace
