' Models carried items. The constructor sorts the object set into a gold stash and a 16-entry slot
' table, and the other methods look up slots, collect items that fit a slot and find a free slot
' for an item. WearableSlots names the body positions; GetSlot and ParseWearableSlot map numbers
' and names onto it, and GetSlotNicename gives German display labels.
Imports AWEClientLibrary.Types

Namespace WorldModel
Public Class InventoryModel

    ''' <summary>
    ''' Values 0 to 14 are real slots and index the equipped array; UNEQUIPPED (15) marks an item
    ''' that is not worn.
    ''' </summary>
    Public Enum WearableSlots As Byte
        HEAD_FACE = 0
        HEAD_CAP = 1
        NECK = 2
        TORSO = 3
        ARMS = 4
        LEFT_HAND = 5
        HANDS = 6
        LEFT_FINGER_RING = 7
        LEFT_FINGER_INDEX = 8
        RIGHT_HAND = 9
        RIGHT_FINGER_RING = 10
        RIGHT_FINGER_INDEX = 11
        LOWER_BODY = 12
        FEET = 13
        BOTH_HANDS = 14
        UNEQUIPPED = 15
    End Enum

    ''' <summary>
    ''' Upper bound of the slot scan in GetFittingFreeSlot, so UNEQUIPPED is never offered as a free
    ''' slot.
    ''' </summary>
    Public Const MAX_VALID_SLOT_INDEX As Integer = 14

    Private wos As WorldObjectSet
    Private goldPieces As Integer
    Private goldStash As Item
    ''' <summary>
    ''' Sixteen entries, indexes 0 to 15, one per WearableSlots value; unworn items are not stored,
    ''' so index 15 stays Nothing.
    ''' </summary>
    Private equipped(15) As WorldObject

    Public Shared Function GetSlot(ByVal i As Integer) As WearableSlots
        ' Parses the number's text, so GetSlot(3) returns TORSO.
        Return CType(System.Enum.Parse(GetType(WearableSlots), CStr(i), True), WearableSlots)
    End Function

    Public Shared Function ParseWearableSlot(ByVal slotName As String) As WearableSlots
        Dim res As WearableSlots

        ' An empty name means the item is not worn.
        If slotName = "" Then
            res = WearableSlots.UNEQUIPPED
        Else
            Try
                res = CType(System.Enum.Parse(GetType(WearableSlots), slotName, False), WearableSlots)
            Catch ex As Exception
            End Try
        End If
        Return res
    End Function

    Public Shared Function GetSlotNicename(ByVal slot As WearableSlots) As String
        Dim res As String = ""

        ' UNEQUIPPED has no case and yields "".
        Select Case slot
            Case WearableSlots.ARMS
                res = "Arme"
            Case WearableSlots.BOTH_HANDS
                res = "Beide Hände"
            Case WearableSlots.FEET
                res = "Füße"
            Case WearableSlots.HANDS
                res = "Hände"
            Case WearableSlots.HEAD_CAP
                res = "Kopf"
            Case WearableSlots.HEAD_FACE
                res = "Gesicht"
            Case WearableSlots.LEFT_FINGER_INDEX
                res = "Linker Zeigefinger"
            Case WearableSlots.LEFT_FINGER_RING
                res = "Linker Ringfinger"
            Case WearableSlots.LEFT_HAND
                res = "Linke Hand"
            Case WearableSlots.LOWER_BODY
                res = "Unterkörper"
            Case WearableSlots.NECK
                res = "Hals"
            Case WearableSlots.RIGHT_FINGER_INDEX
                res = "Rechter Zeigefinger"
            Case WearableSlots.RIGHT_FINGER_RING
                res = "Rechter Ringfinger"
            Case WearableSlots.RIGHT_HAND
                res = "Rechte Hand"
            Case WearableSlots.TORSO
                res = "Oberkörper"
        End Select
        Return res
    End Function

    Public Sub New(ByVal WorldObjects As WorldObjectSet)
        wos = WorldObjects
        goldPieces = 0
        goldStash = Nothing

        Dim it As Item

        If Not wos Is Nothing Then
            ' Every object is treated as an Item. A gold item sets goldStash and goldPieces and
            ' skips the slot check, so gold never occupies a slot; with several gold items, the
            ' last one wins. A worn item lands in equipped at its slot number, and later items
            ' overwrite earlier ones in the same slot.
            For Each it In wos
                If it.GetItemType().GetId() = TypeSystem.GOLD_ID Then
                    goldStash = it
                    goldPieces = it.Count
                    Continue For
                End If
                If it.GetSlot() <> WearableSlots.UNEQUIPPED Then
                    equipped(it.GetSlot()) = it
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property GoldCount() As Integer
        Get
            Return goldPieces
        End Get
    End Property

    Public ReadOnly Property GoldItem() As Item
        Get
            Return goldStash
        End Get
    End Property

    Public ReadOnly Property CarriedObjects() As WorldObjectSet
        Get
            Return wos
        End Get
    End Property

    Default Public ReadOnly Property SlotContent(ByVal slot As WearableSlots) As WorldObject
        Get
            ' Nothing for an empty slot or for UNEQUIPPED.
            Return equipped(slot)
        End Get
    End Property

    Public Function GetFittingInvObjects(ByVal slot As WearableSlots) As WorldObjectSet
        Dim res As WorldObjectSet = Nothing
        Dim it As Item

        If Not wos Is Nothing Then
            wos.PushLoopContext()
            ' res is created on the first element, so an empty or missing set returns Nothing,
            ' while a non-empty set with no fitting item returns an empty set.
            For Each it In wos
                If res Is Nothing Then res = New WorldObjectSet
                If it.Fits(slot) Then res.Add(it)
            Next
            wos.PopLoopContext()
        End If
        Return res
    End Function

    Public Function GetFittingFreeSlot(ByVal it As Item) As WearableSlots
        Dim i As Integer
        Dim res As WearableSlots = WearableSlots.UNEQUIPPED

        ' Slots are tried in enum order, so for an item fitting both LEFT_HAND (5) and RIGHT_HAND
        ' (9), with both empty, LEFT_HAND is returned; UNEQUIPPED means no fitting slot is free.
        For i = 0 To MAX_VALID_SLOT_INDEX
            Dim slot As WearableSlots = GetSlot(i)
            If it.Fits(slot) AndAlso SlotContent(slot) Is Nothing Then
                res = slot
                Exit For
            End If
        Next
        Return res
    End Function

    Public Shared Function condReadInventory(ByVal pPreparedReader As System.Xml.XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As InventoryModel
        Dim inventory As WorldObjectSet = WorldObjectSetFactory.condCreateWOSet(pPreparedReader, sep.element_inventory, sep)

        ' Unlike condReadEnvironment, this builds a model even when no inventory set was read,
        ' leaving it with no objects and no gold.
        Return New InventoryModel(inventory)
    End Function

End Class
End Namespace
