' Declares the commands a client sends to the world server and the getters for the world models it
' reads. The action methods take model objects (items, characters, quests, skills) or enum
' members. The Get methods return the inventory, environment, capability, skill, character, quest,
' message and news models.
Imports AWEClientLibrary.WorldModel
Imports ZalleRex

Namespace Client

    ''' <summary>
    ''' Interface for sending commands to the server and
    '''  reading the models of the world.
    ''' </summary>
    Public Interface WorldServer

        Sub ExecutePlayerAction(ByVal pAction As PlayerActionInstance)
        Sub Equip(ByVal itemId As String, ByVal slot As InventoryModel.WearableSlots)
        Sub Unequip(ByVal slot As InventoryModel.WearableSlots)
        Sub Attack(ByVal target As Character)
        Sub Drop(ByVal it As Item, ByVal howmany As Integer)
        Sub Pickup(ByVal it As Item)
        Sub Pickup(ByVal it As Item, ByVal pos As TemporaryPosition)
        Sub CancelQuest(ByVal quest As Quest)
        Sub AddPointSchool(ByVal school As PlayerAttributeMaster.Schools)
        Sub AddPointAttribute(ByVal attribute As PlayerAttributeMaster.Attributes)
        Sub AddPointSkill(ByVal skill As Skill)
        ''' <summary>
        ''' Returns the type that ExecutePlayerAction takes, so the result can be passed straight to
        ''' it.
        ''' </summary>
        Function CreateActionInstance(ByVal pa As PlayerAction) As PlayerActionInstance
        Function GetWO(ByVal id As String) As WorldObject
        Function GetEnvironmentModel() As EnvironmentModel
        Function GetInventoryModel() As InventoryModel
        Function GetCapabilityModel() As CapabilityModel
        Function GetSkillModel() As SkillModel
        Function GetPCModel() As PlayerCharacterModel
        Function GetQuestsModel() As QuestsModel
        Function GetMsgHistory() As MessageHistory
        Function GetNews() As NewsModel
        ''' <summary>
        ''' Any IComparer fits here, for example WOTypeComparer, which orders WorldObjects by their
        ''' type ancestry string.
        ''' </summary>
        Sub SortInventory(ByVal WOSorter As IComparer)
        Function GetCurrentPlayerPosition() As TemporaryPosition

    End Interface

End Namespace
