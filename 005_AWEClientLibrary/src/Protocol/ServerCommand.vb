' Base class for requests to the server. Subclasses supply the command id, the query string and
' whether a user triggered the request. The base supplies the test file path, overridable defaults
' that keep the server running and send the request, and a culture-fixed helper for position
' parameters.
Namespace Protocol
Public MustInherit Class ServerCommand

    Private path As String

    Public Sub New(ByVal testfile As String)
        Me.path = testfile
    End Sub

    Public Overridable Function discontinueServer() As Boolean
        Return False
    End Function

    Public Overridable Function sendRequest() As Boolean
        Return True
    End Function

    Public ReadOnly Property TestFile() As String
        Get
            ' In VB, both Nothing and an empty path compare equal to "". The configured default is
            ' then stored in path, so later reads skip the config lookup.
            If path = "" Then
                path = ZalleRex.Config. _
                GetInstance().GetConfig(ZalleRex.Config.KEY_DEFAULT_TEST_FILE)
            End If
            Return path
        End Get
    End Property

    ''' <summary>
    ''' en-US fixes the decimal point, so 8.5 degrees is always written as "8.5", whatever the
    ''' machine's culture.
    ''' </summary>
    Public Shared FormatCulture As New System.Globalization.CultureInfo("en-US")

    Protected Shared Function GetPositionQueryString(ByVal pLocation As ZalleRex.TemporaryPosition) As String
        If Not pLocation Is Nothing Then
            ' Produce a complete location query string.
            Return "longitude=" & _
                  URLEncoder.URLEncode(pLocation.Longitude.DecimalDegrees.ToString(FormatCulture)) & _
                  "&latitude=" & URLEncoder.URLEncode(pLocation.Latitude.DecimalDegrees.ToString(FormatCulture))
        Else
            ' Without a location, callers append an empty string and send no position.
            Return ""
        End If
    End Function

    Public MustOverride Function GetQueryString() As String
    Public MustOverride Function IsUserTriggered() As Boolean
    Public MustOverride Function GetCommandId() As String
End Class
End Namespace
