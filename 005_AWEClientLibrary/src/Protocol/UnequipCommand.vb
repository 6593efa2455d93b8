Namespace Protocol
    Public Class UnequipCommand
        Inherits ServerCommand

        ''' <summary>
        ''' Slot to unequip, fixed at construction and sent as the slot_id parameter.
        ''' </summary>
        Private equipSlot As WorldModel.InventoryModel.WearableSlots

        Public Sub New(ByVal slot As WorldModel.InventoryModel.WearableSlots, Optional ByVal testfile As String = "")
            MyBase.New(testfile)
            Me.equipSlot = slot
        End Sub

        Public Overrides Function GetCommandId() As String
            ' GetQueryString also uses this as the action value, so the two always match.
            Return "unequip"
        End Function

        Public Overrides Function GetQueryString() As String
            ' Enum ToString gives the member's name rather than its number, so slot_id carries the
            ' slot name. Both values are URL-encoded before they are joined.
            Return "action=" + URLEncoder.URLEncode(Me.GetCommandId()) + _
                     "&slot_id=" + URLEncoder.URLEncode(Me.equipSlot.ToString())
        End Function

        ''' <summary>
        ''' User triggered, so it counts toward the three pending user commands the queue allows.
        ''' </summary>
        Public Overrides Function IsUserTriggered() As Boolean
            Return True
        End Function
    End Class
End Namespace
