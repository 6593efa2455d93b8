' Command that cancels a quest, identified only by the quest's Id. A quest with Id 7 gives the
' query string action=cancelQuest&quest_id=7.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class CancelQuestCommand
  Inherits ServerCommand
  Private currentQuest As Quest
  Public Sub New(ByVal quest As Quest, Optional ByVal testfile As String = "")
    MyBase.New(testfile)
    currentQuest = quest
  End Sub
  Public Overloads Overrides Function GetCommandId() As String
    Return "cancelQuest"
  End Function

  Public Overloads Overrides Function GetQueryString() As String
    ' Needs a quest that is not Nothing, since its Id is read here.
    Return "action=" + URLEncoder.URLEncode(GetCommandId()) + "&quest_id=" + URLEncoder.URLEncode(currentQuest.Id.ToString())
  End Function

  Public Overloads Overrides Function IsUserTriggered() As Boolean
    Return False
  End Function
End Class
End Namespace
