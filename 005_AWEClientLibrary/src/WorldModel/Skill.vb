Namespace WorldModel
''' <summary>
''' Read-only skill data. Points, school and action are stored as given, and the properties in the
''' region below read the profile passed as RequiredProfile.
''' </summary>
Public Class Skill
    ''' <summary>
    ''' Every field is assigned only in the constructor and has no setter, so a Skill's values stay
    ''' as constructed.
    ''' </summary>
    Private SkillName As String
    Private SkillPoints As Integer
    Private SkillDescription As String
    Private SkillImageId As String
    Private SkillId As String
    ''' <summary>
    ''' The school is an enumeration nested in PlayerAttributeMaster, so each skill names exactly
    ''' one of that type's Schools values.
    ''' </summary>
    Private SkillMainSchool As PlayerAttributeMaster.Schools
    Private SkillAction As PlayerAction
    ''' <summary>
    ''' Same type as the player profile in PlayerCharacterModel, which lets the proxies below mirror
    ''' that class's attribute names; here it holds the skill's values, not a player's.
    ''' </summary>
    Private RequiredProfile As PlayerAttributeMaster

    ''' <summary>
    ''' Id becomes the key in SkillSet, so it must be unique within a set. Action may be Nothing, in
    ''' which case SkillSet adds no action.
    ''' </summary>
    Public Sub New(ByVal SkillId As String, ByVal SkillName As String, ByVal SkillDescription As String, ByVal SkillImageId As String, ByVal SkillPoints As Integer, ByVal RequiredProfile As PlayerAttributeMaster, ByVal MainSchool As PlayerAttributeMaster.Schools, ByVal SkillAction As PlayerAction)
        ' Me is needed on each field because every parameter except MainSchool has the same name
        ' as its field and hides it.
        Me.SkillId = SkillId
        Me.SkillName = SkillName
        Me.SkillDescription = SkillDescription
        Me.SkillImageId = SkillImageId
        Me.RequiredProfile = RequiredProfile
        ' The parameter is called MainSchool while the field is SkillMainSchool, so Me is not
        ' needed here, but it keeps the form of the other lines.
        Me.SkillMainSchool = MainSchool
        Me.SkillAction = SkillAction
        ' SkillPoints is the fifth argument but is stored last, and the order does not matter
        ' because none of these assignments reads another field.
        Me.SkillPoints = SkillPoints
    End Sub

    ' === Properties ===
    Public ReadOnly Property Name() As String
        Get
            Return Me.SkillName
        End Get
    End Property

    Public ReadOnly Property Points() As Integer
        Get
            ' Points are returned exactly as passed in, with no range check, so zero or negative
            ' values are possible.
            Return Me.SkillPoints
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return Me.SkillDescription
        End Get
    End Property

    Public ReadOnly Property ImageId() As String
        Get
            Return Me.SkillImageId
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return Me.SkillId
        End Get
    End Property

    Public ReadOnly Property MainSchool() As PlayerAttributeMaster.Schools
        Get
            Return Me.SkillMainSchool
        End Get
    End Property

    Public ReadOnly Property Action() As PlayerAction
        Get
            Return Me.SkillAction
        End Get
    End Property

#Region " RequiredProfile access "
    ''' <summary>
    ''' All these proxies throw when RequiredProfile is Nothing.
    ''' </summary>
    Public ReadOnly Property Level() As Integer
        Get
            ' Skill proxies 11 profile values; AttributeImprovement, SchoolImprovement,
            ' SkillImprovement, XP and NextLevelXP from PlayerCharacterModel have no counterpart
            ' here.
            Return Me.RequiredProfile.Level
        End Get
    End Property
    Public ReadOnly Property Strength() As Integer
        Get
            Return Me.RequiredProfile.Strength
        End Get
    End Property

    Public ReadOnly Property Intelligence() As Integer
        Get
            Return Me.RequiredProfile.Intelligence
        End Get
    End Property

    Public ReadOnly Property Dexterity() As Integer
        Get
            Return Me.RequiredProfile.Dexterity
        End Get
    End Property

    Public ReadOnly Property Constitution() As Integer
        Get
            Return Me.RequiredProfile.Constitution
        End Get
    End Property

    Public ReadOnly Property Chivalry() As Integer
        Get
            Return Me.RequiredProfile.Chivalry
        End Get
    End Property

    Public ReadOnly Property Guilds() As Integer
        Get
            Return Me.RequiredProfile.Guilds
        End Get
    End Property

    Public ReadOnly Property Inquisition() As Integer
        Get
            Return Me.RequiredProfile.Inquisition
        End Get
    End Property

    Public ReadOnly Property Scholastics() As Integer
        Get
            Return Me.RequiredProfile.Scholastics
        End Get
    End Property

    Public ReadOnly Property MaxLife() As Integer
        Get
            ' MaxLife and MaxMana are read from RequiredProfile, so they are the skill's own
            ' values and not the player's current limits.
            Return Me.RequiredProfile.MaxLife
        End Get
    End Property

    Public ReadOnly Property MaxMana() As Integer
        Get
            Return Me.RequiredProfile.MaxMana
        End Get
    End Property
#End Region

End Class
End Namespace
