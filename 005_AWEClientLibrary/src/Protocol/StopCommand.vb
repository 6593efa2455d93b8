' Client-side stop command: it answers True to discontinueServer and False to sendRequest. Because
' it is not user-triggered, SyncCommandQueue accepts it even when three user commands are already
' queued.
Namespace Protocol
    Public Class StopCommand
        Inherits ServerCommand

        Public Sub New(Optional ByVal testfile As String = "")
            MyBase.New(testfile)
        End Sub

        Public Overrides Function discontinueServer() As Boolean
            Return True
        End Function

        Public Overrides Function sendRequest() As Boolean
            'This command should never talk to a server, but just stop clientside actions.
            Return False
        End Function

        Public Overrides Function GetCommandId() As String
            Return "stop"
        End Function

        ''' <summary>
        ''' Yields "action=stop" even though no request is sent.
        ''' </summary>
        Public Overrides Function GetQueryString() As String
            Return "action=" + URLEncoder.URLEncode(Me.GetCommandId())
        End Function

        Public Overrides Function IsUserTriggered() As Boolean
            Return False
        End Function
    End Class
End Namespace
