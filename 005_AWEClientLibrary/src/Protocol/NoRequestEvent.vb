' Event meaning there is nothing from the server to process. It is built without parser settings,
' reports the no-event code and reads no XML.
Option Strict On 
Option Explicit On


Namespace Protocol

    Public Class NoRequestEvent
        Inherits ServerEvent

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Overrides Function GetEventCode() As Integer
            Return CommandQueueInterpreter.SE_NOEVENT
        End Function

        Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As Xml.XmlReader)
            ' Yes, this event occurs without xml.
        End Sub

    End Class

End Namespace
