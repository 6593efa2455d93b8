' Wraps the player's SkillSet so that a skills event can expose it as PlayerSkills.
Namespace WorldModel
Public Class SkillModel
    Private Skills As SkillSet

    Public Sub New(ByVal Skills As SkillSet)
        Me.Skills = Skills
    End Sub

    Public ReadOnly Property PlayerSkills() As SkillSet
        Get
            Return Me.Skills
        End Get
    End Property

End Class
End Namespace
