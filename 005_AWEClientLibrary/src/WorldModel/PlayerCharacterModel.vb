Namespace WorldModel
''' <summary>
''' Combines the shared character data with the player's attribute profile. Life and mana are held
''' here and can be set for updates.
''' </summary>
Public Class PlayerCharacterModel
    ''' <summary>
    ''' Holds the current mana, which starts as the constructor's Mana argument and afterwards
    ''' changes only through the Mana setter.
    ''' </summary>
    Private manaActual As Integer
    Private hitPointsActual As Integer

    Public Property Mana() As Integer
        Get
            Return manaActual
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored as given, with no check against MaxMana or zero, so a setter of
            ' -5 or of MaxMana + 10 keeps exactly that number.
            manaActual = Value
        End Set
    End Property

    ''' <summary>
    ''' Current life lives in this class while MaxLife is read from PlayerProfile, so the two can
    ''' disagree; nothing here keeps Life within 0..MaxLife.
    ''' </summary>
    Public Property Life() As Integer
        Get
            Return hitPointsActual
        End Get
        Set(ByVal Value As Integer)
            hitPointsActual = Value
        End Set
    End Property

    ' VARIABLES
    Private StandardFeatures As Character
    ''' <summary>
    ''' Every proxy property below reads through this field, so it must not be Nothing before any of
    ''' them is used.
    ''' </summary>
    Private PlayerProfile As PlayerAttributeMaster

    ' CONSTRUCTOR
    Public Sub New(ByVal CharacterData As Character, ByVal PlayerData As PlayerAttributeMaster, ByVal Life As Integer, ByVal Mana As Integer)
        StandardFeatures = CharacterData
        PlayerProfile = PlayerData
        ' Me is needed because the parameter named Mana hides the property; a bare "Mana = Mana"
        ' would only reassign the parameter and leave manaActual at 0.
        Me.Mana = Mana
        ' Same reason as for Mana: without Me the Life parameter hides the property, and
        ' hitPointsActual would stay at its default of 0.
        Me.Life = Life
    End Sub

    ' METHODS
    Public Function GetStandardCharacter() As Character
        ' Returns the Character passed to the constructor, including Nothing if that is what was
        ' given.
        Return Me.StandardFeatures
    End Function

#Region " Proxy properties. "
    ''' <summary>
    ''' Each proxy reads the profile given to the constructor. A Nothing profile makes all of them
    ''' throw.
    ''' </summary>
    Public ReadOnly Property Strength() As Integer
        Get
            Return Me.PlayerProfile.Strength
        End Get
    End Property

    Public ReadOnly Property Intelligence() As Integer
        Get
            Return Me.PlayerProfile.Intelligence
        End Get
    End Property

    Public ReadOnly Property Dexterity() As Integer
        Get
            Return Me.PlayerProfile.Dexterity
        End Get
    End Property

    Public ReadOnly Property Constitution() As Integer
        Get
            Return Me.PlayerProfile.Constitution
        End Get
    End Property

    Public ReadOnly Property Chivalry() As Integer
        Get
            Return Me.PlayerProfile.Chivalry
        End Get
    End Property

    Public ReadOnly Property Guilds() As Integer
        Get
            Return Me.PlayerProfile.Guilds
        End Get
    End Property

    Public ReadOnly Property Inquisition() As Integer
        Get
            Return Me.PlayerProfile.Inquisition
        End Get
    End Property

    Public ReadOnly Property Scholastics() As Integer
        Get
            Return Me.PlayerProfile.Scholastics
        End Get
    End Property

    ''' <summary>
    ''' Upper bounds come from the profile, not from the Life and Mana fields above.
    ''' </summary>
    Public ReadOnly Property MaxLife() As Integer
        Get
            Return Me.PlayerProfile.MaxLife
        End Get
    End Property

    Public ReadOnly Property MaxMana() As Integer
        Get
            Return Me.PlayerProfile.MaxMana
        End Get
    End Property

    Public ReadOnly Property AttributeImprovement() As Integer
        Get
            Return Me.PlayerProfile.AttributeImprovement
        End Get
    End Property

    Public ReadOnly Property SchoolImprovement() As Integer
        Get
            Return Me.PlayerProfile.SchoolImprovement
        End Get
    End Property

    Public ReadOnly Property SkillImprovement() As Integer
        Get
            Return Me.PlayerProfile.SkillImprovement
        End Get
    End Property

    ''' <summary>
    ''' Level, XP and NextLevelXP are read separately from the profile, and this class does not
    ''' derive one from another.
    ''' </summary>
    Public ReadOnly Property Level() As Integer
        Get
            Return Me.PlayerProfile.Level
        End Get
    End Property

    Public ReadOnly Property XP() As Integer
        Get
            Return Me.PlayerProfile.XP
        End Get
    End Property

    Public ReadOnly Property NextLevelXP() As Integer
        Get
            Return Me.PlayerProfile.NextLevelXP
        End Get
    End Property

#End Region
End Class
End Namespace
