' Position update command whose query string is "action=updatePos&" followed by the base class's
' encoding of the stored position. SyncCommandQueue holds an instance of it as its heartbeat.
Namespace Protocol
    Public Class UpdatePosCommand
        Inherits ServerCommand
        Private QueryLocation As ZalleRex.TemporaryPosition = Nothing

        Public Sub New(ByVal pLocation As ZalleRex.TemporaryPosition, Optional ByVal testfile As String = "")
            MyBase.New(testfile)
            Me.QueryLocation = pLocation
        End Sub

        Public Overrides Function GetCommandId() As String
            Return "updatePos"
        End Function

        Public Overrides Function GetQueryString() As String
            Return "action=" + URLEncoder.URLEncode(Me.GetCommandId()) + "&" + GetPositionQueryString(QueryLocation)
        End Function

        ''' <summary>
        ''' Not user-triggered, so it is exempt from the queue's three-command user limit.
        ''' </summary>
        Public Overrides Function IsUserTriggered() As Boolean
            Return False
        End Function
    End Class
End Namespace
