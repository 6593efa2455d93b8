Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Protocol

Namespace Client

    ''' <summary>
    ''' Classes implementing this Interface provide facilities for
    '''   + communication with the world server back end and
    '''   + WorldModel access to the clients (GUI threads)
    ''' </summary>
    Public Interface ICommandQueueClient

        ' ////// GUI THREAD (front end) METHODS ///////////
        '       - maintenance and reporting commands
        '       - start, login
        '       - (atomic) r/w access to model (provided by background thread)

        ' Starts QueueWriter into background thread
        Sub Login()

        ' Shuts down QueueWriter and wipes all data connected to a user session
        Sub ForgetSession()

        ' Just a wrapper for ForgetSession
        Sub StopServer()
        ' Wrapper for ForgetSession + stops network loop.
        Sub StartServer(ByVal VersionInfo As String, ByVal LoginHandle As String, ByVal Password As String)

        ' Changes the user the client is connected to. Wrapper for ForgetSession + login the client with a new user name.
        Sub ChangeUser(ByVal LoginHandle As String, ByVal Password As String)

        ' Manual ping
        Sub Ping()

        ' Stops location updates. Due to the server not providing location info, location updates are initiated at Login.
        Sub StopPositionUpdates()

        ' Hide server from user.
        Sub DenyServerAccess(ByVal flag As Boolean)

        ' Returns the current Session Id
        Function GetSessionId() As String

        ' Asks the queue if a backend thread is running.
        ReadOnly Property BackgroundIsRunning() As Boolean

        ' Tells the UI to refresh all the time.
        Sub ResetModel()

        ' Refers to the latest networkstate opinion
        Function GetLastNetworkOpinion() As NetworkState.NetworkOpinion

        ' True if the correct user has been granted login.
        Function IsLoggedIn() As Boolean

        ' Change (inner) WorldObject beneath root node
        Sub Upload(ByVal localFile As String, ByVal allowedSuffices() As String)
        ' Load inner node from TEST server simulation file.
        Sub ChangeTestfile(ByVal filename As String)

        ' (if true) subscribe the various clients to the WorldModel,
        '   This means they will get update information.
        Sub AddObserver(ByVal observer As AWEObserver, ByVal key As String)
        ''' <summary>
        ''' Takes the key the observer was registered under in AddObserver.
        ''' </summary>
        Sub DeleteObserver(ByVal key As String)
        ''' <summary>
        ''' Counts the observers currently added through AddObserver.
        ''' </summary>
        Function GetNumberOfObservers() As Integer

        ' Makes the model change its position to GPS location.
        ' Its responsibility of the MapviewClient to start and stop this thread.
        Sub PositionUpdate()

        ' Updates the position just once without a new thread.
        Sub AtomicPositionUpdate()

        ' Creates new Quests on Client-side, based on progress of tasks. Triggers update of gui.
        Sub HandleQuests()

        ' ////// SERVER (background) THREAD METHODS ///////////

        ' called by LastPackageReceiver and LPS
        Sub HandleServerEvent(ByVal eventList As ServerEventList)

        ' /////// AIRNOTE REQUESTS /////////////
        Sub AirnoteClient(ByVal airnoteObserver As AirnoteObserver)
        ''' <summary>
        ''' Drops a note carrying userMessage, with the given message style and the given image and
        ''' audio ids.
        ''' </summary>
        Sub DropAirnote(ByVal userMessage As String, ByVal style As AWEClientLibrary.WorldModel.MessageModel.MessageType, ByVal imageId As String, ByVal audioId As String)
        ''' <summary>
        ''' Returns the model that holds the notes, to be read after NotifyAirnotes.
        ''' </summary>
        Function GetAirnotes() As AirnotesModel

    End Interface


End Namespace
