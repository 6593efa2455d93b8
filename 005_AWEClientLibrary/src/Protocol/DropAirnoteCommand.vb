' Queued command that places a message at a position, carrying the text, a MessageModel style and
' image and audio ids. CommandQueueInterpreter.DropAirnote builds it, and ProcessCommand sends its
' query string.
Namespace Protocol
Public Class DropAirnoteCommand
    Inherits ServerCommand

    Private queryLocation As ZalleRex.TemporaryPosition
    Private text As String
    Private style As WorldModel.MessageModel.MessageType
    Private imageId As String
    Private audioId As String

    Public Sub New(ByVal queryLocation As ZalleRex.TemporaryPosition, ByVal text As String, ByVal style As WorldModel.MessageModel.MessageType, ByVal imageId As String, ByVal audioId As String, ByVal testfile As String)
        MyBase.New(testfile)
        Me.text = text
        Me.queryLocation = queryLocation
        Me.style = style
        Me.imageId = imageId
        Me.audioId = audioId
    End Sub

    Public Overrides Function GetCommandId() As String
        Return "dropAirnote"
    End Function

    Public Overrides Function GetQueryString() As String
        ' The style is sent by its enum name, and the position part comes from the base class's
        ' GetPositionQueryString; every other value is URL-encoded.
        Return "action=" & URLEncoder.URLEncode(GetCommandId()) & "&" & GetPositionQueryString(queryLocation) & "&msg=" & URLEncoder.URLEncode(text) & "&style=" & URLEncoder.URLEncode(style.ToString) & "&imageId=" & URLEncoder.URLEncode(imageId) & "&audioId=" & URLEncoder.URLEncode(audioId)
    End Function

    Public Overrides Function IsUserTriggered() As Boolean
        Return True
    End Function
End Class
End Namespace
