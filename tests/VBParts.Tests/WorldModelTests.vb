Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit
Imports ZalleRex
Imports AWEClientLibrary
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.Types
Imports AWEClientLibrary.WorldModel

''' <summary>
''' The world model and the protocol of the client library, built from replies as the server
''' sends them.
''' </summary>
Public Class WorldModelTests

    <Fact>
    Public Sub APickupSendsItsPositionAsLongitudeAndLatitude()
        ' The gold heap is taken from a parsed environment reply, in the form the server sends.
        Dim gold As Item = CType(Reply(Of EnvironmentEvent)("<e><it i=""g9"" t=""GOLD"" n=""Gold heap"" cnt=""25"" p=""49.0091;8.4101""><d>Some gold</d></it></e>").Environment.WorldObjects.GetWO("g9"), Item)
        ' TemporaryPosition takes longitude first and latitude second, as the query string below
        ' shows.
        Dim pickup As New PickupCommand(gold, New TemporaryPosition("8.4105", "49.0085"), "")
        ' Dots are percent-encoded as %2E, so 8.4105 becomes 8%2E4105.
        Assert.Equal("action=pickup&item_id=g9&longitude=8%2E4105&latitude=49%2E0085", pickup.GetQueryString())
    End Sub

    <Fact>
    Public Sub ALetterAbove255IsSentAsItsUtf8Bytes()
        ' ü and ß are below 256 and go as single bytes %FC and %DF, and the space goes as %20,
        ' while ő is above 255 and goes as its two UTF-8 bytes %C5%91.
        Assert.Equal("Gr%FC%DFe%20Pr%C5%91ba", URLEncoder.URLEncode("Grüße Prőba"))
    End Sub

    <Fact>
    Public Sub NotFoundAndServerErrorsAreToldApartFromOtherHttpErrors()
        ' FailureFor sends a real HTTP request to a local listener that answers with the given
        ' status, so the code comes from the client's own error handling.
        Assert.Equal(NetworkFailureEvent.WebError.HTTP_404, FailureFor(404).GetErrorCode())
        Assert.Equal(NetworkFailureEvent.WebError.HTTP_500, FailureFor(500).GetErrorCode())
        ' The 403 here stands for any status other than 404 and 500.
        Assert.Equal(NetworkFailureEvent.WebError.HTTP_UNHANDLED, FailureFor(403).GetErrorCode())
    End Sub

    <Fact>
    Public Sub TwoUnhandledHttpErrorsAreFatalAsOneIs()
        ' A new state has no history, yet one 403 already makes the opinion FATAL, and a second
        ' 403 keeps it so.
        Dim state As New NetworkState()
        state.ReportFailure(FailureFor(403))
        Assert.Equal(NetworkState.NetworkOpinion.FATAL, state.AnalyzeFailHistory())
        state.ReportFailure(FailureFor(403))
        Assert.Equal(NetworkState.NetworkOpinion.FATAL, state.AnalyzeFailHistory())
    End Sub

    <Fact>
    Public Sub ACountedItemsCloneKeepsItsNameSlotsAndActions()
        ' The item has a count of 3, the slot LEFT_HAND and one action, eat.
        Dim apple As Item = CType(Reply(Of InventoryEvent)("<in><it i=""104"" t=""EDIBLE"" n=""Apple"" cnt=""3"" sls=""LEFT_HAND""><d>Tasty</d><acs><ac i=""eat""><d>Eat it</d></ac></acs></it></in>").Inventory.CarriedObjects.GetWO("104"), Item)
        Dim clone As Item = CType(apple.ShallowClone(), Item)
        ' The count is appended to the name in brackets, so Apple with cnt 3 becomes Apple (3).
        Assert.Equal("Apple (3)", clone.GetNiceName())
        Assert.True(clone.Fits(InventoryModel.WearableSlots.LEFT_HAND))
        Assert.NotNull(clone.GetActions().GetAction("eat"))
    End Sub

    <Fact>
    Public Sub ASkillWithAnUnknownOrNoSchoolHasNoSchool()
        ' Skill x names the school MAGIC and y names none, and both come out as ILLEGAL.
        Dim skills As SkillSet = Reply(Of SkillEvent)("<sks><s i=""x"" n=""X"" sch=""MAGIC"" pts=""1""><d>X</d></s><s i=""y"" n=""Y"" pts=""1""><d>Y</d></s></sks>").Skills.PlayerSkills
        Assert.Equal(PlayerAttributeMaster.Schools.ILLEGAL, skills.GetSkill("x").MainSchool)
        Assert.Equal(PlayerAttributeMaster.Schools.ILLEGAL, skills.GetSkill("y").MainSchool)
    End Sub

    <Fact>
    Public Sub AFilteredActionSetKeepsItsFilterAfterToString()
        ' ToString still mentions shout, but enumerating afterwards yields only look, so ToString
        ' did not drop the filter.
        Dim actions As PlayerActionSet = LookNotShout()
        Assert.Contains("shout", actions.ToString())
        Assert.Equal({"look"}, Ids(actions))
    End Sub

    <Fact>
    Public Sub AFilteredActionSetKeepsItsFilterWhenAppended()
        Dim actions As PlayerActionSet = LookNotShout()
        Dim all As New PlayerActionSet()
        ' Append takes in both actions, filtered or not, while the source set keeps its filter.
        all.Append(actions)
        Assert.Equal({"look", "shout"}, Ids(all))
        Assert.Equal({"look"}, Ids(actions))
    End Sub

    <Fact>
    Public Sub AFractionalRangeIsReadAlikeUnderACommaCulture()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma, yet the range 12.5 must still come back as
        ' 12.5.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim actions As PlayerActionSet = Reply(Of CapabilitiesEvent)("<acs><ac i=""throw""><d>Throw</d><pr i=""target"" t=""CHARACTER"" rng=""12.5""/></ac></acs>").GetCapabilities().GetActionSet()
            Assert.Equal(12.5, actions.GetAction("throw").GetParameter("target").ParamRange)
        Finally
            ' The culture is restored even when the assertion fails, because the same thread may
            ' run other tests.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>The one event of type T that the offline reply with this content gives.</summary>
    Private Shared Function Reply(Of T)(content As String) As T
        ' The process shares one type system, which is set up on first use only.
        If TypeSystem.GetWOType() Is Nothing Then
            TypeSystem.InitializeTypeSystem()
        End If
        Dim file As String = Path.Combine(LocalDirectoryManager.EnsureDirectory("Testdata_compact"), "worldmodel.xml")
        ' The content is wrapped in the same root, with session S1, that the other offline replies
        ' use.
        IO.File.WriteAllText(file, "<o s=""S1"">" & content & "</o>")
        ' Offline mode makes DoRequest read the file path as its reply, and FailureFor turns the
        ' mode off, so each call sets it again.
        Config.GetInstance().SetConfig(Config.KEY_OFFLINE_TEST, "True")
        ' Single throws unless exactly one event of type T was parsed.
        Return ServerEventParser.DoRequest(file).eventList.OfType(Of T)().Single()
    End Function

    ''' <summary>The capabilities "look" (no parameter) and "shout" (an open text parameter), filtered to "look".</summary>
    Private Shared Function LookNotShout() As PlayerActionSet
        Dim actions As PlayerActionSet = Reply(Of CapabilitiesEvent)("<acs><ac i=""look""><d>Look</d></ac><ac i=""shout""><d>Shout</d><pr i=""text"" t=""TEXT""/></ac></acs>").GetCapabilities().GetActionSet()
        ' The filter gets the CHARACTER type, and look passes because it has no parameter, while
        ' shout with its TEXT parameter does not.
        actions.SetFilter(New NoOrThisParameterFilter(TypeSystem.GetWOType("CHARACTER")))
        Return actions
    End Function

    Private Shared Function Ids(actions As PlayerActionSet) As String()
        ' Cast lets LINQ enumerate the set, and that enumeration goes through the set's filter.
        Return actions.Cast(Of PlayerAction)().Select(Function(a) a.Id).ToArray()
    End Function

    ''' <summary>The failure that a request gets from a local server answering with this HTTP status.</summary>
    Private Shared Function FailureFor(status As Integer) As NetworkFailureEvent
        ' Port 0 picks a free loopback port, which is released again so the HttpListener can take
        ' it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim server As New HttpListener()
        server.Prefixes.Add(url)
        server.Start()
        Try
            ' A background task answers exactly one request with the status and an empty body
            ' while this thread sends the request.
            Dim answer As Task = Task.Run(Sub()
                                              Dim context As HttpListenerContext = server.GetContext()
                                              context.Response.StatusCode = status
                                              context.Response.Close()
                                          End Sub)
            ' With offline mode off, DoRequest really sends the HTTP request.
            Config.GetInstance().SetConfig(Config.KEY_OFFLINE_TEST, "False")
            ' The session parameter is empty, and the path only has to fall under the listener's
            ' prefix to reach it.
            Dim failure As NetworkFailureEvent = ServerEventParser.DoRequest(url & "gps-mission/exec.gasc?session=").eventList.OfType(Of NetworkFailureEvent)().Single()
            ' Waiting lets the answer task finish, and brings up any exception it threw, before
            ' the listener closes.
            answer.Wait()
            Return failure
        Finally
            server.Close()
        End Try
    End Function

End Class
