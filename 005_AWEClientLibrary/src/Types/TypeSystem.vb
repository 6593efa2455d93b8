Namespace Types
    ''' <summary>
    ''' Represents the game's type system
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TypeSystem
        ' before you touch any of these constants above, make sure that you take note
        ' of the fact that their value in most instances defines the type id value that
        ' is deserialized from the server. If you change any of these constants, then
        ' this typeid won't map anymore to a valid wotype and all logic will break
        ''' <summary>ID for the gold/money object type</summary>
        Public Shared GOLD_ID As String = "GOLD"
        ''' <summary>ID for the character wo type</summary>
        Public Shared CHAR_ID As String = "CHARACTER"
        ''' <summary>ID for the item base wo type</summary>
        Public Shared ITEM_ID As String = "ITEM" ' don't ever touch this value, its significant
        ' wotype hierarchy is cached in objects of type WorldObjectType. this variable is only for direct access by TypeSystem
        Private Shared RootType As WorldObjectType
        ''' <summary>Provides access to the root type in the game's type hierarchy</summary>
        Public Shared Function GetWOType() As WorldObjectType
            ' Nothing until InitializeTypeSystem has run.
            Return TypeSystem.RootType
        End Function

        ''' <summary>Provides direct access to a worldobjecttype implementation using its unique identifier</summary>
        ''' <param name="id">the type id</param>
        Public Shared Function GetWOType(ByVal id As String) As WorldObjectType
            ' Lookup by id is done by WorldObjectType itself; RootType is not consulted.
            Return WorldObjectType.GetWOType(id)
        End Function

        ''' <summary>Defines the static type bindings that make up the game's type system.</summary>
        ''' <remarks>To ensure that all types used within the game are defined, this function needs to 
        ''' be called before any other activities. If a type is maintaining a reference to a specific type
        ''' that is defined using this function it needs to be evaluated within the code rather then stored
        ''' statically.</remarks>
        Public Shared Sub InitializeTypeSystem()
            ' Every type is declared before any AddChild links it, so all declarations come first
            ' and the wiring follows.
            RootType = Types.WorldObjectType.DeclareType("OBJECT")

            ' make sure that the type ids are unique
            Dim CHAR_TYPE As WorldObjectType = WorldObjectType.DeclareType(CHAR_ID) ' so in most cases char and iten shall remain at the top of the hierarchy
            Dim BUILDING_TYPE As WorldObjectType = WorldObjectType.DeclareType("BUILDING")
            Dim ITEM_TYPE As WorldObjectType = WorldObjectType.DeclareType(ITEM_ID) ' so in most cases char and iten shall remain at the top of the hierarchy

            Dim PC_TYPE As WorldObjectType = WorldObjectType.DeclareType("PC") ' the player character
            Dim NPC_TYPE As WorldObjectType = WorldObjectType.DeclareType("NPC") ' the non-player-character

            Dim CONSUMABLE_TYPE As WorldObjectType = WorldObjectType.DeclareType("CONSUMABLE")
            Dim HANDABLE_TYPE As WorldObjectType = WorldObjectType.DeclareType("HANDABLE")
            Dim WEARABLE_TYPE As WorldObjectType = WorldObjectType.DeclareType("WEARABLE")
            Dim AMMUNITION_TYPE As WorldObjectType = WorldObjectType.DeclareType("AMMUNITION")
            Dim JEWELRY_TYPE As WorldObjectType = WorldObjectType.DeclareType("JEWELRY")

            Dim ORAL_ADMIN_TYPE As WorldObjectType = WorldObjectType.DeclareType("ORAL")
            Dim RECTAL_ADMIN_TYPE As WorldObjectType = WorldObjectType.DeclareType("RECTAL")
            Dim QUAFFABLE_TYPE As WorldObjectType = WorldObjectType.DeclareType("QUAFFABLE")
            Dim EDIBLE_TYPE As WorldObjectType = WorldObjectType.DeclareType("EDIBLE")

            Dim WEAPON_TYPE As WorldObjectType = WorldObjectType.DeclareType("WEAPON")
            Dim SHIELD_TYPE As WorldObjectType = WorldObjectType.DeclareType("SHIELD")

            Dim ONE_HANDED_TYPE As WorldObjectType = WorldObjectType.DeclareType("ONE_HANDED")
            Dim TWO_HANDED_TYPE As WorldObjectType = WorldObjectType.DeclareType("TWO_HANDED")

            Dim HEAD_TYPE As WorldObjectType = WorldObjectType.DeclareType("CAP")
            Dim SHOE_TYPE As WorldObjectType = WorldObjectType.DeclareType("SHOES")
            Dim LEG_TYPE As WorldObjectType = WorldObjectType.DeclareType("TROUSERS")
            Dim HAND_TYPE As WorldObjectType = WorldObjectType.DeclareType("MITTENS")
            Dim TORSO_TYPE As WorldObjectType = WorldObjectType.DeclareType("GARMENTS")
            Dim ARM_TYPE As WorldObjectType = WorldObjectType.DeclareType("BRACELETS")
            Dim FACE_TYPE As WorldObjectType = WorldObjectType.DeclareType("MASK")

            Dim FINGER_TYPE As WorldObjectType = WorldObjectType.DeclareType("RING")
            Dim NECK_TYPE As WorldObjectType = WorldObjectType.DeclareType("NECKLACE")
            Dim EAR_TYPE As WorldObjectType = WorldObjectType.DeclareType("EARRING")

            Dim ARROWS_TYPE As WorldObjectType = WorldObjectType.DeclareType("ARROWS")
            Dim BOLTS_TYPE As WorldObjectType = WorldObjectType.DeclareType("BOLTS")

            ' Like CHARACTER and ITEM, the gold type takes its id from its constant, so changing
            ' GOLD_ID changes the id the server must send.
            Dim MONEY_TYPE As WorldObjectType = WorldObjectType.DeclareType(GOLD_ID)
            Dim LOCKPICK_TYPE As WorldObjectType = WorldObjectType.DeclareType("LOCKPICK")
            Dim SIGN_TYPE As WorldObjectType = WorldObjectType.DeclareType("SIGN")

            Dim QUEST_ENTRY As WorldObjectType = WorldObjectType.DeclareType("QUESTENTRY")
            Dim PHOTO_TASK As WorldObjectType = WorldObjectType.DeclareType("PHOTOTASK")

            'int type
            Dim TYPE_BASE As WorldObjectType = WorldObjectType.DeclareType("TYPE")
            ' TYPE and its children describe value kinds, not world objects. They hang under the
            ' root beside CHARACTER, ITEM and BUILDING.
            Dim TYPE_TEXT As WorldObjectType = WorldObjectType.DeclareType("TEXT")
            Dim TYPE_INTEGER As WorldObjectType = WorldObjectType.DeclareType("NUMBER")
            Dim TYPE_DATE As WorldObjectType = WorldObjectType.DeclareType("DATE")
            Dim TYPE_Distance As WorldObjectType = WorldObjectType.DeclareType("DISTANCE")
            Dim TYPE_Location As WorldObjectType = WorldObjectType.DeclareType("LOCATION")


            ' BUILDING gets no children here, so it is a leaf directly under the root.
            RootType.AddChild(CHAR_TYPE)
            RootType.AddChild(ITEM_TYPE)
            RootType.AddChild(BUILDING_TYPE)

            ' type declaration
            RootType.AddChild(TYPE_BASE)


            ' create character type hierarchy
            CHAR_TYPE.AddChild(NPC_TYPE)
            ' NPC and PC are the only character subtypes.
            CHAR_TYPE.AddChild(PC_TYPE)


            ' create item type hierarchy
            ITEM_TYPE.AddChild(CONSUMABLE_TYPE)
            ITEM_TYPE.AddChild(HANDABLE_TYPE)
            ITEM_TYPE.AddChild(WEARABLE_TYPE)

            ITEM_TYPE.AddChild(AMMUNITION_TYPE)
            ITEM_TYPE.AddChild(JEWELRY_TYPE)
            ' GOLD sits directly under ITEM, so money is an item in the hierarchy.
            ITEM_TYPE.AddChild(MONEY_TYPE)

            ITEM_TYPE.AddChild(LOCKPICK_TYPE)
            ITEM_TYPE.AddChild(SIGN_TYPE)

            ' CONSUMABLE splits into ORAL and RECTAL. Only ORAL has further children, EDIBLE and
            ' QUAFFABLE.
            CONSUMABLE_TYPE.AddChild(ORAL_ADMIN_TYPE)
            CONSUMABLE_TYPE.AddChild(RECTAL_ADMIN_TYPE)

            ORAL_ADMIN_TYPE.AddChild(EDIBLE_TYPE)
            ORAL_ADMIN_TYPE.AddChild(QUAFFABLE_TYPE)

            HANDABLE_TYPE.AddChild(WEAPON_TYPE)
            HANDABLE_TYPE.AddChild(SHIELD_TYPE)

            WEAPON_TYPE.AddChild(ONE_HANDED_TYPE)
            WEAPON_TYPE.AddChild(TWO_HANDED_TYPE)

            WEARABLE_TYPE.AddChild(HEAD_TYPE)
            WEARABLE_TYPE.AddChild(SHOE_TYPE)
            WEARABLE_TYPE.AddChild(LEG_TYPE)
            WEARABLE_TYPE.AddChild(HAND_TYPE)
            WEARABLE_TYPE.AddChild(TORSO_TYPE)
            WEARABLE_TYPE.AddChild(ARM_TYPE)
            WEARABLE_TYPE.AddChild(FACE_TYPE)

            JEWELRY_TYPE.AddChild(FINGER_TYPE)
            JEWELRY_TYPE.AddChild(NECK_TYPE)
            JEWELRY_TYPE.AddChild(EAR_TYPE)

            AMMUNITION_TYPE.AddChild(ARROWS_TYPE)
            AMMUNITION_TYPE.AddChild(BOLTS_TYPE)

            ' PHOTOTASK and QUESTENTRY are items through SIGN, not separate top-level types.
            SIGN_TYPE.AddChild(PHOTO_TASK)
            SIGN_TYPE.AddChild(QUEST_ENTRY)

            TYPE_BASE.AddChild(TYPE_TEXT)
            TYPE_BASE.AddChild(TYPE_INTEGER)
            TYPE_BASE.AddChild(TYPE_DATE)
            TYPE_BASE.AddChild(TYPE_Distance)
            TYPE_BASE.AddChild(TYPE_Location)

        End Sub
    End Class
End Namespace
