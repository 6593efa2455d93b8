Imports AWEClientLibrary.Protocol

Namespace Client

    ''' <summary>
    ''' Observers of the queue implement this Interface
    '''  and can detect when calls are initiated either as a
    '''  result of service or user-triggered requests.
    ''' </summary>
    Public Interface AWEObserver

        ' world tree has been updated
        Sub NotifyNewWorld()
        ' character stats have changed
        Sub NotifyNewCharacter()
        ' actions available for the player character have changed
        Sub NotifyNewCapabilities()
        ' skills available for the player character have changed
        Sub NotifyNewSkills()
        ' the number of quests have changed
        Sub NotifyQuests()
        ' count() > current count
        Sub NotifyMessages(ByVal newCount As Integer)
        ''' <summary>
        ''' Receives a network opinion of the same kind GetLastNetworkOpinion returns.
        ''' </summary>
        Sub NotifyOnlineStatus(ByVal network As NetworkState.NetworkOpinion)
        ''' <summary>
        ''' The flag tells whether the login handle itself was not known.
        ''' </summary>
        Sub NotifyNotLoggedIn(ByVal unknownLoginHandle As Boolean)
        ' if the servers build version has changed
        Sub NotifyNewServerBuild(ByVal newBuild As String)
        ' count() > current count
        Sub NotifyNews()

    End Interface

End Namespace
