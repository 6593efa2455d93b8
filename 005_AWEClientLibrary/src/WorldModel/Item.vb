' Models an inventory item as a world object. It adds a message, an optional stack count, the slot
' the item occupies and the slots it may be worn in. Constructors clear the slot flags, and
' AllowForSlot then sets them one by one; CanBeEquipped, Fits and IsEquipped read the flags and
' the current slot. The count feeds the display name. ShallowClone rebuilds the item from its
' getters and gives the copy its own copy of the slot flags.
Option Strict On 
Option Explicit On 

Imports AWEClientLibrary.Types
Imports ZalleRex

Namespace WorldModel

    ''' <summary>
    ''' Item Representation class within Client model.
    ''' </summary>
    Public Class Item
        Inherits WorldObject

        ''' <summary>
        ''' Sentinel count for items that are not stacked. IsCounted checks for it, and GetNiceName
        ''' then omits the count suffix.
        ''' </summary>
        Public Const NOT_COUNTED As Integer = -1
        Private message As String
        ''' <summary>
        ''' VB array bounds are inclusive, so this holds MAX_VALID_SLOT_INDEX plus one flags,
        ''' indexed by the numeric slot value. A slot whose value lies outside that range throws in
        ''' AllowForSlot and Fits.
        ''' </summary>
        Private FitsSlot(InventoryModel.MAX_VALID_SLOT_INDEX) As Boolean
        Private Slot As InventoryModel.WearableSlots
        Private HowMany As Integer

        Sub New(ByVal pLastKnownPosition As TemporaryPosition, ByVal pMessage As String, ByVal ID As String, ByVal pName As String, ByVal pType As WorldObjectType, ByVal pDescription As String, ByVal MediaResourceId As String, ByVal HowMany As Integer, ByVal pSlot As InventoryModel.WearableSlots, ByVal renderModifiers As System.Collections.Generic.LinkedList(Of RenderModifier))
            MyBase.New(pLastKnownPosition, ID, pName, pType, pDescription, MediaResourceId, renderModifiers, Nothing)

            Me.Slot = pSlot
            Me.message = pMessage

            ResetSlotList()

            Me.HowMany = HowMany
        End Sub

        Sub New(ByVal pLastKnownPosition As TemporaryPosition, ByVal pMessage As String, ByVal ID As String, ByVal pName As String, ByVal pType As WorldObjectType, ByVal pDescription As String, ByVal MediaResourceId As String, ByVal actions As PlayerActionSet, ByVal HowMany As Integer, ByVal pSlot As InventoryModel.WearableSlots, ByVal renderModifiers As System.Collections.Generic.LinkedList(Of RenderModifier))
            MyBase.New(pLastKnownPosition, ID, pName, pType, pDescription, MediaResourceId, renderModifiers, actions)

            Me.Slot = pSlot
            Me.message = pMessage

            ResetSlotList()

            Me.HowMany = HowMany
        End Sub

        Overrides Function GetNiceName() As String
            Dim name As String
            name = MyBase.GetNiceName()
            ' Example: a counted item named Arrow with HowMany 12 shows as "Arrow (12)", and zero
            ' still shows as "Arrow (0)". With NOT_COUNTED it shows just "Arrow".
            If Me.IsCounted Then
                name += " (" + Me.Count.ToString() + ")"
            End If
            Return name
        End Function

        Public Sub AllowForSlot(ByVal slot As InventoryModel.WearableSlots)
            Me.FitsSlot(CInt(slot)) = True
        End Sub

        Private Sub ResetSlotList()
            For i = 0 To InventoryModel.MAX_VALID_SLOT_INDEX
                Me.FitsSlot(i) = False
            Next
        End Sub

        Function IsEquipped() As Boolean
            Return GetSlot() <> InventoryModel.WearableSlots.UNEQUIPPED
        End Function

        Function CanBeEquipped() As Boolean
            Dim anySlot As Boolean = False
            For i = 0 To InventoryModel.MAX_VALID_SLOT_INDEX
                anySlot = anySlot Or FitsSlot(i)
            Next
            Return anySlot
        End Function

        ReadOnly Property IsCounted() As Boolean
            Get
                Return Me.HowMany <> Item.NOT_COUNTED
            End Get
        End Property

        ReadOnly Property Count() As Integer
            Get
                Return Me.HowMany
            End Get
        End Property

        Function GetSlot() As InventoryModel.WearableSlots
            Return Slot
        End Function

        Function Fits(ByVal slot As InventoryModel.WearableSlots) As Boolean
            Return FitsSlot(CInt(slot))
        End Function

        Function GetMessage() As String
            Return message
        End Function

        Overrides Function ShallowClone() As WorldObject
            Dim copy As Item
            ' Passes the base name rather than GetNiceName, because the overridden GetNiceName
            ' appends the count and the copy would then add it again.
            copy = New Item(GetPosition, Me.GetMessage, Me.GetId, MyBase.GetNiceName, Me.GetItemType, Me.GetDescription, Me.GetImageId(), Me.GetActions, Me.HowMany, Me.Slot, Me.GetRenderModifiers())
            ' Cloning the array gives the copy its own slot flags, so AllowForSlot on one object
            ' does not change the other.
            copy.FitsSlot = CType(Me.FitsSlot.Clone(), Boolean())
            Return copy
        End Function

        Public Overrides Function ToString() As String
            Dim res As String

            ' Prefixes the id of the item type's ancestor at depth 3. The slot name is added only
            ' when the item is equipped.
            res = Me.GetItemType.GetParentAtDepth(3).GetId & ": " & Me.GetNiceName
            If Me.GetSlot() <> AWEClientLibrary.WorldModel.InventoryModel.WearableSlots.UNEQUIPPED Then
                res += " (" + Me.GetSlot.ToString + ")."
            End If

            Return res
        End Function

    End Class

End Namespace
