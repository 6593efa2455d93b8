' Holds the player's profile as the server last reported it: level, four basic attributes, maximum
' life and mana, mastery in four schools, unspent improvement points and experience. Every value
' is a plain integer with a public getter and setter and no range check.
' PlayerAttributeMasterFactory fills them from the attributes of a server element. Schools and
' Attributes each end with ILLEGAL, which ParseSchool and GetSchool(Schools) return for input they
' cannot map.
Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Encapsulation of server's current knowledge of user's profile.
    ''' </summary>
    ''' <remarks>
    '''   This is neither a singleton nor an abstract class.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerAttributeMaster

        'Schools
        Public Enum Schools
            ''' <summary>
            ''' Implicit values 0 to 4 in this order, with ILLEGAL as 4. GetSchool(Integer) relies
            ''' on this numbering.
            ''' </summary>
            CHIVALRY
            GUILDS
            INQUISITION
            SCHOLASTICS
            ILLEGAL
        End Enum

        'Attributes
        Public Enum Attributes
            ''' <summary>
            ''' Implicit values 0 to 4 in this order, so CONSTITUTION is 2 and DEXTERITY is 3, with
            ''' ILLEGAL as 4.
            ''' </summary>
            STRENGTH
            INTELLIGENCE
            CONSTITUTION
            DEXTERITY
            ILLEGAL
        End Enum

        Private PlayerLevel As Integer
        Private strngth As Integer
        Private intel As Integer
        Private dex As Integer
        Private consti As Integer
        Private hpMax As Integer
        Private manaMax As Integer

        ' Will be a datatype with range=4 for mandatory rigid hierachical order. 
        Private SchoolChivalry As Integer
        Private SchoolGuilds As Integer
        Private SchoolInquisition As Integer
        Private SchoolScholastics As Integer


        ''' <summary>
        ''' Unspent points, which the factory fills from the server element. Nothing in this class
        ''' spends or recomputes them.
        ''' </summary>
        Private attrPoints As Integer
        Private schoolPoints As Integer
        Private skillPoints As Integer

        ''' <summary>
        ''' Both values are stored as the server sends them. Nothing here derives one from the other
        ''' or from Level.
        ''' </summary>
        Private upXP As Integer
        Private currXP As Integer

        ''' <summary>
        ''' CStr gives numeric text, which Enum.Parse reads as the underlying value, so 2 gives
        ''' INQUISITION. Any integer is accepted: 9 yields an undefined Schools value, not ILLEGAL
        ''' and not an exception.
        ''' </summary>
        Public Shared Function GetSchool(ByVal i As Integer) As Schools
            Return CType(System.Enum.Parse(GetType(Schools), CStr(i), True), Schools)
        End Function

        ''' <summary>
        ''' Works like GetSchool(Integer): 0 gives STRENGTH and 3 gives DEXTERITY. Out-of-range
        ''' numbers give undefined Attributes values.
        ''' </summary>
        Public Shared Function GetAttribute(ByVal i As Integer) As Attributes
            Return CType(System.Enum.Parse(GetType(Attributes), CStr(i), True), Attributes)
        End Function

        ''' <summary>
        ''' Every field starts at 0, the same as the Integer defaults.
        ''' </summary>
        Public Sub New()
            Me.Strength = 0
            Me.Intelligence = 0
            Me.Dexterity = 0
            Me.Constitution = 0
            Me.MaxLife = 0
            Me.MaxMana = 0
            Me.Chivalry = 0
            Me.Guilds = 0
            Me.Inquisition = 0
            Me.Scholastics = 0

            Me.PlayerLevel = 0
            Me.AttributeImprovement = 0
            Me.SchoolImprovement = 0
            Me.SkillImprovement = 0

            Me.upXP = 0
            Me.currXP = 0
        End Sub

        ''' <summary>
        ''' Sets the ten stats and the level. Improvement points and both XP values keep their
        ''' default of 0.
        ''' </summary>
        Public Sub New(ByVal Strength As Integer, _
                       ByVal Intelligence As Integer, _
                       ByVal Dexterity As Integer, _
                       ByVal Constitution As Integer, _
                       ByVal MaxLife As Integer, _
                       ByVal MaxMana As Integer, _
                       ByVal Chivalry As Integer, _
                       ByVal Guilds As Integer, _
                       ByVal Inquisition As Integer, _
                       ByVal Scholastics As Integer, _
                       ByVal PlayerLevel As Integer)
            Me.Strength = Strength
            Me.Intelligence = Intelligence
            Me.Dexterity = Dexterity
            Me.Constitution = Constitution
            Me.MaxLife = MaxLife
            Me.MaxMana = MaxMana
            Me.Chivalry = Chivalry
            Me.Guilds = Guilds
            Me.Inquisition = Inquisition
            Me.Scholastics = Scholastics

            Me.PlayerLevel = PlayerLevel
        End Sub

        ''' <summary>
        ''' This and the other property setters store any value as given, including negatives. No
        ''' limits are checked.
        ''' </summary>
        Public Property Level() As Integer
            Get
                Return PlayerLevel
            End Get
            Set(ByVal Value As Integer)
                PlayerLevel = Value
            End Set
        End Property

        'Getters and setters for basic attributes
        Public Property Strength() As Integer
            Get
                Return strngth
            End Get
            Set(ByVal Value As Integer)
                strngth = Value
            End Set
        End Property
        Public Property Intelligence() As Integer
            Get
                Return intel
            End Get
            Set(ByVal Value As Integer)
                intel = Value
            End Set
        End Property
        Public Property Dexterity() As Integer
            Get
                Return dex
            End Get
            Set(ByVal Value As Integer)
                dex = Value
            End Set
        End Property
        Public Property Constitution() As Integer
            Get
                Return consti
            End Get
            Set(ByVal Value As Integer)
                consti = Value
            End Set
        End Property
        Public Property MaxLife() As Integer
            Get
                Return hpMax
            End Get
            Set(ByVal Value As Integer)
                hpMax = Value
            End Set
        End Property
        Public Property MaxMana() As Integer
            Get
                Return manaMax
            End Get
            Set(ByVal Value As Integer)
                manaMax = Value
            End Set
        End Property
        Public Property Chivalry() As Integer
            Get
                Return SchoolChivalry
            End Get
            Set(ByVal Value As Integer)
                SchoolChivalry = Value
            End Set
        End Property
        Public Property Guilds() As Integer
            Get
                Return SchoolGuilds
            End Get
            Set(ByVal Value As Integer)
                SchoolGuilds = Value
            End Set
        End Property
        Public Property Inquisition() As Integer
            Get
                Return SchoolInquisition
            End Get
            Set(ByVal Value As Integer)
                SchoolInquisition = Value
            End Set
        End Property
        Public Property Scholastics() As Integer
            Get
                Return SchoolScholastics
            End Get
            Set(ByVal Value As Integer)
                SchoolScholastics = Value
            End Set
        End Property

        ' Free points for attributes and schools
        Public Property AttributeImprovement() As Integer
            Get
                Return attrPoints
            End Get
            Set(ByVal Value As Integer)
                attrPoints = Value
            End Set
        End Property
        Public Property SchoolImprovement() As Integer
            Get
                Return schoolPoints
            End Get
            Set(ByVal Value As Integer)
                schoolPoints = Value
            End Set
        End Property

        ' Points for total school+attribute specialization
        Public Property SkillImprovement() As Integer
            Get
                Return skillPoints
            End Get
            Set(ByVal Value As Integer)
                skillPoints = Value
            End Set
        End Property

        'Current XP and XP to next level
        Public Property NextLevelXP() As Integer
            Get
                Return upXP
            End Get
            Set(ByVal Value As Integer)
                upXP = Value
            End Set
        End Property
        Public Property XP() As Integer
            Get
                Return currXP
            End Get
            Set(ByVal Value As Integer)
                currXP = Value
            End Set
        End Property


        ''' <summary>
        ''' Retruns the mastery level for a school
        ''' </summary>
        ''' <param name="school">Schools.CHIVALRY for example.</param>
        ''' <returns>An integer describing the level.  Illegal for 4.</returns>
        Public Function GetSchool(ByVal school As Schools) As Integer
            ' Overloads the shared GetSchool(Integer). An Integer argument resolves to that
            ' overload and returns a Schools value, so a Schools value must be passed to get a
            ' mastery level. Schools are checked in enum order and the first match returns.
            If (school = Schools.CHIVALRY) Then
                Return Me.Chivalry
            End If
            If (school = Schools.GUILDS) Then
                Return Me.Guilds
            End If
            If (school = Schools.INQUISITION) Then
                Return Me.Inquisition
            End If
            If (school = Schools.SCHOLASTICS) Then
                Return Me.Scholastics
            End If
            ' ILLEGAL, and any value outside the four schools, returns the number 4, the
            ' underlying value of Schools.ILLEGAL.
            Return Schools.ILLEGAL
        End Function


        ''' <summary>
        ''' Returns a neatly summed up textual overview over the profile.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Reads every field through its property, one or two per line, separated by vbCrLf.
            Return "___PlayerAttributeMaster___" + vbCrLf + _
                        "Level: " + Me.Level.ToString + vbCrLf + _
                        "Strength: " + Me.Strength.ToString + "  Intelligence: " + Me.Intelligence.ToString + vbCrLf + _
                        "Dex: " + Me.Dexterity.ToString + "  Constitution: " + Me.Constitution.ToString + vbCrLf + _
                        "MaxMana: " + Me.MaxMana.ToString + "  MaxLife: " + Me.MaxLife.ToString + vbCrLf + _
                        "Chivalry: " + Me.Chivalry.ToString + "  Guilds: " + Me.Guilds.ToString + vbCrLf + _
                        "Inquisition: " + Me.Inquisition.ToString + "  Scholastics: " + Me.Scholastics.ToString + vbCrLf + _
                        "Current XP: " + Me.XP.ToString + " Needed for next level: " + Me.NextLevelXP.ToString + vbCrLf + _
                        "Remaining Points for attributes: " + Me.AttributeImprovement.ToString + " for schools: " + Me.SchoolImprovement.ToString + " for skills: " + Me.SkillImprovement.ToString
        End Function

        ''' <summary>
        ''' Empty or Nothing text, and any name Enum.Parse rejects, give ILLEGAL. Without the
        ''' ignore-case flag the match is case-sensitive, so "GUILDS" works and "guilds" does not.
        ''' Enum.Parse also takes numbers, so "1" gives GUILDS and "7" an undefined value.
        ''' </summary>
        Public Shared Function ParseSchool(ByVal schoolName As String) As Schools
            If (schoolName = "") Then
                Return Schools.ILLEGAL
            Else
                Try
                    Return System.Enum.Parse(GetType(Schools), schoolName)
                Catch ex As Exception
                    Return Schools.ILLEGAL
                End Try
            End If
        End Function

    End Class
End Namespace
