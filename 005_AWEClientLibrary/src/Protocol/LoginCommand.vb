' Builds the login request for the server. It is a command with the fixed id "login" whose query
' string carries the action and the URL-encoded version text. It is marked as not triggered by the
' user.
Option Strict On 
Option Explicit On 

Namespace Protocol


    Public Class LoginCommand
        Inherits ServerCommand

        Private LoginHandle As String
        Private VersionInfo As String

        Public Sub New(ByVal LoginHandle As String, ByVal VersionInfo As String, ByVal testfile As String)
            MyBase.New(testfile)
            Me.LoginHandle = LoginHandle
            Me.VersionInfo = VersionInfo
        End Sub

        Public Overrides Function GetCommandId() As String
            Return "login"
        End Function

        Public Overrides Function GetQueryString() As String
            Return "action=" & URLEncoder.URLEncode(GetCommandId) & "&ver=" & URLEncoder.URLEncode(VersionInfo)
        End Function

        Public Overrides Function IsUserTriggered() As Boolean
            Return False
        End Function
    End Class

End Namespace
