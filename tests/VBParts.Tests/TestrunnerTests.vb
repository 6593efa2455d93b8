Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports ZalleRex
Imports AWEClientLibrary.Client
Imports GPSMissionWM5PPC
Imports QuasaTix

Public Class TestrunnerTests

    <Fact>
    Public Sub WithCheatingTheProgramRunsTheFifteenTestsAndThenStartsTheGame()
        ' A domain of its own: the parts keep process-wide singletons (Config, CommandQueueClient).
        Dim domain As AppDomain = AppDomain.CreateDomain("program", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' The ProgramRun is created inside the new domain and returned as a reference across
            ' the boundary, so Run executes there and only its string result crosses back.
            Dim program As ProgramRun = CType(domain.CreateInstanceAndUnwrap(GetType(ProgramRun).Assembly.FullName, GetType(ProgramRun).FullName), ProgramRun)
            Dim failure As String = program.Run()
            ' The failure text doubles as the assertion message, so an exception from the other
            ' domain shows in full in the report.
            Assert.True(failure Is Nothing, failure)
        Finally
            ' Unloading the domain discards its singletons, so later tests start without them.
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' The program as Main starts it, on a UI thread of its own, offline with the default test file
    ''' and cheating on; returns a failure as text.
    ''' </summary>
    Public Class ProgramRun
        Inherits MarshalByRefObject

        ''' <summary>
        ''' These are the fifteen test names in the order the Testrunner's label must show them, and
        ''' they are compared element by element with what the label reported.
        ''' </summary>
        Private ReadOnly expected As String() = {"TemporaryPositionTest", "TypeSystemTests", "GPSMission Type Tests",
            "SkillSystemTest1", "InventoryTest1", "ErrorTest1", "WorldObjectTests1", "MessageHistoryTest",
            "GetClosestTest / Environment", "AirnoteTest", "NewsTest1", "NewsTest2", "NewsTest3", "QuestListTest",
            "ParserPerformanceTest"}
        ''' <summary>
        ''' The UI thread sets this field and the test thread polls it.
        ''' </summary>
        Private form As MainForm

        ''' <summary>
        ''' Returns Nothing on success and the full exception text otherwise, so a failed assertion
        ''' inside the domain reaches the caller as a string.
        ''' </summary>
        Public Function Run() As String
            Try
                RunProgram()
                Return Nothing
            Catch ex As Exception
                Return ex.ToString()
            End Try
        End Function

        Private Sub RunProgram()
            ' This is the config the program loads at start: offline with noop.xml, no remote
            ' media, cheating on, an empty server build, and the THEENB end marker.
            File.WriteAllLines(Path.Combine(LocalDirectoryManager.EnsureDirectory("Config"), "gpsmission.cfg"),
                {"ip,http://127.0.0.1:1", "subdir,gps-mission", "player,demo", "password,secret", "offline,True",
                 "testfile,noop.xml", "remote_media,False", "replay_file,replay.nmea", "cheating,True", "serverbuild,", "THEENB"})
            Dim shown As New ManualResetEvent(False)
            ' The form runs its own message loop on a dedicated STA thread, as Windows Forms
            ' requires, which leaves this thread free to poll and assert.
            Dim ui As New Thread(Sub()
                                     Dim mainForm As New MainForm(New Size(240, 320))
                                     ' The handler is attached only to the main game form, so
                                     ' shown marks that the game itself came up.
                                     AddHandler mainForm.Shown, Sub() shown.Set()
                                     form = mainForm
                                     Application.Run(mainForm)
                                 End Sub)
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            Try
                Dim runner As Testrunner = Nothing
                Assert.True(WaitFor(Function()
                                        ' form.Invoke needs a created handle, so the open forms
                                        ' are searched on the UI thread only once the handle
                                        ' exists.
                                        runner = If(form IsNot Nothing AndAlso form.IsHandleCreated, OnUi(Function() Application.OpenForms.OfType(Of Testrunner)().FirstOrDefault()), Nothing)
                                        Return runner IsNot Nothing
                                    End Function, 30000), "no Testrunner before the game")
                ' The game form must not have been shown yet, because the Testrunner has to come
                ' up first.
                Assert.False(shown.WaitOne(0), "the game came up before the Testrunner")

                Dim names As New List(Of String)
                Dim progress As Integer = 0
                Dim closed As New ManualResetEvent(False)
                ' The handlers are attached and Run is clicked in a single UI call, so no label
                ' change after the click can be missed.
                OnUi(Function()
                         Dim label As Label = runner.Controls.OfType(Of Label)().Single()
                         Dim bar As ProgressBar = runner.Controls.OfType(Of ProgressBar)().Single()
                         ' Each label change records the name of the test now running.
                         AddHandler label.TextChanged, Sub() names.Add(label.Text)
                         AddHandler runner.FormClosed, Sub()
                                                           ' The bar's value is read as the form closes, while
                                                           ' its controls still exist.
                                                           progress = bar.Value
                                                           closed.Set()
                                                       End Sub
                         runner.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Run").PerformClick()
                         Return True
                     End Function)
                ' The whole run gets up to two minutes, and the message lists the names seen so
                ' far.
                Assert.True(closed.WaitOne(120000), "the Testrunner did not close; tests seen: " & String.Join(", ", names))
                Assert.Equal(expected, names.ToArray())
                ' The bar ends at 15, the number of names in expected.
                Assert.Equal(15, progress)

                ' The game starts after the run: it observes the client and logs in with the default test file.
                Assert.True(shown.WaitOne(30000), "the game did not start")
                ' The parameterless overload fetches the client instance the game already created.
                Dim client As CommandQueueClient = CommandQueueClient.GetConfigurationInstance()
                Assert.True(WaitFor(Function() client.IsLoggedIn(), 20000), "the game did not log in")
                Assert.Equal(1, client.GetNumberOfObservers())
                ' With noop.xml as the reply, the login yields no quests model and an empty
                ' message history.
                Assert.Null(client.GetQuestsModel())
                Assert.Equal(0, client.GetMsgHistory().GetHistory().Count)
            Finally
                ' Exit is posted to the UI thread, and if no handle was ever created the thread is
                ' left to the Join timeout.
                If form IsNot Nothing AndAlso form.IsHandleCreated Then
                    form.BeginInvoke(New MethodInvoker(AddressOf Application.Exit))
                End If
                ' Join waits at most 10 seconds, so a hung UI thread cannot block the test for
                ' ever.
                ui.Join(10000)
            End Try
        End Sub

        Private Function OnUi(Of T)(ByVal f As Func(Of T)) As T
            ' Invoke runs f on the UI thread and blocks until it returns, and form must already
            ' have a handle.
            Return CType(form.Invoke(f), T)
        End Function

        ''' <summary>
        ''' Checks the condition first and then every 100 ms, and returns False once more than the
        ''' given milliseconds have passed without it holding.
        ''' </summary>
        Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal milliseconds As Integer) As Boolean
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Do Until condition()
                If watch.ElapsedMilliseconds > milliseconds Then
                    Return False
                End If
                Thread.Sleep(100)
            Loop
            Return True
        End Function
    End Class

End Class
