Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Client
Imports ZalleRex

Namespace Protocol

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AWEClientLibrary
    ''' Class	 : PlayerActionCommand
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Command to interact with AWE.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerActionCommand
        Inherits ServerCommand

        ''' <summary>
        ''' The action is held by reference, so parameter values set after construction still appear
        ''' in the query string.
        ''' </summary>
        Private QueryLocation As TemporaryPosition
        Private ExecuteAction As PlayerActionInstance
        Private UserMessage As String

        Public Sub New(ByVal action As PlayerActionInstance, ByVal location As TemporaryPosition, _
                       ByVal Message As String, ByVal testfile As String)
            MyBase.New(testfile)

            QueryLocation = location
            UserMessage = Message
            ExecuteAction = action
        End Sub

        ''' <summary>
        ''' Encodes the user's message to the server.
        ''' </summary>
        ''' <returns>Query string with user message</returns>
        Private Function GetUserMessageQueryString() As String
            ' The message is URL-encoded so that "&" or "=" typed by the user cannot split the
            ' query into extra fields.
            Return "msg=" + URLEncoder.URLEncode(UserMessage)
        End Function

        ''' <summary>
        ''' Returns the specific command id
        ''' (Used If Send/receive pattern is applied).
        ''' </summary>
        ''' <returns>Command id</returns>
        Public Overrides Function GetCommandId() As String
            Return "playerAction"
        End Function

        ''' <summary>
        ''' Returns complete query string.
        ''' </summary>
        ''' <returns>Query string</returns>
        Public Overrides Function GetQueryString() As String
            ' Field order: action, msg, position, action_id, then one pair per parameter. A
            ' parameter with id "target" and value "wo7" adds "&paramtarget=wo7".
            Dim qs As String = _
                "action=" & URLEncoder.URLEncode(GetCommandId) + "&" + _
                GetUserMessageQueryString() + "&" + _
                ServerCommand.GetPositionQueryString(QueryLocation) + _
                "&action_id=" + URLEncoder.URLEncode(ExecuteAction.Id)
            ' With no parameter collection only the fixed fields are sent.
            If ExecuteAction.Parameters IsNot Nothing Then
                For Each actionParam As PlayerActionParameter In ExecuteAction.Parameters
                    qs = qs + "&param" + URLEncoder.URLEncode(actionParam.ParamId) + "=" + URLEncoder.URLEncode(actionParam.ParamValue)
                Next
            End If
            Return qs

        End Function

        ''' <summary>
        '''  User triggered command.
        ''' </summary>
        ''' <returns>True</returns>
        Public Overrides Function IsUserTriggered() As Boolean
            Return True
        End Function

    End Class
End Namespace
