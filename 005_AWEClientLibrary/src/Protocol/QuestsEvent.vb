' Turns the quests element into a QuestsModel by handing the reader to
' QuestsModel.hardCreateQuests; Quests stays Nothing until ParseInnerXML has run.
Imports System.Xml


Namespace Protocol
Public Class QuestsEvent
    Inherits ServerEvent

    Private qs As WorldModel.QuestsModel
    Public ReadOnly Property Quests() As WorldModel.QuestsModel
        Get
            Return Me.qs
        End Get
    End Property

    Public Sub New(ByVal sep As ServerEventParserSettings)
        MyBase.New(sep)
    End Sub

    Public Overrides Function GetEventCode() As Integer
        Return CommandQueueInterpreter.SE_QUESTS
    End Function

    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As XmlReader)
        ' hardCreateQuests also consumes the element's end tag, so the reader is past the element
        ' when the parse loop goes on.
        qs = WorldModel.QuestsModel.hardCreateQuests(pPreparedReader, Me.sep)
    End Sub
End Class
End Namespace
