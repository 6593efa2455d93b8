Namespace Protocol
Public Class PongEvent
    Inherits ServerEvent

    Private online As Boolean = False

    Public Sub New(ByVal sep As ServerEventParserSettings)
        MyBase.New(sep)
    End Sub

    Public Overrides Function GetEventCode() As Integer
        Return CommandQueueInterpreter.SE_CONTROL_MESSAGE
    End Function

    ''' <summary>
    ''' Receiving the element at all means the server is online. Read moves past the empty element
    ''' so the parser continues with the next sibling.
    ''' </summary>
    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
        ' This version of the protocol renders
        ' the <pong> element without any attribute or child
        ' element.

        Me.online = True

        pPreparedReader.Read()
        pPreparedReader.MoveToContent()
    End Sub

    Public Function IsOnline() As Boolean
        Return online
    End Function

End Class
End Namespace
