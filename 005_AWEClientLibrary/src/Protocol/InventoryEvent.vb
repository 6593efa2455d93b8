' Server event carrying the carried items as an InventoryModel, reported with code SE_INVENTORY.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class InventoryEvent
    Inherits ServerEvent
    Private Inv As InventoryModel

    Public Sub New(ByVal sep As ServerEventParserSettings)
        MyBase.New(sep)
    End Sub

    Public ReadOnly Property Inventory() As InventoryModel
        Get
            Return Inv
        End Get
    End Property

    Public Overrides Function GetEventCode() As Integer
        Return CommandQueueInterpreter.SE_INVENTORY
    End Function

    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
        ' condReadInventory always returns a model, so Inventory is set after parsing, though its
        ' CarriedObjects may be Nothing.
        Inv = InventoryModel.condReadInventory(pPreparedReader, sep)
    End Sub
End Class
End Namespace
