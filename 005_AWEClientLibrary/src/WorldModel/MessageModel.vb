' Represents one message, from the server or another player, that can be located and shown like
' other world objects. hardCreateMessage reads the attributes of a message element, then its
' optional description, link, image, sound and action children, and leaves the reader after the
' element. The ILocatable members map onto the read-only properties. The id is derived from a hash
' of the info link or of the content, so identical messages share an id. LocatableType defaults to
' Message and can be switched, as the news parser does.
Imports ZalleRex

Namespace WorldModel

    ''' <summary>A message sent by the server or another player.</summary>
    Public Class MessageModel
        Implements ILocatable

        ''' <summary>
        ''' Names must match the type attribute exactly, because ParseMessageType parses them
        ''' case-sensitively.
        ''' </summary>
        Public Enum MessageType
            NORMAL
            GLORIOUS
            BOQ
            EOQ
            DAMAGE_DEALT
            DAMAGE_RECEIVED
            PC_MESSAGE
            LOVE
            GRAFFITI
            BUSINESS
            SCRIBBLE
            WAYMARKER
            RIDDLE_LOC
            RIDDLE_TEXT
            RIDDLE_RESULT
            RIDDLE_RESULT_FAILED
        End Enum

        Private ltype As ILocatable.LocatableType = ILocatable.LocatableType.Message
        Private Title As String
        Private Message As String
        Private AudId As String
        Private ImgId As String
        Private MType As MessageType
        Private OriginatorId As String
        Private OriginatorName As String
        Private idUrl As WebLink
        Private exLink As WebLink
        Private pos As TemporaryPosition
        Private acts As PlayerActionSet
        Private amnt As Integer

        ''' <summary>
        ''' Empty or Nothing input gives NORMAL. An unknown or wrongly cased name makes Enum.Parse
        ''' throw, and the swallowed exception leaves res at its default, which is also NORMAL as
        ''' the first member. Example: "LOVE" gives LOVE, while "love" gives NORMAL.
        ''' </summary>
        Public Shared Function ParseMessageType(ByVal mtypeName As String) As MessageType
            Dim res As MessageType
            If mtypeName = "" Then
                res = MessageType.NORMAL
            Else
                Try
                    res = CType([Enum].Parse(GetType(MessageType), mtypeName, False), MessageType)
                Catch ex As Exception
                End Try
            End If
            Return res
        End Function

        Public Sub New()
            Message = "It seems as if someone somewhere is thinking of you."
        End Sub

        ''' <summary>
        ''' Builds a local message attributed to "Device", with no media, links, position or
        ''' actions.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            Me.Message = Message
            AudId = ""
            ImgId = ""
            MType = MessageType.NORMAL
            OriginatorId = "Device"
            OriginatorName = "Device"
            idUrl = Nothing
            exLink = Nothing
            pos = Nothing
            acts = Nothing
        End Sub

        ''' <summary>
        ''' A non-empty info link address takes priority, so two messages pointing at the same
        ''' address share a hash and id. Otherwise text, sound, image and sender id are
        ''' concatenated. VB treats a Nothing address as equal to "", so that case falls back too,
        ''' and Nothing fields concatenate as empty text.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim key As String = Nothing
            If idUrl IsNot Nothing AndAlso idUrl.Address <> "" Then
                key = idUrl.Address
            End If
            If key Is Nothing Then
                key = Message & AudId & ImgId & OriginatorId
            End If
            Return key.GetHashCode()
        End Function

        Public Function GetDescription() As String Implements ILocatable.GetDescription
            Return MessageText
        End Function

        Public Function GetPosition() As TemporaryPosition Implements ILocatable.GetPosition
            Return Position
        End Function

        Public Function GetNiceName() As String Implements ILocatable.GetNiceName
            Return MessageTitle
        End Function

        Public Function GetImageId() As String Implements ILocatable.GetImageId
            Return ImageId
        End Function

        ''' <summary>
        ''' The id is just the hash as text, so equal content yields the same id.
        ''' </summary>
        Public Function GetId() As String Implements ILocatable.GetId
            Return GetHashCode().ToString()
        End Function

        Public Function GetTypeInfo() As ILocatable.LocatableType Implements ILocatable.GetTypeInfo
            Return LocatableType
        End Function

        Public Property LocatableType() As ILocatable.LocatableType
            Get
                Return ltype
            End Get
            Set(ByVal value As ILocatable.LocatableType)
                ltype = value
            End Set
        End Property

        Public ReadOnly Property MessageTitle() As String
            Get
                Return Title
            End Get
        End Property

        Public ReadOnly Property MessageText() As String
            Get
                Return Message
            End Get
        End Property

        Public ReadOnly Property AudioId() As String
            Get
                Return AudId
            End Get
        End Property

        Public ReadOnly Property ImageId() As String
            Get
                Return ImgId
            End Get
        End Property

        Public ReadOnly Property Type() As MessageType
            Get
                Return MType
            End Get
        End Property

        Public ReadOnly Property From() As String
            Get
                Return OriginatorId
            End Get
        End Property

        Public ReadOnly Property FromName() As String
            Get
                Return OriginatorName
            End Get
        End Property

        Public ReadOnly Property Url() As WebLink
            Get
                Return idUrl
            End Get
        End Property

        Public ReadOnly Property ExternalLink() As WebLink
            Get
                Return exLink
            End Get
        End Property

        Public ReadOnly Property Position() As TemporaryPosition
            Get
                Return pos
            End Get
        End Property

        Public ReadOnly Property Actions() As PlayerActionSet
            Get
                Return acts
            End Get
        End Property

        Public ReadOnly Property Amount() As Integer
            Get
                Return amnt
            End Get
        End Property

        ''' <summary>Creates a message from its xml representation.</summary>
        ''' <param name="pPreparedReader">Reader positioned on the message element.</param>
        ''' <param name="sep">Server event parser settings.</param>
        Public Shared Function hardCreateMessage(ByVal pPreparedReader As Xml.XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As MessageModel
            Dim actionSet As PlayerActionSet
            Dim image, sound As TypedMediaId
            Dim res As New MessageModel()
            ' All attributes are read while the reader still sits on the message start element.
            ' The Read below moves off it, after which GetAttribute no longer sees them.
            res.MType = ParseMessageType(pPreparedReader.GetAttribute(sep.attr_type))
            ' A link object is created even when the url attribute is missing, so Url is never
            ' Nothing for parsed messages.
            res.idUrl = New WebLink("Mehr Infos", pPreparedReader.GetAttribute(sep.attr_url))
            res.OriginatorId = ""
            res.OriginatorName = ""
            Dim amountText As String
            Dim fromId As String = pPreparedReader.GetAttribute(sep.attr_from)
            ' Without a from attribute, both sender fields stay empty strings rather than Nothing.
            If fromId <> "" Then
                res.OriginatorId = fromId
                res.OriginatorName = pPreparedReader.GetAttribute(sep.attr_fromName)
            End If
            amountText = pPreparedReader.GetAttribute(sep.attr_amount)
            ' A missing amount leaves 0. Unparsable text such as "3x" is also turned into 0, while
            ' "3" gives 3.
            If amountText <> "" Then
                Try
                    res.amnt = Integer.Parse(amountText)
                Catch ex As Exception
                    res.amnt = 0
                End Try
            End If
            res.Title = pPreparedReader.GetAttribute(sep.attr_title)
            res.pos = Protocol.PositionParser.parsePosition(pPreparedReader, sep)
            pPreparedReader.Read()
            pPreparedReader.MoveToContent()
            res.Message = WorldObjectFactory.condReadDescription(pPreparedReader, sep)
            ' The MediaParser calls consume their child only when the reader sits on it. So the
            ' link, image and sound are picked up only in this order, after the description.
            res.exLink = Protocol.MediaParser.condReadWebLink(pPreparedReader, sep)
            image = Protocol.MediaParser.condCreateImageFromXML(pPreparedReader, sep)
            res.ImgId = image.MediaId
            sound = Protocol.MediaParser.condCreateSoundFromXML(pPreparedReader, sep)
            res.AudId = sound.MediaId
            actionSet = PlayerActionFactory.condCreateActionSet(pPreparedReader, sep, Nothing)
            res.acts = actionSet
            ' Steps past the end of the message so the caller, such as the news loop, lands on the
            ' next sibling.
            pPreparedReader.Read()
            pPreparedReader.MoveToContent()
            Return res
        End Function

    End Class

End Namespace
