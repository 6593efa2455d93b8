' Holds the ordered list of messages that arrived as one news bundle. Instances come only from
' hardCreateNews, which reads every message child of a news element and tags each one as News.
' MergeNews appends another bundle, and Supersedes tells whether a bundle differs from an older
' one.
Option Strict On 
Option Explicit On

Namespace WorldModel

    Public Class NewsModel
        Private news As LinkedList(Of MessageModel)

        Public ReadOnly Property NewsList() As LinkedList(Of MessageModel)
            Get
                Return news
            End Get
        End Property

        Private Sub New()
            Me.news = New LinkedList(Of MessageModel)
        End Sub

        ''' <summary>
        ''' Appends without removing duplicates, so merging the same bundle twice lists its messages
        ''' twice.
        ''' </summary>
        Sub MergeNews(ByVal other As NewsModel)
            For Each msg As MessageModel In other.news
                news.AddLast(msg)
            Next
        End Sub

        ''' <summary>
        ''' True when other is Nothing, the counts differ, or any message text differs at the same
        ''' position. Example: [A, B] against [A, C] gives True, and against [A, B] gives False.
        ''' </summary>
        Function Supersedes(ByVal other As NewsModel) As Boolean
            Dim res As Boolean

            If other Is Nothing Then Return True
            If other.news.Count <> news.Count Then Return True

            res = True
            Dim ownNews As IEnumerator(Of MessageModel) = news.GetEnumerator
            Dim otherNews As IEnumerator(Of MessageModel) = other.news.GetEnumerator
            While ownNews.MoveNext()
                otherNews.MoveNext()
                res = res And ownNews.Current.MessageText = otherNews.Current.MessageText
            End While

            Return Not res
        End Function

        ''' <summary>Creates News to datamodel.</summary>
        ''' <param name="reader">Reader that gives stream of chars which represent a news in xml format.</param>
        ''' <param name="sep">Server event parser settings.</param>
        ''' <returns>NewsModel instance.</returns>
        ''' <remarks>Works on assumption that outer xml of "news" was read before entering this method.</remarks>
        Public Shared Function hardCreateNews(ByVal reader As Xml.XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As NewsModel
            Dim res As New NewsModel
            Dim message As MessageModel

            reader.Read()
            reader.MoveToContent()
            ' Compares the element name by reference. The loop relies on hardCreateMessage leaving
            ' the reader on the next sibling. It ends at the first non-message element, normally
            ' the news end tag consumed below.
            Do While reader.LocalName Is sep.element_message
                'Create message instance.
                message = MessageModel.hardCreateMessage(reader, sep)
                message.LocatableType = ILocatable.LocatableType.News
                res.news.AddLast(message)
            Loop
            If reader.LocalName Is sep.element_news Then
                reader.Read()
                reader.MoveToContent()
            End If

            Return res
        End Function

    End Class

End Namespace
