' Wraps a PlayerAction in a per-use copy and keeps, keyed by id, the world objects its parameter
' values name. The constructor saves shallow clones for parameters that already have values.
' SetParameterValue saves more objects as values are set. GetSavedWO and ToString read them back
' from that store.
Imports AWEClientLibrary.WorldModel

Namespace Client
    Public Class PlayerActionInstance
        Inherits AWEClientLibrary.WorldModel.PlayerAction

#Region "CONSTRUCTOR"
        ''' <summary>
        ''' Keyed by world object id and only ever added to, so an object saved under an old value
        ''' stays after the parameter is given another id.
        ''' </summary>
        Private SavedWOs As New Collection

        Public Sub New(ByVal doThis As PlayerAction)
            ' The base copy constructor clones the action with its parameters, so values set on
            ' this instance leave the source PlayerAction unchanged.
            MyBase.New(doThis)

            If doThis.Parameters IsNot Nothing Then
                For Each Parameter As PlayerActionParameter In doThis.Parameters
                    If Parameter.HasValue Then
                        ' ParamValue holds a world object id, which is looked up on the world
                        ' server at construction time.
                        Dim wo As WorldObject = CommandQueueClient.GetWorldServer.GetWO(Parameter.ParamValue)
                        ' Keys must be unique, so an object is saved once even when two valued
                        ' parameters name the same id.
                        If Not SavedWOs.Contains(wo.GetId) Then
                            SavedWOs.Add(wo.ShallowClone, wo.GetId)
                        End If
                    End If
                Next
            End If
        End Sub

#End Region

        Public Sub SetParameterValue(ByVal paramKey As String, ByVal refWOId As String)
            ' Check if WO was already saved:
            GetParameter(paramKey).ParamValue = refWOId
            ' A reference already stored under this id is kept rather than replaced. Here the
            ' object GetWO returns is stored as is, without the ShallowClone the constructor uses.
            If Not SavedWOs.Contains(refWOId) Then
                SavedWOs.Add(CommandQueueClient.GetWorldServer.GetWO(refWOId), refWOId)
            End If
        End Sub

        Public Function GetSavedWO(ByVal id As String) As WorldObject
            ' Collection.Item throws for a key that was never added, so only ids saved by the
            ' constructor or SetParameterValue may be passed.
            Return CType(SavedWOs.Item(id), WorldObject)
        End Function

        Public Overrides Function ToString() As String
            Dim Ret As String = Me.Description + ": "
            If Parameters IsNot Nothing Then
                Dim counter As Integer = 0
                For Each Parameter As PlayerActionParameter In Parameters
                    If Parameter.HasValue Then
                        ' The separator goes before every name but the first. For example, two
                        ' valued parameters give "Description: nameA, nameB", with names from
                        ' GetNiceName of each saved object.
                        If counter > 0 Then
                            Ret += ", "
                        End If
                        Ret += GetSavedWO(Parameter.ParamValue).GetNiceName
                        counter = counter + 1
                    End If
                Next
            End If
            Return Ret
        End Function

    End Class
End Namespace
