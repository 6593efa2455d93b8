' A skill filter that matches skills whose main school equals the school given at construction;
' SkillSet applies it while enumerating.
Namespace WorldModel
Public Class SchoolFilter
    Implements SkillFilter

    Private ReqSchool As PlayerAttributeMaster.Schools

    Public Sub New(ByVal RequiredMainSchool As PlayerAttributeMaster.Schools)
        Me.ReqSchool = RequiredMainSchool
    End Sub

    Public Function Match(ByVal skill As Skill) As Boolean Implements SkillFilter.Match
        Return skill.MainSchool = ReqSchool
    End Function
End Class
End Namespace
