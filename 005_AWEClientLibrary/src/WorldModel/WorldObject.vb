' Abstract base for located world objects, implementing ILocatable. All state is passed to the
' constructor and exposed only through getters, so this class offers no way to change it
' afterwards; subclasses supply ShallowClone. Position queries delegate to the stored
' TemporaryPosition.
Imports GeoFramework

Namespace WorldModel
    ''' <summary>This class categorizes and implements all WorldObjects, thus all visible objects of the model.</summary>
    Public MustInherit Class WorldObject
        Implements ILocatable


        ''' <summary>
        ''' Last position reported for the object. IsLocationKnown and GetDistanceTo call into it,
        ''' so it must be set for them to work.
        ''' </summary>
        Private LastGoodPosition As ZalleRex.TemporaryPosition
        Private ID As String
        Private name As String = ""

        Private WOType As Types.WorldObjectType

        Private description As String
        ''' <summary>
        ''' Nothing for items that WorldObjectFactory parsed without a render attribute.
        ''' </summary>
        Private renderModifiers As LinkedList(Of RenderModifier)
        Private ImageId As String = ""

        Private actions As PlayerActionSet

        Public MustOverride Function ShallowClone() As WorldObject

        Public Sub New(ByVal pLastGoodPosition As ZalleRex.TemporaryPosition, _
                       ByVal pID As String, _
                       ByVal pName As String, _
                       ByVal pType As Types.WorldObjectType, _
                       ByVal pDescription As String, _
                       ByVal ImageId As String, _
                       ByVal renderModifiers As LinkedList(Of RenderModifier), Optional ByVal pActions As PlayerActionSet = Nothing)
            LastGoodPosition = pLastGoodPosition
            ID = pID
            name = pName
            WOType = pType
            description = pDescription
            actions = pActions
            Me.ImageId = ImageId
            Me.renderModifiers = renderModifiers
        End Sub

        ''' <summary>this artistocratic approach is because we want see neither who is implementing this
        ''' interface nor would this be possible due to the content of this class.</summary>
        Public Function GetTypeInfo() As ILocatable.LocatableType Implements ILocatable.GetTypeInfo
            ' Always reports WorldObject, so ILocatable users can classify the instance without
            ' testing its concrete class.
            Return ILocatable.LocatableType.WorldObject
        End Function

        Public Function GetId() As String Implements ILocatable.GetId
            Return ID
        End Function

        ''' <summary>
        ''' Overridable; WONameComparer sorts by this, while ToString returns the raw name field and
        ''' ignores overrides.
        ''' </summary>
        Public Overridable Function GetNiceName() As String Implements ILocatable.GetNiceName
            Return name
        End Function

        Public Overridable Function GetAbbrName(ByVal length As Integer) As String
            Dim result As String
            result = GetNiceName()
            ' Names longer than length are cut to length-3 characters plus "...": "Longsword of
            ' Dawn" (17) with length 10 becomes "Longswo...". Length must then be at least 3, or
            ' Substring throws.
            If result.Length > length Then
                result = result.Substring(0, length - 3) & "..."
            End If
            Return result
        End Function


        Public Function GetPosition() As ZalleRex.TemporaryPosition Implements ILocatable.GetPosition
            Return LastGoodPosition
        End Function

        Public Function IsLocationKnown() As Boolean
            Return LastGoodPosition.IsValid()
        End Function

        Public Function GetDistanceTo(ByVal pWhere As ZalleRex.TemporaryPosition) As Distance
            Return LastGoodPosition.GetValidDistance(pWhere)
        End Function

        Public Function GetItemType() As Types.WorldObjectType
            Return WOType
        End Function

        Public Function GetDescription() As String Implements ILocatable.GetDescription
            Return description
        End Function

        Public Function GetActions() As PlayerActionSet
            Return actions
        End Function

        Public Function GetImageId() As String Implements ILocatable.GetImageId
            Return ImageId
        End Function

        ''' <summary>
        ''' Returns the stored list itself, so changes made by the caller affect this object.
        ''' </summary>
        Public Function GetRenderModifiers() As LinkedList(Of RenderModifier)
            Return renderModifiers
        End Function

        Public Overrides Function ToString() As String
            Return name
        End Function


    End Class


End Namespace
