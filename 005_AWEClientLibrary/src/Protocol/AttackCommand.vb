' Command asking the server to attack one character. For a targetId of 42, GetQueryString yields
' action=attack&char_id=42, with both values URL-encoded.
Namespace Protocol
Public Class AttackCommand
  Inherits ServerCommand
  Private char_id As String
  Public Sub New(ByVal targetId As String, Optional ByVal testfile As String = "")
    MyBase.New(testfile)
    char_id = targetId
  End Sub
  Public Overloads Overrides Function GetCommandId() As String
    Return "attack"
  End Function

  Public Overloads Overrides Function GetQueryString() As String
    Return "action=" + URLEncoder.URLEncode(GetCommandId()) + "&char_id=" + URLEncoder.URLEncode(char_id)
  End Function

  ''' <summary>
  ''' Marked as triggered by the user, unlike CancelQuestCommand.
  ''' </summary>
  Public Overloads Overrides Function IsUserTriggered() As Boolean
    Return True
  End Function
End Class
End Namespace
