' Wraps a server message as an event. It reports the message event code and, when the parser hands
' it the reader, builds a MessageModel from the XML. GetServerMessage returns that model, or
' Nothing before parsing.
Option Strict On 
Option Explicit On
Imports AWEClientLibrary.WorldModel

Namespace Protocol

    Public Class MessageEvent
        Inherits ServerEvent

        Private message As MessageModel

        Public Sub New(ByVal sep As ServerEventParserSettings)
            MyBase.New(sep)
        End Sub

        Public Overrides Function GetEventCode() As Integer
            Return CommandQueueInterpreter.SE_MESSAGE
        End Function

        Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As Xml.XmlReader)
            message = MessageModel.hardCreateMessage(pPreparedReader, sep)
        End Sub

        Public Function GetServerMessage() As MessageModel
            Return message
        End Function

    End Class

End Namespace
