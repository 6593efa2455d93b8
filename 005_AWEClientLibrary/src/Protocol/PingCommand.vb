' Smallest server request. It is a command with id "ping" whose query holds only the action, and
' it is not user triggered. The test file argument defaults to an empty string.
Option Strict On 
Option Explicit On 

Namespace Protocol


    Public Class PingCommand
        Inherits ServerCommand

        Public Sub New(Optional ByVal testfile As String = "")
            MyBase.New(testfile)
        End Sub

        Public Overrides Function GetCommandId() As String
            Return "ping"
        End Function

        Public Overrides Function GetQueryString() As String
            Return "action=" & URLEncoder.URLEncode(GetCommandId)
        End Function

        Public Overrides Function IsUserTriggered() As Boolean
            Return False
        End Function
    End Class

End Namespace
