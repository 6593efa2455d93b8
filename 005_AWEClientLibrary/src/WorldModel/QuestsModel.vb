' Builds the quest list from the quests element by calling Quest.condReadQuest once for each quest
' child.
Imports System.Xml

Namespace WorldModel
Public Class QuestsModel
    Private Quests As New ArrayList()

    Public ReadOnly Property QuestList() As ArrayList
        Get
            Return Me.Quests
        End Get
    End Property

    Public Shared Function hardCreateQuests(ByVal reader As XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As QuestsModel
        ' Recorded before Read, because afterwards the flag describes the next node. An empty
        ' quests element has no end tag, so only a non-empty one needs the second Read below.
        Dim isEmpty As Boolean = reader.IsEmptyElement()
        Dim qsm As QuestsModel = New QuestsModel()
        reader.Read()
        reader.MoveToContent()

        Dim q As Quest
        ' condReadQuest is called only on quest elements here, so it never puts Nothing into the
        ' list.
        While reader.LocalName Is sep.element_quest
            q = Quest.condReadQuest(reader, sep)
            qsm.Quests.Add(q)
        End While

        If Not isEmpty Then
            reader.Read()
            reader.MoveToContent()
        End If

        Return qsm

    End Function
End Class
End Namespace
