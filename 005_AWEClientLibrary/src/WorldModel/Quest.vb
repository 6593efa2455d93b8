' Holds one quest and reads it from XML. condReadQuest consumes a quest element with its
' description and message children and leaves the reader after the end tag. QuestsModel calls it
' once for each quest child.
Imports System.Xml

Namespace WorldModel
Public Class Quest
    Private questId As Integer
    Private questName As String
    Private questDescription As String
    Private questMessages As New ArrayList

    Public ReadOnly Property Id() As Integer
        Get
            Return questId
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return questName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return questDescription
        End Get
    End Property

    Public ReadOnly Property Messages() As ArrayList
        Get
            Return Me.questMessages
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing, without moving the reader, when the reader isn't on a quest element.
    ''' </summary>
    Public Shared Function condReadQuest(ByVal reader As XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As Quest
        Dim q As Quest = Nothing

        If reader.LocalName Is sep.element_quest Then
            q = New Quest()
            ' Integer.Parse throws on a missing or non-numeric id, and the exception reaches the
            ' caller before anything is consumed.
            q.questId = Integer.Parse(reader.GetAttribute(sep.attr_id))
            q.questName = reader.GetAttribute(sep.attr_name)

            reader.Read()
            reader.MoveToContent()

            q.questDescription = WorldObjectFactory.condReadDescription(reader, sep)

            ' The loop ends only when the reader leaves message elements, so each
            ' hardCreateMessage call must move past its message. Each message is tagged as a quest
            ' message for later use.
            While reader.LocalName Is sep.element_message
                Dim msg As MessageModel
                msg = MessageModel.hardCreateMessage(reader, sep)
                msg.LocatableType = ILocatable.LocatableType.QuestMessage
                q.questMessages.Add(msg)
            End While

            ' Steps past the quest end tag so the next sibling quest can be read.
            reader.Read()
            reader.MoveToContent()
        End If

        Return q
    End Function
End Class
End Namespace
