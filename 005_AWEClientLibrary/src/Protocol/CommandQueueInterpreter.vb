' Drives all client-to-server traffic. Each public action wraps a game request in a ServerCommand
' and puts it on a SyncCommandQueue, returning the command id, or "" when the queue refuses it.
' StartServer starts a Threading.Timer whose callback, MainLoopCycle, takes one command per tick
' from the queue head, turns it into a request URL or a local action, and raises
' ServerContentEvent with the parsed ServerEventList. When the queue is empty, a tick enqueues the
' heartbeat command instead. UpdateLockObject keeps ticks from overlapping and lets
' StopUpdateTimer wait for, or abort, a tick in progress. The session id from each reply replaces
' D20Session, which all later requests use for authentication.
Imports System.Threading
Imports AWEClientLibrary.WorldModel
Imports ZalleRex


Namespace Protocol
Public Class CommandQueueInterpreter

    ''' <summary>
    ''' Event codes returned by ServerEvent.GetEventCode, so listeners can tell the events in a
    ''' ServerEventList apart; for example, EnvironmentEvent reports SE_ENVIRONMENT (4) and
    ''' ErrorEvent reports SE_GAME_ERROR (10).
    ''' </summary>
    Public Shared ReadOnly SE_NOEVENT As Integer = 0
    Public Shared ReadOnly SE_PLAYER_CHARACTER As Integer = 1
    Public Shared ReadOnly SE_CAPABILITIES As Integer = 2
    Public Shared ReadOnly SE_MESSAGE As Integer = 3
    Public Shared ReadOnly SE_ENVIRONMENT As Integer = 4
    Public Shared ReadOnly SE_INVENTORY As Integer = 5
    Public Shared ReadOnly SE_SKILLS As Integer = 6
    Public Shared ReadOnly SE_QUESTS As Integer = 7
    Public Shared ReadOnly SE_AIRNOTES As Integer = 8
    Public Shared ReadOnly SE_UPLOAD_FINISHED As Integer = 9
    Public Shared ReadOnly SE_GAME_ERROR As Integer = 10
    Public Shared ReadOnly SE_NETWORK_ERROR As Integer = 11
    Public Shared ReadOnly SE_CONTROL_MESSAGE As Integer = 12
    Public Shared ReadOnly SE_NEWS As Integer = 13


    ''' <summary>
    ''' Receives the whole parsed reply of one command; the list is Nothing when ProcessCommand
    ''' caught a ParseResultException.
    ''' </summary>
    Public Delegate Sub ServerContentEventEventHandler(ByVal ContentEventList As ServerEventList)

    Public Event ServerContentEvent As ServerContentEventEventHandler
    ''' <summary>
    ''' Held by MainLoopCycle for a whole tick; a tick that cannot take it does nothing, and
    ''' StopUpdateTimer uses it to detect a running tick and wait for it.
    ''' </summary>
    Private UpdateLockObject As Object = New Object()
    Private VersionInfo As String

    ''' <summary>
    ''' Set by StartUpdateTimer and cleared by StopUpdateTimer; a tick that finishes after the stop
    ''' does not raise ServerContentEvent.
    ''' </summary>
    Private Running As Boolean
    ''' <summary>
    ''' Number of idle ticks required before a heartbeat is queued; at 0, every tick that finds the
    ''' queue empty tries to enqueue one.
    ''' </summary>
    Private ResendThreshold As Integer = 0

    ''' <summary>
    ''' Counts timer ticks, including the ones skipped by the overlap check; it is reset to 0 only
    ''' when a heartbeat was enqueued.
    ''' </summary>
    Private CallCounter As Integer = 0
    Private LoginHandle As String = ""
    Private Password As String = ""
    ''' <summary>
    ''' An empty value means not logged in; it is overwritten with the session from every successful
    ''' server reply.
    ''' </summary>
    Private D20Session As String = ""
    Private ServerIPAndPort As String
    Private ServerDirectory As String
    Private CommandQueue As SyncCommandQueue = Nothing
    ''' <summary>
    ''' File name handed to every command; in offline test mode it names the canned reply inside
    ''' Testdata_compact.
    ''' </summary>
    Private testfile As String = ""

    ''' <summary>
    ''' Thread of the tick currently inside ProcessCommandQueue, or Nothing; StopUpdateTimer aborts
    ''' it when it cannot get the lock.
    ''' </summary>
    Private currentWorker As Thread
    Private UpdateTimer As Threading.Timer

    Public Sub New(ByVal qObserver As QueueObserver)
		D20Session = ""
		CommandQueue = New SyncCommandQueue(qObserver)
		Running = False
    End Sub

    Public Function IsRunning() As Boolean
        Return Running
    End Function

    Public Function IsLoggedIn() As Boolean
        Return D20Session <> ""
    End Function

    Public Sub ForgetSession()
        D20Session = ""
    End Sub

    Public Function GetSessionId() As String
        Return D20Session
    End Function

    ''' <summary>
    ''' Stores the credentials and the server location for later requests, then starts the timer; no
    ''' login is sent here, so callers must queue one with Login.
    ''' </summary>
    Public Sub StartServer(ByVal ServerIPAndPort As String, ByVal ServerSubdomain As String, ByVal LoginHandle As String, ByVal Password As String, ByVal VersionInfo As String)
		Me.LoginHandle = LoginHandle
        Me.Password = Password
        Me.ServerIPAndPort = ServerIPAndPort
        ServerDirectory = ServerSubdomain
        Me.VersionInfo = VersionInfo
        StartUpdateTimer()
    End Sub

    ''' <summary>
    ''' Takes effect on the next Login command, because GetAuthFragment reads these fields only when
    ''' the login request URL is built.
    ''' </summary>
    Public Sub ChangeUser(ByVal LoginHandle As String, ByVal Password As String)
        Me.LoginHandle = LoginHandle
        Me.Password = Password
    End Sub

    Public Sub StopServer()
        If IsRunning() Then
            StopUpdateTimer()
        End If
    End Sub

    Public Sub PositionUpdate(ByVal pPosition As ZalleRex.TemporaryPosition)
        ' Replaces the command the queue uses as its heartbeat, so idle ticks keep reporting this
        ' latest position until StopAutoPositionUpdate.
        CommandQueue.SyncHeartbeatCmnd = New UpdatePosCommand(pPosition, testfile)
    End Sub

    Public Sub StopAutoPositionUpdate()
        CommandQueue.SyncHeartbeatCmnd = Nothing
    End Sub

    Public Sub ChangeTestfile(ByVal filename As String)
        testfile = filename
    End Sub

	Public Function Login() As String
        ' The password is not put into the command; GetAuthFragment adds it when the request URL
        ' is built.
        Return EnqueueCommand(New LoginCommand(LoginHandle, VersionInfo, testfile))
	End Function

    Public Function Ping() As String
        Return EnqueueCommand(New PingCommand(""))
    End Function 

    'for static update this method is not agnostic to the CommandQueueInterpreter, but it registers directly with the queue....
    Public Function AtomicPositionUpdate(ByVal pPosition As ZalleRex.TemporaryPosition) As String
        ' Sent once as a normal queued command, independent of the heartbeat set by
        ' PositionUpdate.
        Return EnqueueCommand(New UpdatePosCommand(pPosition, testfile))
    End Function

    Public Function DropAirnote(ByVal pPosition As ZalleRex.TemporaryPosition, ByVal UserMessage As String, ByVal style As MessageModel.MessageType, ByVal imageId As String, ByVal audioId As String) As String
        Dim dpc As New DropAirnoteCommand(pPosition, UserMessage, style, imageId, audioId, testfile)
        Return EnqueueCommand(dpc)
    End Function

    Public Function Upload(ByVal localFile As String, ByVal allowedSuffices As String()) As String
        ' Captures the current session and server location when the command is created;
        ' ProcessCommand runs uploads locally instead of through exec.gasc.
        Dim ulc As New UploadCommand(localFile, allowedSuffices, D20Session, ServerIPAndPort, ServerDirectory, testfile)
        Return EnqueueCommand(ulc)
    End Function

    Public Function ExecutePlayerAction(ByVal pPosition As ZalleRex.TemporaryPosition, ByVal pAction As Client.PlayerActionInstance, ByVal UserMessage As String) As String
        Dim pc As New PlayerActionCommand(pAction, pPosition, UserMessage, testfile)
        Return EnqueueCommand(pc)
    End Function

    Public Function AddPointSchool(ByVal school As WorldModel.PlayerAttributeMaster.Schools) As String
        Dim rsc As New RaiseSchoolCommand(school, testfile)
        Dim res As String = ""
        ' Callers get the fixed word "school" instead of the command id, or "" when the queue
        ' refused the command.
        If EnqueueCommand(rsc) <> "" Then res = "school"
        Return res
    End Function

    Public Function AddPointAttribute(ByVal attribute As WorldModel.PlayerAttributeMaster.Attributes) As String
        Dim rac As New RaiseAttributeCommand(attribute, testfile)
        Dim res As String = ""
        ' Same mapping as AddPointSchool, with "attribute".
        If EnqueueCommand(rac) <> "" Then res = "attribute"
        Return res
    End Function
    Public Function AddPointSkill(ByVal skill As WorldModel.Skill) As String
        Dim rsc As New RaiseSkillCommand(skill, testfile)
        Return EnqueueCommand(rsc)
	End Function

    Public Function Unequip(ByVal slot As WorldModel.InventoryModel.WearableSlots) As String
        Dim uec As New UnequipCommand(slot, testfile)
        Return EnqueueCommand(uec)
    End Function

    Public Function Equip(ByVal itemId As String, ByVal slot As WorldModel.InventoryModel.WearableSlots) As String
        Dim ec As New EquipCommand(itemId, slot, testfile)
        Return EnqueueCommand(ec)
	End Function

    Public Function Attack(ByVal target As WorldModel.Character) As String
        ' Only the target's id goes into the command.
        Dim ac As New AttackCommand(target.GetId(), testfile)
        Return EnqueueCommand(ac)
    End Function

	'In the game this will change soon so that howmany is not set by the user
    Public Function Drop(ByVal it As WorldModel.Item, Optional ByVal howmany As Integer = -1) As String
        Dim dc As DropCommand = Nothing
        ' Counted items carry howmany, which is -1 when the caller leaves it out; other items use
        ' the constructor without a count.
        If it.IsCounted Then
            dc = New DropCommand(it, howmany, testfile)
        Else
            dc = New DropCommand(it, testfile)
        End If
        Return EnqueueCommand(dc)
    End Function

    Public Function Pickup(ByVal it As WorldModel.Item) As String
        Dim pc As New PickupCommand(it, testfile)
        Return EnqueueCommand(pc)
    End Function

    Public Function Pickup(ByVal it As WorldModel.Item, ByVal pos As ZalleRex.TemporaryPosition) As String
        Dim pc As New PickupCommand(it, pos, testfile)
        ' The pickup position also becomes the heartbeat position before the pickup itself is
        ' queued.
        PositionUpdate(pos)
        Return EnqueueCommand(pc)
    End Function

    Public Function CancelQuest(ByVal quest As WorldModel.Quest) As String
        Dim qcc As New CancelQuestCommand(quest, testfile)
        Return EnqueueCommand(qcc)
    End Function

    ''' <summary>
    ''' Returns the command's id when SyncEnqueueCommand accepts it, otherwise ""; the public
    ''' wrappers pass this through as their success signal.
    ''' </summary>
    Private Function EnqueueCommand(ByVal c As ServerCommand) As String
        Dim res As String = ""

        If CommandQueue.SyncEnqueueCommand(c) Then
            res = c.GetCommandId()
        End If
        Return res
    End Function

    ' assumes the caller has already locked the update timer!
    Private Sub StartUpdateTimer()
        'no meaning, yet running is likely to be needed elsewhere? 
        'so: please minimize usage in order to avoid fighting shadows
        Running = True

		' The first tick comes after 500 ms, then one every 5000 ms; each tick handles at most one
		' command, so queued commands go out at that pace.
		UpdateTimer = New Threading.Timer(AddressOf MainLoopCycle, Nothing, 500, 5000)
    End Sub

    ' assumes the caller has already locked the update timer!
    Private Sub StopUpdateTimer()
        ' The timer is stopped, Running cleared and the queue emptied first, so no new tick starts
        ' work and a tick that is finishing raises no event.
        UpdateTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Running = False
        CommandQueue.SyncClear()

        ' A failed TryEnter means a tick holds the lock, and its thread is aborted; if the lock
        ' was free, it is released at once.
        If Not Monitor.TryEnter(UpdateLockObject) Then
            Try
                If Not currentWorker Is Nothing Then
                    currentWorker.Abort()
                End If
            Catch e As Exception
            End Try
        Else
            Monitor.Exit(UpdateLockObject)
        End If

        'second try without timeout
        SyncLock UpdateLockObject
        End SyncLock
        ' Reached only after the SyncLock above could be taken, so no tick is still running when
        ' the timer is disposed.
        UpdateTimer.Dispose()
        UpdateTimer = Nothing
    End Sub

	Private Sub MainLoopCycle(ByVal StatusInfo As Object)
		' Counted before the overlap check, so skipped ticks also count toward ResendThreshold.
		CallCounter += 1
		' do nothing, if the last call has not returned yet.
		If Not Monitor.TryEnter(UpdateLockObject) Then Exit Sub

		' Stored while the lock is held so StopUpdateTimer can abort this thread; it is reset in
		' Finally together with the lock release.
		currentWorker = System.Threading.Thread.CurrentThread
		Try
			ProcessCommandQueue()
		Catch ex As Threading.ThreadAbortException
			'just cleanup ...
		Finally
			currentWorker = Nothing
			Monitor.Exit(UpdateLockObject)
		End Try
	End Sub

	Private Sub ProcessCommandQueue()
		Dim pCommand As ServerCommand
		Dim rps As ServerEventList

		If CommandQueue.SyncCount() > 0 Then
			' The command is peeked, not dequeued, so it stays at the head while its request runs.
			' It is removed only afterwards, and a failure of that removal, as after
			' StopUpdateTimer cleared the queue, is ignored.
			pCommand = CommandQueue.SyncPeek()
			rps = ProcessCommand(pCommand)

			Try
				CommandQueue.SyncDequeueCommand()
			Catch ex As Exception
				' there may have been a cleaning of the Client Queue
			End Try

			If Running Then
				RaiseEvent ServerContentEvent(rps)
			End If
		Else
			'nothing to process ... send heartbeat.
			If CallCounter >= ResendThreshold Then
				' The counter resets only if a heartbeat was actually queued; the heartbeat then
				' goes out on the next tick like any other command.
				If CommandQueue.SyncEnqueueHeartbeat() Then
					CallCounter = 0
				End If
			End If
		End If
	End Sub

    ' may block for longer
    Private Function ProcessCommand(ByVal pCurrentCommand As ServerCommand) As ServerEventList
        Dim res As ServerEventList = Nothing
        Dim theServerCommand As String
        Dim isLoginCommand As Boolean

        'check whether this command needs a server call or can be answered offline
        If pCurrentCommand.sendRequest Then
            Try
                ' check whether we have to construct the login string 
                isLoginCommand = False
                If TypeOf (pCurrentCommand) Is LoginCommand Then
                    isLoginCommand = True
                End If

                ' For example, with D20Session "abc", an EquipCommand for slot TORSO and item 7
                ' puts "session=abc&action=equip&slot_id=TORSO&item_id=7" after "exec.gasc?".
                theServerCommand = ServerIPAndPort _
                + "/" + ServerDirectory + "/exec.gasc?" _
                + GetAuthFragment(isLoginCommand) _
                + "&" + pCurrentCommand.GetQueryString()

                'some special test stuff
                If Config.GetInstance.GetConfig(Config.KEY_OFFLINE_TEST) = Boolean.TrueString Then
                    ' Offline test mode replaces the URL with a local file path, so the reply is
                    ' read from the command's TestFile.
                    theServerCommand = LocalDirectoryManager.EnsureDirectory("Testdata_compact") + "\" + pCurrentCommand.TestFile
                End If

                ' do it NOW ...
                res = ServerEventParser.DoRequest(theServerCommand)
                ' Every successful reply resets the session, which is how a LoginCommand
                ' establishes it for later requests.
                D20Session = res.D20Session
            Catch pe As ParseResultException
                ' The message box blocks this tick's thread; res stays Nothing, and Nothing is
                ' what listeners receive.
                MsgBox(pe.Message)
            End Try
        Else
            'no sever call needed, create empty reply
            res = New ServerEventList
            ' Uploads run synchronously on the timer thread, and their UploadFinishedEvent becomes
            ' the reply. Any other local command gets a NoRequestEvent, so listeners still receive
            ' one reply per command.
            If pCurrentCommand.GetCommandId() = UploadCommand.COM_ID Then
                Dim ul_cmd As UploadCommand = CType(pCurrentCommand, UploadCommand)
                Dim upload_event As UploadFinishedEvent = ul_cmd.Upload()
                res.eventList.Add(upload_event)
            Else
                Dim ev As ServerEvent = New NoRequestEvent
                res.eventList.Add(ev)
            End If
        End If
        Return res
    End Function

    Private Function GetAuthFragment(ByVal isLogin As Boolean) As String
        Dim res As String = ""
        ' A login sends the login handle in the session parameter, plus the password only when one
        ' is set; all other commands send the current D20Session.
        If isLogin Then
            res = "session=" & URLEncoder.URLEncode(LoginHandle)
            If Password <> "" Then
                res += ("&password=" & URLEncoder.URLEncode(Password))
            End If
        Else
            res = "session=" & URLEncoder.URLEncode(D20Session)
        End If
        Return res
    End Function
End Class
End Namespace
