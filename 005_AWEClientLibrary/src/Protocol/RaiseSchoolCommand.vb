' Asks the server to raise one school, sending the enum member's name under the same attribute
' parameter that attribute raises use.
Namespace Protocol
Public Class RaiseSchoolCommand
    Inherits ServerCommand

    Private raiseSchool As WorldModel.PlayerAttributeMaster.Schools

    Public Sub New(ByVal raiseSchool As WorldModel.PlayerAttributeMaster.Schools, ByVal testfile As String)
        MyBase.New(testfile)
        Me.raiseSchool = raiseSchool
    End Sub

    Public Overrides Function GetCommandId() As String
        Return "raiseschool"
    End Function

    Public Overrides Function GetQueryString() As String
        ' A school member Foo gives "action=raise&attribute=FOO"; only the command id tells it
        ' apart from an attribute raise.
        Return "action=raise&attribute=" & URLEncoder.URLEncode(raiseSchool.ToString.ToUpper())
    End Function

    Public Overrides Function IsUserTriggered() As Boolean
        Return True
    End Function

End Class
End Namespace
