''' <summary>
''' Application exception whose message is the given text prefixed with "CANNOT PARSE: ".
''' </summary>
Public Class ParseResultException
    Inherits ApplicationException

    Public Sub New(ByVal pMessage As String)
        MyBase.New("CANNOT PARSE: " + pMessage)
    End Sub

End Class
