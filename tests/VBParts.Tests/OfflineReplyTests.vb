Imports System.IO
Imports System.Threading
Imports Xunit
Imports ZalleRex
Imports AWEClientLibrary.Client
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.Types

''' <summary>
''' The test class is itself the client's view and observer, so the callbacks below are how the
''' client reports back to the tests.
''' </summary>
Public Class OfflineReplyTests
    Implements ICallingView, AWEObserver, QueueObserver

    ''' <summary>
    ''' NotifyNewWorld sets this event, and the first test waits on it to learn that the reply has
    ''' been handled.
    ''' </summary>
    Private ReadOnly newWorld As New ManualResetEvent(False)
    ''' <summary>
    ''' The field is Shared because xUnit makes a new class instance for each test, so an instance
    ''' field would not reach the interpreter the client already keeps.
    ''' </summary>
    Private Shared interpreter As CommandQueueInterpreter

    <Fact>
    Public Sub AnOfflineReplyReachesTheObserverAndTheWorldModel()
        ' The offline reply has session S1 and an environment holding an NPC and a gold item, both
        ' near the position that GetPosition reports.
        File.WriteAllText(Path.Combine(LocalDirectoryManager.EnsureDirectory("Testdata_compact"), "world.xml"),
            "<o s=""S1""><e><c i=""npc7"" t=""NPC"" n=""Wolf"" h=""0.5"" p=""49.0090;8.4100""></c>" &
            "<it i=""g9"" t=""GOLD"" n=""Gold heap"" cnt=""25"" p=""49.0091;8.4101""><d>Some gold</d></it></e></o>")
        ' Offline mode makes the client take its replies from the test file named on the next line
        ' rather than from the network.
        Config.GetInstance().SetConfig(Config.KEY_OFFLINE_TEST, "True")
        Config.GetInstance().SetConfig(Config.KEY_DEFAULT_TEST_FILE, "world.xml")

        Dim client As CommandQueueClient = GetClient()
        ' Parsed server content from the interpreter is routed into the client.
        AddHandler interpreter.ServerContentEvent, AddressOf client.HandleServerEvent
        ' This object is registered under the tag TEST, so its NotifyNewWorld releases the wait
        ' below.
        client.AddObserver(Me, "TEST")
        client.StartServer("test", "demo", "secret")
        ' The position update makes the client issue a request, which is answered from the offline
        ' file.
        client.AtomicPositionUpdate()

        Try
            Assert.True(newWorld.WaitOne(15000), "no NotifyNewWorld")
            Dim world As AWEClientLibrary.WorldModel.WorldObjectSet = client.GetEnvironmentModel().WorldObjects
            Assert.Equal("Wolf", world.GetWO("npc7").GetNiceName())
            Assert.Equal("GOLD", world.GetWO("g9").GetItemType().GetId())
            ' The session id comes from the s attribute on the reply's root element.
            Assert.Equal("S1", client.GetSessionId())
        Finally
            ' StopServer runs even when an assertion fails, so the shared client is stopped before
            ' the next test.
            client.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub AnActionWhoseTwoParametersNameOneObjectGivesAnInstance()
        ' Here the reply goes straight to the client rather than through the interpreter, so
        ' nothing has to be waited on.
        Dim reply As String = Path.Combine(LocalDirectoryManager.EnsureDirectory("Testdata_compact"), "apple.xml")
        File.WriteAllText(reply, "<o s=""S1""><e><it i=""a1"" t=""EDIBLE"" n=""Apple"" p=""49.0091;8.4101""><d>An apple</d>" &
            "<acs><ac i=""feed""><d>Feed</d><pr i=""target"" t=""ITEM""/></ac></acs></it></e></o>")
        Config.GetInstance().SetConfig(Config.KEY_OFFLINE_TEST, "True")
        Dim client As CommandQueueClient = GetClient()
        ' With offline mode on, DoRequest reads the file, and HandleServerEvent applies the result
        ' before the next line runs.
        client.HandleServerEvent(ServerEventParser.DoRequest(reply))

        Dim feed As AWEClientLibrary.WorldModel.PlayerAction = client.GetWO("a1").GetActions().GetAction("feed")
        ' Setting the ITEM parameter to the apple's own id names Apple as the target too, which is
        ' why the expected text repeats the name.
        feed.GetParameter("target").ParamValue = "a1"
        Assert.Equal("Feed: Apple, Apple", client.CreateActionInstance(feed).ToString())
    End Sub

    ''' <summary>The client is one per process and keeps the interpreter it was first made with.</summary>
    Private Function GetClient() As CommandQueueClient
        ' The type system is shared by the process and is set up only once; GetWOType returning
        ' Nothing shows it is not set up yet.
        If TypeSystem.GetWOType() Is Nothing Then
            TypeSystem.InitializeTypeSystem()
        End If
        If interpreter Is Nothing Then
            interpreter = New CommandQueueInterpreter(Me)
        End If
        Return CommandQueueClient.GetConfigurationInstance(Me, interpreter)
    End Function

    ''' <summary>
    ''' The client calls this when it has a new world, which releases the wait in the first test.
    ''' </summary>
    Public Sub NotifyNewWorld() Implements AWEObserver.NotifyNewWorld
        newWorld.Set()
    End Sub

    ''' <summary>
    ''' The interfaces require the remaining observer callbacks, but these tests do not use them.
    ''' </summary>
    Public Sub NotifyNewCharacter() Implements AWEObserver.NotifyNewCharacter
    End Sub

    Public Sub NotifyNewCapabilities() Implements AWEObserver.NotifyNewCapabilities
    End Sub

    Public Sub NotifyNewSkills() Implements AWEObserver.NotifyNewSkills
    End Sub

    Public Sub NotifyQuests() Implements AWEObserver.NotifyQuests
    End Sub

    Public Sub NotifyMessages(newCount As Integer) Implements AWEObserver.NotifyMessages
    End Sub

    Public Sub NotifyOnlineStatus(network As NetworkState.NetworkOpinion) Implements AWEObserver.NotifyOnlineStatus
    End Sub

    Public Sub NotifyNotLoggedIn(unknownLoginHandle As Boolean) Implements AWEObserver.NotifyNotLoggedIn
    End Sub

    Public Sub NotifyNewServerBuild(newBuild As String) Implements AWEObserver.NotifyNewServerBuild
    End Sub

    Public Sub NotifyNews() Implements AWEObserver.NotifyNews
    End Sub

    Public Sub NotifyUserCommands(usrCmnds() As String) Implements QueueObserver.NotifyUserCommands
    End Sub

    ''' <summary>
    ''' The client asks the view for a user message, and this view has none to give.
    ''' </summary>
    Public Function GetUserMessage() As String Implements ICallingView.GetUserMessage
        Return ""
    End Function

    Public Function GetPosition() As TemporaryPosition Implements ICallingView.GetPosition
        ' Longitude comes first and latitude second, the same order the pickup test in
        ' WorldModelTests uses.
        Return New TemporaryPosition("8.4100", "49.0080")
    End Function

    Public Function GetServerIPandPort() As String Implements ICallingView.GetServerIPandPort
        ' Nothing is expected to listen on loopback port 1, and offline mode reads the test file
        ' instead of using this address.
        Return "http://127.0.0.1:1"
    End Function

    Public Function GetServerSubdomain() As String Implements ICallingView.GetServerSubdomain
        Return "gps-mission"
    End Function

End Class
