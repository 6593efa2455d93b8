''' <summary>
''' Holds a display name and an address string, exposed read-only through Name and Address. The
''' constructor takes the name first.
''' </summary>
Public Class WebLink

    Private uri As String
    Private niceName As String

    Sub New(ByVal niceName As String, ByVal uri As String)
        Me.uri = uri
        Me.niceName = niceName
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return niceName
        End Get
    End Property

    Public ReadOnly Property Address() As String
        Get
            Return uri
        End Get
    End Property
End Class
