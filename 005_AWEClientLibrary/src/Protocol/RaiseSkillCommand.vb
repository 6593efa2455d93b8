' Asks the server to raise one skill, identified by the skill's Id, as a user-triggered command.
Namespace Protocol
Public Class RaiseSkillCommand
    Inherits ServerCommand

    Private raiseSkill As WorldModel.Skill

    Public Sub New(ByVal raiseSkill As WorldModel.Skill, ByVal testfile As String)
        MyBase.New(testfile)
        Me.raiseSkill = raiseSkill
    End Sub

    Public Overrides Function GetCommandId() As String
        Return "raise"
    End Function

    Public Overrides Function GetQueryString() As String
        ' The action reuses GetCommandId, so changing the id also changes the action. A skill with
        ' Id "7" gives "action=raise&attribute=skill_7".
        Return "action=" & URLEncoder.URLEncode(Me.GetCommandId()) & "&attribute=skill_" & _
        URLEncoder.URLEncode(raiseSkill.Id())
    End Function

    Public Overrides Function IsUserTriggered() As Boolean
        Return True
    End Function

End Class
End Namespace
