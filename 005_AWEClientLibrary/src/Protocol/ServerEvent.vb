' Base class for one parsed reply element. It keeps the shared parser settings for subclasses,
' which give an event code and read their element from a reader positioned on it.
Imports System.Xml

Namespace Protocol
Public MustInherit Class ServerEvent

    Protected sep As ServerEventParserSettings

    MustOverride Function GetEventCode() As Integer
    MustOverride Sub ParseInnerXML(ByRef pPreparedReader As XmlReader)

    Public Sub New(ByVal sep As ServerEventParserSettings)
        Me.sep = sep
    End Sub

End Class
End Namespace
