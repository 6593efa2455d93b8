Namespace WorldModel

    ''' <summary>
    ''' An interface for different kinds of skillfilters to realize 
    ''' </summary>
    Public Interface SkillFilter
        ''' <summary>
        ''' An implementation decides, per skill, whether it passes.
        ''' </summary>
        Function Match(ByVal skill As Skill) As Boolean
    End Interface

End Namespace
