Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.WorldModel
Imports ZalleRex

Namespace Client

'***************************************************************************************
' CommandQueueClient
'***************************************************************************************
Public Class CommandQueueClient
    Implements WorldServer, ICommandQueueClient

    Private Server As CommandQueueInterpreter
    Private Caller As ICallingView
    Private observers As Collection
    Private currentAirnoteObserver As AirnoteObserver = Nothing
    Private serverBuild As String = ""
    Private World As WorldModelObj
    Private Capabilities As CapabilityModel
    Private Skills As SkillModel
    Private PC As PlayerCharacterModel
    Private Quests As QuestsModel
    Private AirNotes As AirnotesModel
    Private News As NewsModel
    Private MsgHistory As MessageHistory

    Private serverDenied As Boolean = False
    Private NetWatch As NetworkState
    Private lastNetworkOpinion As NetworkState.NetworkOpinion = NetworkState.NetworkOpinion.JUST_FINE

    '***************************************************************************************
    ' Creating an instance
    '***************************************************************************************
    Private Shared instance As CommandQueueClient = Nothing

    Public Shared Function GetConfigurationInstance(ByVal Caller As ICallingView, _
                                                    ByVal BackgroundThreadServer As CommandQueueInterpreter) _
                                                    As CommandQueueClient

        ' The first call creates the single instance, and its Caller and server are kept. Later
        ' calls return that instance and ignore their arguments.
        If instance Is Nothing Then
            instance = New CommandQueueClient(Caller, BackgroundThreadServer)
        End If
        Return instance
    End Function

    ' Retrieve an already created instance (may be null)
    '
    Public Shared Function GetConfigurationInstance() As CommandQueueClient

        ' Returns Nothing until the configuring overload has run once.
        Return instance
    End Function

    ''' <summary>
    ''' This is the same instance as the configuration instance, seen through WorldServer, and it is
    ''' Nothing before configuration.
    ''' </summary>
    Public Shared Function GetWorldServer() As WorldServer

        Return instance
    End Function

    ''' <summary>
    ''' Only World, the network watcher and the message history exist from the start. Capabilities,
    ''' Skills, PC, Quests, AirNotes and News stay Nothing until the matching server event arrives,
    ''' and their getters return Nothing before then.
    ''' </summary>
    Private Sub New(ByVal pCaller As ICallingView, ByVal pServer As CommandQueueInterpreter)

        Caller = pCaller
        observers = New Collection
        Server = pServer
        World = New WorldModelObj()
        NetWatch = New NetworkState()
        MsgHistory = New MessageHistory(30)
        ' The stored build is the baseline, so CheckServerBuild does not report the same build on
        ' every start.
        serverBuild = Config.GetInstance.GetConfig(Config.KEY_SERVERBUILD)
    End Sub

    '***************************************************************************************
    ' Requests to control the Server Link
    '***************************************************************************************
    ' Is the background thread running?
    '
    Public ReadOnly Property BackgroundIsRunning() As Boolean Implements ICommandQueueClient.BackgroundIsRunning
        Get
            Return Server.IsRunning()
        End Get
    End Property

    ' Identifies the client to the server
    '
    Public Sub AirnoteClient(ByVal airnoteObserver As AirnoteObserver) Implements ICommandQueueClient.AirnoteClient

        ' Only one airnote observer exists at a time; a new one replaces the previous one, and
        ' Nothing turns the callbacks off.
        Me.currentAirnoteObserver = airnoteObserver
    End Sub

    ' Is the server link up and successfully logged in with the server?
    '
    Public Function IsLoggedIn() As Boolean Implements ICommandQueueClient.IsLoggedIn

        Return Server.IsLoggedIn()
    End Function

    ' Start off with a new, empty world
    '
    Public Sub ResetModel() Implements ICommandQueueClient.ResetModel

        ' Every model starts as after construction, and no observer is notified.
        World = New WorldModelObj()
        Capabilities = Nothing
        Skills = Nothing
        PC = Nothing
        Quests = Nothing
        AirNotes = Nothing
        News = Nothing
        MsgHistory = New MessageHistory(30)
    End Sub

    ' Add a WorldServerObserver that will get to request playeractions
    '
    Public Sub AddObserver(ByVal observer As AWEObserver, ByVal key As String) Implements ICommandQueueClient.AddObserver

        ' Collection.Add throws when the key is already in use, so each observer needs a distinct
        ' key.
        observers.Add(observer, key)
    End Sub

    ' Delete an observer (taking it offline)
    '
    Public Sub DeleteObserver(ByVal key As String) Implements ICommandQueueClient.DeleteObserver

        ' Collection.Remove throws when the key is not present.
        observers.Remove(key)
    End Sub

    ' Get the number of connected clients (=observers)
    '
    Public Function GetNumberOfObservers() As Integer Implements ICommandQueueClient.GetNumberOfObservers

        Return observers.Count
    End Function

    ' Stop the BL from repeatedly calling commands that hypothetically would still reach the server
    ' If the server denies access, and in order to let the user stay longer in the app, we
    ' prevent further server access, e.g. when responses are still in the incoming queue.
    '
    Public Sub DenyServerAccess(ByVal flag As Boolean) Implements ICommandQueueClient.DenyServerAccess

        ' While the flag is True, every guarded request below is silently skipped. Passing False
        ' allows them again.
        Me.serverDenied = flag
    End Sub

    '***************************************************************************************
    ' Requests to the BL
    '***************************************************************************************
    ' Start a background thread
    '
    Public Sub StartServer(ByVal VersionInfo As String, ByVal LoginHandle As String, ByVal Password As String) Implements ICommandQueueClient.StartServer

        Server.StartServer(Caller.GetServerIPandPort(), Caller.GetServerSubdomain(), LoginHandle, Password, VersionInfo)
        ' Busy-waits on the calling thread until the background thread reports running. Nothing
        ' sleeps or times out here, so this never returns if the server never starts.
        Do While (Not Server.IsRunning())
        Loop ' It is 'Server busy'
    End Sub

    ' Change user name and password of the current session
    '
    Public Sub ChangeUser(ByVal LoginHandle As String, ByVal Password As String) Implements ICommandQueueClient.ChangeUser

        Server.ChangeUser(LoginHandle, Password)
    End Sub

    ' Request termination of the background thread
    '
    Public Sub StopServer() Implements ICommandQueueClient.StopServer

        ' The same guard is used by every request: a request is dropped without notice when access
        ' is denied or the thread is not running. With And rather than AndAlso, IsRunning is
        ' called even when access is denied.
        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.StopServer()
        End If
    End Sub

    ' Login using the standard login handle
    '
    Public Sub Login() Implements ICommandQueueClient.Login

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.Login()
        End If
    End Sub

    ' Update the player's position in serverland
    '
    Public Sub PositionUpdate() Implements ICommandQueueClient.PositionUpdate

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.PositionUpdate(Caller.GetPosition())
        End If
    End Sub

    ' Send a single update of the player's position
    '
    Public Sub AtomicPositionUpdate() Implements ICommandQueueClient.AtomicPositionUpdate

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.AtomicPositionUpdate(Caller.GetPosition())
        End If
    End Sub

    ' Stop sending the player's position in serverland
    '
    Public Sub StopPositionUpdates() Implements ICommandQueueClient.StopPositionUpdates

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.StopAutoPositionUpdate()
        End If
    End Sub

    ' Tell the server the configured client instance is done with THIS server session
    '
    Public Sub ForgetSession() Implements ICommandQueueClient.ForgetSession

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.ForgetSession()
        End If
    End Sub

    ' Send a Ping message to the server IP,
    ' resp. a background thread that checks for the successful start of a TCP connect
    ' (whose status shows in the PongEvent)
    '
    Public Sub Ping() Implements ICommandQueueClient.Ping


        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.Ping()
        End If
    End Sub

    ' Getter to ask for the current network status
    '
    Public Function GetLastNetworkOpinion() As NetworkState.NetworkOpinion Implements ICommandQueueClient.GetLastNetworkOpinion

        ' Optimiation: Process new failures only as long as the network status changes 
        '
        If (NetWatch.GetLastOpinion() <> NetworkState.NetworkOpinion.JUST_FINE) Then
            ' Once the opinion is JUST_FINE, the fail history is not re-analyzed here and the
            ' cached value is returned as is.
            NetWatch.AnalyzeFailHistory()
        End If

        ' Cached old status
        '
        Return NetWatch.GetLastOpinion()
    End Function

    ' Dev only: Have the server send a specific XML file as response
    '
    Public Sub ChangeTestfile(ByVal filename As String) Implements ICommandQueueClient.ChangeTestfile

        ' Unlike the other requests, this one checks only the denial flag, not whether the thread
        ' is running.
        If Not Me.serverDenied Then
            Server.ChangeTestfile(filename)
        End If
    End Sub

    '***************************************************************************************
    ' Airnote things
    '***************************************************************************************
    Function GetAirnotes() As AirnotesModel Implements ICommandQueueClient.GetAirnotes

        Return AirNotes
    End Function

    Sub DropAirnote(ByVal userMessage As String, ByVal style As MessageModel.MessageType, _
                    ByVal imageId As String, ByVal audioId As String) Implements ICommandQueueClient.DropAirnote

        If Not Me.serverDenied And Server.IsRunning() Then
            Server.DropAirnote(Caller.GetPosition(), userMessage, style, imageId, audioId)
        End If
    End Sub

    '***************************************************************************************
    ' Create a multipart request
    '***************************************************************************************
    Sub Upload(ByVal localFile As String, ByVal allowedSuffices() As String) _
                Implements ICommandQueueClient.Upload

        If Not Me.serverDenied And Server.IsRunning() Then
            Server.Upload(localFile, allowedSuffices)
        End If
    End Sub


    '***************************************************************************************
    ' Getters of model object
    '***************************************************************************************
    ' Get the session id of the connected background thread
    '
    Public Function GetSessionId() As String Implements ICommandQueueClient.GetSessionId

        Return Server.GetSessionId()
    End Function

    ' Get the chosen action of this client, and add it to those of the other clients
    ' (which the server will execute in order of arrival on receipt)
    '
    Public Sub ExecutePlayerAction(ByVal pAction As PlayerActionInstance) Implements WorldServer.ExecutePlayerAction

        If (Not Me.serverDenied) And Server.IsRunning() Then
            If pAction.AudioEffectId <> "" Then
            End If
            Server.ExecutePlayerAction(Caller.GetPosition(), pAction, Caller.GetUserMessage())
        End If
    End Sub

    ' Accept the order to equipping an item in a given slot
    '
    Public Sub Equip(ByVal itemId As String, ByVal slot As InventoryModel.WearableSlots) Implements WorldServer.Equip

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.Equip(itemId, slot)
        End If
    End Sub

    ' Spend one point in the given school
    '
    Public Sub AddPointSchool(ByVal school As PlayerAttributeMaster.Schools) Implements WorldServer.AddPointSchool

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.AddPointSchool(school)
        End If
    End Sub

    ' Spend one point in the given attribute
    '
    Public Sub AddPointAttribute(ByVal attribute As PlayerAttributeMaster.Attributes) Implements WorldServer.AddPointAttribute

        If Not Me.serverDenied And Server.IsRunning() Then
            Server.AddPointAttribute(attribute)
        End If
    End Sub

    ' Spend one point in the given skill
    '
    Public Sub AddPointSkill(ByVal skill As Skill) Implements WorldServer.AddPointSkill

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.AddPointSkill(skill)
        End If
    End Sub

    ' Attack an object
    '
    Public Sub Attack(ByVal target As Character) Implements WorldServer.Attack

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.Attack(target)
        End If
    End Sub

    ' User action to take off equipment
    '
    Public Sub Unequip(ByVal slot As InventoryModel.WearableSlots) Implements WorldServer.Unequip

        If (Not Me.serverDenied) And Server.IsRunning() Then
            Server.Unequip(slot)
        End If
    End Sub

    ' User wants to drop an item (count only relevant to stackable items)
    '
    Public Sub Drop(ByVal it As Item, ByVal howmany As Integer) Implements WorldServer.Drop

        ' A Nothing item makes the request a no-op instead of reaching the server.
        If (Not Me.serverDenied) And Server.IsRunning() And Not it Is Nothing Then
            Server.Drop(it, howmany)
        End If
    End Sub

    ' User wants to pick up an item
    '
    Public Sub Pickup(ByVal it As Item) Implements WorldServer.Pickup

        If (Not Me.serverDenied) And Server.IsRunning() And Not it Is Nothing Then
            Server.Pickup(it)
        End If
    End Sub

    ' Pickup or drop an item into or from a specific container
    '
    Public Sub Pickup(ByVal it As Item, ByVal pos As TemporaryPosition) Implements WorldServer.Pickup

        If (Not Me.serverDenied) And Server.IsRunning() And Not it Is Nothing Then
            Server.Pickup(it, pos)
        End If
    End Sub

    Public Sub CancelQuest(ByVal quest As Quest) Implements WorldServer.CancelQuest

        If (Not Me.serverDenied) And Server.IsRunning() And Not quest Is Nothing Then
            Server.CancelQuest(quest)
        End If
    End Sub

    ' Model Getters for the Views
    '
    Public Function GetInventoryModel() As InventoryModel Implements WorldServer.GetInventoryModel
        Return World.Inventory
    End Function

    Public Function GetEnvironmentModel() As EnvironmentModel Implements WorldServer.GetEnvironmentModel
        Return World.Environment
    End Function

    Public Function GetCapabilityModel() As CapabilityModel Implements WorldServer.GetCapabilityModel
        Return Capabilities
    End Function

    Public Function GetSkillModel() As SkillModel Implements WorldServer.GetSkillModel
        Return Skills
    End Function

    Public Function GetPCModel() As PlayerCharacterModel Implements WorldServer.GetPCModel
        Return PC
    End Function

    Public Function GetMsgHistory() As MessageHistory Implements WorldServer.GetMsgHistory
        Return MsgHistory
    End Function

    Public Function GetQuestsModel() As QuestsModel Implements WorldServer.GetQuestsModel
        Return Quests
    End Function

    Public Function GetNews() As NewsModel Implements WorldServer.GetNews
        Return News
    End Function

    ' Other getters to the WorldModel to be used or tested by the Views
    '
    Public Function GetWO(ByVal id As String) As WorldObject Implements WorldServer.GetWO
        Return World.WorldGetWO(id)
    End Function

    Public Function CreateActionInstance(ByVal pa As PlayerAction) As PlayerActionInstance Implements WorldServer.CreateActionInstance
        Return New PlayerActionInstance(pa)
    End Function


    '***************************************************************************************
    ' Internal PlayerAction Getters
    '***************************************************************************************
    Public Sub SortInventory(ByVal WOSorter As System.Collections.IComparer) Implements WorldServer.SortInventory
        ' Sorts the carried objects in place, then tells every observer the world changed so views
        ' redraw in the new order.
        World.Inventory.CarriedObjects.Sort(WOSorter)
        HandleWorldUpdate()
    End Sub

    Function GetCurrentPlayerPosition() As TemporaryPosition Implements WorldServer.GetCurrentPlayerPosition
        Return Caller.GetPosition()
    End Function

    '***************************************************************************************
    ' Setters for the THE model object with input from the CommandQueueInterpeter
    '***************************************************************************************
    ' Handle a queued List of server events
    '
    Public Sub HandleServerEvent(ByVal eventList As ServerEventList) Implements ICommandQueueClient.HandleServerEvent

        ' Verify the server build on the incoming events
        '
        CheckServerBuild(eventList)

        Dim newMessages As Integer = 0
        Dim newNews As Integer = 0
        Dim newNewsModel As NewsModel = Nothing
        Dim updateWorldAtEnd As Boolean = False
        Dim lastError As ErrorEvent = Nothing
        Dim serverRefusedAccess As Boolean = False

        ' First pass: Check whether there is a message or a News that needs to be shown
        ' (if multiple NewsEvent occur in the queue, collect and merge them)
        '
        For Each theEvent As ServerEvent In eventList.eventList
            ' Every message goes into the history before the views are told how many arrived, so
            ' they can read the new entries from there.
            If theEvent.GetEventCode() = CommandQueueInterpreter.SE_MESSAGE Then
                Dim messageEvent As MessageEvent = CType(theEvent, MessageEvent)

                ' HISTORY GOES AWAY, it is a queue
                MsgHistory.Add(messageEvent.GetServerMessage())

                If (messageEvent.GetServerMessage().AudioId <> "") Then
                End If
                newMessages += 1
            End If

            If theEvent.GetEventCode() = CommandQueueInterpreter.SE_NEWS Then
                ' The first news event supplies the model, and later ones in the same batch are
                ' merged into it. A batch with several news events therefore reaches HandleNews
                ' only once.
                If newNews = 0 Then
                    newNewsModel = CType(theEvent, NewsEvent).News
                Else
                    newNewsModel.MergeNews(CType(theEvent, NewsEvent).News)
                End If
                newNews += 1
            End If
        Next

        ' If there are news, handle them first
        '
        If newNews > 0 Then
            ' News and messages are delivered before any other event in the batch. So views see
            ' them before character, skill or world updates that arrived alongside.
            HandleNews(newNewsModel)
        End If

        ' Get those new message(s),
        ' also representing the countdown for a server termination 
        '
        If newMessages > 0 Then
            HandleMessages(newMessages)
        End If

        ' Second round: Process or discard all other events
        '
        For Each theEvent As ServerEvent In eventList.eventList

            ' Apart from the deferred world parts, events are applied in the order they appear in
            ' the list.
            Select Case theEvent.GetEventCode()
                    ' Ignored: Whenever we have a message, it is useless, just ignore the NoEvent
                Case CommandQueueInterpreter.SE_NOEVENT
                    HandleNoEvent()
                Case CommandQueueInterpreter.SE_GAME_ERROR
                    ' Remember the error event, as additional parameter for NotLoggedIn
                    '
                    lastError = CType(theEvent, ErrorEvent)
                Case CommandQueueInterpreter.SE_NETWORK_ERROR
                    HandleNetworkFailure(CType(theEvent, NetworkFailureEvent))
                Case CommandQueueInterpreter.SE_CONTROL_MESSAGE
                    HandleOnlineStatus(CType(theEvent, PongEvent))

                Case CommandQueueInterpreter.SE_PLAYER_CHARACTER
                    ' The model is replaced before the notification so observers read the new
                    ' character.
                    PC = CType(theEvent, PlayerCharacterEvent).GetPlayerCharacter()
                    HandleCharacterSheet()
                Case CommandQueueInterpreter.SE_CAPABILITIES
                    Capabilities = CType(theEvent, CapabilitiesEvent).GetCapabilities()
                    HandleCapabilities()

                    ' Environment and Inventory are applied together,
                    ' the world update follows at the end (declared by "updateWorldAtEnd = true")
                Case CommandQueueInterpreter.SE_ENVIRONMENT
                    ' Setting only the flag here means an environment and an inventory in the same
                    ' batch produce a single NotifyNewWorld. It comes after the online status and
                    ' login notifications, once both parts of World are in place.
                    updateWorldAtEnd = True ' update world at the end!
                    World.Environment = CType(theEvent, EnvironmentEvent).Environment
                Case CommandQueueInterpreter.SE_INVENTORY
                    updateWorldAtEnd = True ' update world at the end!
                    World.Inventory = (CType(theEvent, InventoryEvent)).Inventory

                    ' Player attributes in detail 
                    '
                Case CommandQueueInterpreter.SE_SKILLS
                    ' The model is replaced before observers are notified.
                    Skills = (CType(theEvent, SkillEvent)).Skills
                    HandleSkills()
                Case CommandQueueInterpreter.SE_QUESTS
                    Quests = (CType(theEvent, QuestsEvent)).Quests
                    HandleQuests()
                Case CommandQueueInterpreter.SE_AIRNOTES
                    AirNotes = (CType(theEvent, AirnotesEvent)).Airnotes
                    HandleAirnotes()
                Case CommandQueueInterpreter.SE_UPLOAD_FINISHED
                    HandleUploadFinished(CType(theEvent, UploadFinishedEvent))

                Case CommandQueueInterpreter.SE_MESSAGE, CommandQueueInterpreter.SE_NEWS
                    ' The messages and news have been dealt with in the first run
                Case Else
                    ' Not yet defined event
            End Select
        Next

        ' Update the online status icon if necessary
        '
        Dim newOpinion As NetworkState.NetworkOpinion = NetWatch.AnalyzeFailHistory()
        ' Observers are told on every pass while the previous opinion was JUST_FINE, even when it
        ' stays JUST_FINE. Otherwise they are told only on a change. So RETRY_LATER followed by
        ' RETRY_LATER sends nothing.
        If lastNetworkOpinion = NetworkState.NetworkOpinion.JUST_FINE OrElse _
           lastNetworkOpinion <> newOpinion Then
            lastNetworkOpinion = newOpinion

            Dim observer As AWEObserver
            For Each observer In observers
                observer.NotifyOnlineStatus(newOpinion)
            Next
        End If

        ' After applying the NetworkStatus, determine whether the server denied access
        '
        If Not lastError Is Nothing Then
            ' Only error code 2 counts as refused access. Any other code still leads to the
            ' not-logged-in notice with the flag False.
            serverRefusedAccess = (lastError.Code = ErrorEvent.UNKNOWN_LOGIN_HANDLE)
        End If

        ' Request a new Login ONLY if there is no valid session anymore
        '
        If Not Server.IsLoggedIn() Then
            Dim observer As AWEObserver
            For Each observer In observers
                observer.NotifyNotLoggedIn(serverRefusedAccess)
            Next
        End If

        ' Update the world after everything is ready
        '
        If updateWorldAtEnd Then
            ' Runs last so views redraw the world after status and login notifications for this
            ' batch.
            HandleWorldUpdate()
        End If
    End Sub

    ' Compare the server version attached to the incoming events with the local knowledge
    '
    Private Sub CheckServerBuild(ByVal eventList As ServerEventList)

        ' An empty build from the server is ignored. A different build is stored and written to
        ' the configuration, so after a restart the views are told only when the build changes
        ' again.
        If eventList.serverBuild <> "" AndAlso Me.serverBuild <> eventList.serverBuild Then
            Me.serverBuild = eventList.serverBuild
            Config.GetInstance.SetConfig(Config.KEY_SERVERBUILD, Me.serverBuild)
            Config.GetInstance.WriteConfiguration()

            ' Inform the Views of the new release
            '
            Dim observer As AWEObserver
            For Each observer In observers
                observer.NotifyNewServerBuild(Me.serverBuild)
            Next
        End If
    End Sub

    ' Do nothing in case of NoEvents
    '
    Private Sub HandleNoEvent()
    End Sub

    ' Notify all observer about the data set update
    '
    Private Sub HandleWorldUpdate()

        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyNewWorld()
        Next
    End Sub

    ' Notify all observer about News if the incoming NewsModel is newer than the old
    '
    Private Sub HandleNews(ByVal NewNews As NewsModel)
        ' Whether the new model replaces the current one is left to Supersedes. On the first news,
        ' News is still Nothing.
        If NewNews.Supersedes(News) Then
            News = NewNews

            Dim observer As AWEObserver
            For Each observer In observers
                observer.NotifyNews()
            Next
        End If
    End Sub

    ' Show MessageEvents by giving the count of new MessageEvents
    Private Sub HandleMessages(ByVal countNew As Integer)
        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyMessages(countNew)
        Next
    End Sub

    ' Show the CharacterSheet MVC of the player's own character
    '
    Private Sub HandleCharacterSheet()

        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyNewCharacter()
        Next
    End Sub

    Private Sub HandleCapabilities()

        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyNewCapabilities()
        Next
    End Sub

    ' Display an up-to-date NetworkStatus after a successful connection.
    ' (A failure returns a lastEvent of another type, and the status shows there)
    '
    Private Sub HandleOnlineStatus(ByVal pLastEvent As PongEvent)

        ' A pong reports JUST_FINE straight to the observers without touching lastNetworkOpinion.
        ' The check at the end of HandleServerEvent may then send another, different status.
        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyOnlineStatus(NetworkState.NetworkOpinion.JUST_FINE)
        Next
    End Sub

    ' Notify all observer about the player's attributes
    '
    Private Sub HandleSkills()
        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyNewSkills()
        Next
    End Sub

    Private Sub HandleAirnotes()

        ' Airnotes go only to the single registered airnote observer, not to the observers
        ' collection. Without one, the update is dropped, though AirNotes is still replaced.
        If Not Me.currentAirnoteObserver Is Nothing Then
            Me.currentAirnoteObserver.NotifyAirnotes()
        End If
    End Sub

    Private Sub HandleUploadFinished(ByVal ufe As UploadFinishedEvent)

        ' Upload results are dropped when no airnote observer is registered.
        If Not Me.currentAirnoteObserver Is Nothing Then
            Me.currentAirnoteObserver.UploadFinished(ufe.UploadId, ufe.LocalFilename)
        End If
    End Sub

    ' Failure-A type events change the Online Status
    '
    Private Sub HandleNetworkFailure(ByVal pLastEvent As NetworkFailureEvent)

        ' The failure is recorded before the analysis so that it counts in the new opinion.
        ' HandleServerEvent analyzes again after the batch and may notify a second time.
        NetWatch.ReportFailure(pLastEvent)
        Dim newView As NetworkState.NetworkOpinion = NetWatch.AnalyzeFailHistory()

        Select Case newView

            Case NetworkState.NetworkOpinion.RETRY_LONGER_TIMEOUT
                ' Give the server more time on unreliable connections
                '
                ServerEventParser.TimeOut += 7000
            Case NetworkState.NetworkOpinion.RETRY_LATER
                ' do nothing more than change the icon
            Case NetworkState.NetworkOpinion.FATAL
                ' do nothing more than change the icon
        End Select

        ' Update the online status icon if necessary
        '
        If lastNetworkOpinion = NetworkState.NetworkOpinion.JUST_FINE OrElse _
           lastNetworkOpinion <> newView Then
            lastNetworkOpinion = newView

            Dim observer As AWEObserver
            For Each observer In observers
                observer.NotifyOnlineStatus(newView)
            Next
        End If
    End Sub

    '***************************************************************************************
    ' Handler for more events
    '***************************************************************************************
    ' Notify all observers on changes in the players Quest
    '
    Public Sub HandleQuests() Implements ICommandQueueClient.HandleQuests

        Dim observer As AWEObserver
        For Each observer In observers
            observer.NotifyQuests()
        Next
    End Sub

    ' Handler for internal integrity violations (only in debug mode)
    '
    <Conditional("ConsistencyCheck")> _
    Private Sub WorldConsistencyCheck()
        Dim wo1 As WorldObject
        Dim wo2 As WorldObject

        If Not (World.Environment Is Nothing) And Not (World.Inventory Is Nothing) Then

            ' Each PushLoopContext must be matched by a PopLoopContext on the same list, so the
            ' outer and inner loops stay paired.
            World.Environment.WorldObjects.PushLoopContext()
            For Each wo1 In World.Environment.WorldObjects
                World.Inventory.CarriedObjects.PushLoopContext()

                For Each wo2 In World.Inventory.CarriedObjects
                Next

                World.Inventory.CarriedObjects.PopLoopContext()
            Next

            World.Environment.WorldObjects.PopLoopContext()
        End If
    End Sub
End Class

End Namespace
