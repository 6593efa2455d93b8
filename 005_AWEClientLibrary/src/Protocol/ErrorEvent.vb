' Server event for a game error, holding a numeric code from the error element's attribute and an
' optional message element; it is reported with code SE_GAME_ERROR.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class ErrorEvent
	Inherits ServerEvent
    Public Const GAME_EXCEPTION As Integer = 1
    Public Const UNKNOWN_LOGIN_HANDLE As Integer = 2
    Public Const NOT_LOGGED_IN As Integer = 3
    ''' <summary>
    ''' Set locally when the code attribute is missing or is not an integer.
    ''' </summary>
    Public Const ERROR_IN_ERROR As Integer = -1


    Private errorcode As Integer
    Private msg As MessageModel

	Public Sub New(ByVal sep As ServerEventParserSettings)
		MyBase.New(sep)

	End Sub

	Public Overrides Function GetEventCode() As Integer
		Return CommandQueueInterpreter.SE_GAME_ERROR
	End Function

    ' precondition: open tag is prepared
    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
        Try
            errorcode = Integer.Parse(pPreparedReader.GetAttribute(sep.attr_code))
        Catch ex As Exception
            errorcode = ERROR_IN_ERROR
        End Try

        pPreparedReader.Read()
        pPreparedReader.MoveToContent()
        ' Is compares references, so this match needs the reader's name to be the same string
        ' instance as sep.element_message, as names taken from one XmlNameTable are.
        If pPreparedReader.LocalName Is sep.element_message Then
            msg = MessageModel.hardCreateMessage(pPreparedReader, sep)
        End If

		' If the reader now sits on the error element, it is moved past it before returning.
		If pPreparedReader.LocalName Is sep.element_error Then
			pPreparedReader.Read()
			pPreparedReader.MoveToContent()
		End If
    End Sub

    Public ReadOnly Property Message() As MessageModel
        Get
            Return msg
        End Get
    End Property

    Public ReadOnly Property Code() As Integer
        Get
            Return errorcode
        End Get
    End Property
End Class
End Namespace
