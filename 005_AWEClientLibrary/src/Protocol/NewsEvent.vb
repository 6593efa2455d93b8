' Event carrying a news bundle. It reports the news event code and, once ParseInnerXML runs, holds
' the NewsModel built from the reader. News returns that model, or Nothing before parsing.
Imports AWEClientLibrary.WorldModel

Namespace Protocol

    Public Class NewsEvent
        Inherits ServerEvent

        Private newsM As NewsModel

        Public Sub New(ByVal sep As ServerEventParserSettings)
            MyBase.New(sep)
        End Sub

        Public Overrides Function GetEventCode() As Integer
            Return CommandQueueInterpreter.SE_NEWS
        End Function

        Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As Xml.XmlReader)
            newsM = NewsModel.hardCreateNews(pPreparedReader, sep)
        End Sub

        Public ReadOnly Property News() As NewsModel
            Get
                Return newsM
            End Get
        End Property

    End Class

End Namespace
