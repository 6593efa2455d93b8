' Describes one slot of a player action: its id, the world object type it needs, an optional
' range, a set restriction on where the object may come from, and a value that holds a world
' object id once chosen. Only the value can change after construction. Clone copies every field,
' so cloned actions can be filled in independently.
Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Encapsulation of a server default object.
    ''' </summary>
    ''' <remarks>
    '''   This is neither a singleton nor an abstract class.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerActionParameter
        Private Id As String
        Private PType As Types.WorldObjectType
        Private Range As Double
        Private ModelSet As SetRestriction
        Private Value As String

        ''' <summary>
        ''' Numeric values are fixed explicitly. ParseSetRestriction and SetRestrictionString
        ''' convert to and from the upper-case protocol text.
        ''' </summary>
        Public Enum SetRestriction
            Everywhere = 0
            Environment = 1
            Inventory = 2
        End Enum

        ''' <summary>
        ''' Only the exact texts "ENVIRONMENT" and "INVENTORY" are mapped. Anything else, Nothing
        ''' included, gives Everywhere.
        ''' </summary>
        Public Shared Function ParseSetRestriction(ByVal s As String) As SetRestriction
            Dim ret As SetRestriction = SetRestriction.Everywhere
            If (s = "ENVIRONMENT") Then
                ret = SetRestriction.Environment
            End If
            If (s = "INVENTORY") Then
                ret = SetRestriction.Inventory
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Inverse of ParseSetRestriction. Everywhere and any value outside the enum both give
        ''' "EVERYWHERE".
        ''' </summary>
        Public Shared Function SetRestrictionString(ByVal sr As SetRestriction) As String
            Dim ret As String = "EVERYWHERE"
            If (sr = SetRestriction.Environment) Then
                ret = "ENVIRONMENT"
            End If
            If (sr = SetRestriction.Inventory) Then
                ret = "INVENTORY"
            End If
            Return ret
        End Function

        Public Sub New(ByVal ParameterId As String, ByVal ParameterType As Types.WorldObjectType, _
                        ByVal ParameterRange As Double, ByVal ParameterSet As SetRestriction, _
                        Optional ByVal ParameterValue As String = "")
            Id = ParameterId
            PType = ParameterType
            Range = ParameterRange
            ModelSet = ParameterSet
            Value = ParameterValue
        End Sub

        Public ReadOnly Property ParamId() As String
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property ParamType() As Types.WorldObjectType
            Get
                Return PType
            End Get
        End Property

        ''' <summary>
        ''' Zero or negative ranges count as unranged. The factory stores 0 when the range attribute
        ''' is missing or cannot be parsed.
        ''' </summary>
        Public ReadOnly Property IsRanged() As Boolean
            Get
                Return Range > 0
            End Get
        End Property

        Public ReadOnly Property ParamRange() As Double
            Get
                Return Range
            End Get
        End Property

        Public ReadOnly Property ParamSet() As SetRestriction
            Get
                Return ModelSet
            End Get
        End Property

        Public Property ParamValue() As String
            Get
                Return Value
            End Get
            Set(ByVal Value As String)
                Me.Value = Value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing value also counts as empty, since VB compares Nothing equal to an empty
        ''' string.
        ''' </summary>
        Public Function HasValue() As Boolean
            Return (Value <> "")
        End Function
        Public Overrides Function ToString() As String
            Dim msg As String = "*Parameter " + Id + " requiring type " + PType.GetId + vbCrLf
            If Me.HasValue Then
                msg += "*Its value is " + Value + vbCrLf
            End If
            ' Prints the enum member name, such as Inventory, not the protocol text from
            ' SetRestrictionString.
            msg += "It is restricted to set: " + ModelSet.ToString
            Return msg
        End Function

        Public Function Clone() As PlayerActionParameter
            ' The value is passed along, so a clone made after a value was chosen already has that
            ' value.
            Return New PlayerActionParameter(Me.Id, Me.PType, Me.Range, Me.ModelSet, Me.Value)
        End Function
    End Class
End Namespace
