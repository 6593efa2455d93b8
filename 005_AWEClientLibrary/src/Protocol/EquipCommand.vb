' Queued command that puts an inventory item into a wearable slot.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class EquipCommand
	Inherits ServerCommand

    Private id As String
    Private equipSlot As InventoryModel.WearableSlots

    Public Sub New(ByVal itemId As String, ByVal slot As InventoryModel.WearableSlots, Optional ByVal testfile As String = "")
        MyBase.New(testfile)
		id = itemId
        equipSlot = slot
	End Sub

	Public Overrides Function GetCommandId() As String
		Return "equip"
	End Function

	Public Overrides Function GetQueryString() As String
		' The slot is sent by its enum name, so TORSO goes out as "slot_id=TORSO" rather than its
		' number 3.
		Return "action=" & URLEncoder.URLEncode(GetCommandId()) & "&slot_id=" & URLEncoder.URLEncode(equipSlot.ToString()) & "&item_id=" & URLEncoder.URLEncode(id)
	End Function

	Public Overrides Function IsUserTriggered() As Boolean
		Return True
	End Function
End Class
End Namespace
