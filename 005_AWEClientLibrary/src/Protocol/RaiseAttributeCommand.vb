' Asks the server to raise one player attribute, named by its enum member, as a user-triggered
' command.
Namespace Protocol
Public Class RaiseAttributeCommand
    Inherits ServerCommand

    Private raiseAttribute As WorldModel.PlayerAttributeMaster.Attributes

    Public Sub New(ByVal raiseAttribute As WorldModel.PlayerAttributeMaster.Attributes, ByVal testfile As String)
        MyBase.New(testfile)
        Me.raiseAttribute = raiseAttribute
    End Sub

    Public Overrides Function GetCommandId() As String
        Return "raiseattribute"
    End Function

    Public Overrides Function GetQueryString() As String
        ' The enum member's name is uppercased and URL-encoded, so a member Foo gives
        ' "action=raise&attribute=FOO".
        Return "action=raise&attribute=" & URLEncoder.URLEncode(raiseAttribute.ToString.ToUpper())
    End Function

    Public Overrides Function IsUserTriggered() As Boolean
        Return True
    End Function

End Class
End Namespace
