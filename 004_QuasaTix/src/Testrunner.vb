' Windows Form that runs the client's self-tests one after another, driven by events from the
' client library. StartTests switches the configuration to offline testing, registers the form as
' observer and airnote client, and stops position updates. It then builds the ordered test list
' and dispatches once. From then on, each observer callback forwards its event code to
' TestDispatcher, which runs the current test until it reports Done and then advances. When a test
' is not yet done, TestDispatcher returns and waits for the next event. Once the list runs out,
' Cleanup restores the saved offline setting, detaches and resets the client, and closes the form.
Imports QuasaTix.Testing
Imports ZalleRex
Imports AWEClientLibrary
Imports AWEClientLibrary.Client
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.WorldModel


Public Class Testrunner
	Implements AWEClientLibrary.Client.AWEObserver
	Implements AWEClientLibrary.Client.AirnoteObserver

	Public Sub New()
		MyBase.New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	''' <summary>
	''' Read before the tests switch to offline mode, so Cleanup can write the earlier value back.
	''' </summary>
	Private OldOfflineSettings As Boolean ' Reset post test
	''' <summary>
	''' True only when the form was closed through the skip button.
	''' </summary>
	Public Skipped As Boolean = False
	Private Sub ButtonRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
			Handles ButtonRun.Click
		' Both buttons are disabled so a run cannot be started twice or skipped partway through.
		ButtonSkipTests.Enabled = False
		ButtonRun.Enabled = False
		StartTests()
	End Sub


	Private Sub ButtonSkipTests_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
			Handles ButtonSkipTests.Click
		Skipped = True
		Me.Close()
	End Sub

	Private Sub StartTests()
		' Boolean.Parse throws a FormatException unless the stored value reads as True or False.
		OldOfflineSettings = Boolean.Parse(Config.GetInstance.GetConfig(Config.KEY_OFFLINE_TEST))
		Config.GetInstance.SetConfig(Config.KEY_OFFLINE_TEST, Boolean.TrueString) ' No serverside changes
		' The key TESTRUNNER must match the DeleteObserver call in Cleanup.
		CommandQueueClient.GetConfigurationInstance.AddObserver(Me, "TESTRUNNER")
		CommandQueueClient.GetConfigurationInstance.AirnoteClient(Me) ' NOTE, dont listen for airnotes normally
		CommandQueueClient.GetConfigurationInstance.StopPositionUpdates()

		Tests = New Microsoft.VisualBasic.Collection()
		Tests.Add(New TemporaryPositionTest)
		Tests.Add(New TypeSystemTests)
		Tests.Add(New GPSMissionTypeSystemTests)
		Tests.Add(New SkillSystemTest1)
		Tests.Add(New InventoryTest1)
		Tests.Add(New ErrorTest)
		Tests.Add(New WorldObjectTests1)
		Tests.Add(New MessageHistoryTest)
		Tests.Add(New GetClosestTest)
		Tests.Add(New AirnoteTest)
		Tests.Add(New NewsTest1)
		Tests.Add(New NewsTest2)
		Tests.Add(New NewsTest3)
		Tests.Add(New QuestListTest)
		Tests.Add(New ParserPerformanceTest)

		' The enumerator is placed on the first test because TestDispatcher reads Current straight
		' away; an empty list would make that read fail.
		TestPointer = Tests.GetEnumerator()
		TestPointer.MoveNext()
		' The bar advances one step each time a test reports Done, so it reaches Maximum after the
		' last test.
		ProgressBar1.Maximum = Tests.Count
		ProgressBar1.Value = 0

		' The first dispatch carries no event, so tests that need none run at once.
		Me.TestDispatcher(0, "", Nothing, False)
	End Sub

	Private Sub TestDispatcher(newMsgCount As Integer, eventCode As String, PC As PlayerCharacterModel, unknownUserHandle As Boolean)
		Dim done As Boolean

		Dim currentTest As Testing.Test = Nothing
		done = False
		' For example, QuestListTest runs once here and is still not done, so the loop stops. On
		' the next notification it runs its second step, reports Done, and the loop moves past it.
		Do
			currentTest = CType(TestPointer.Current, Testing.Test)
			' Advance if necessary
			If currentTest.Done() Then
				' MoveNext returns False after the last test, which ends the loop and leads to
				' Cleanup.
				done = Not TestPointer.MoveNext()
				ProgressBar1.Value = ProgressBar1.Value + 1
			Else
				LabelCurrentTestName.Text = currentTest.GetName()
				Me.Refresh()

				' If the test is still not done after this call, the loop ends and the test waits
				' for the next event.
				currentTest.Run(newMsgCount, eventCode, PC, unknownUserHandle)
			End If
		Loop Until done Or Not currentTest.Done()
		If done Then
			Cleanup()
		End If
	End Sub



	''' <summary>
	''' Keeps the position in Tests between dispatches, so each event resumes with the test where
	''' the last one stopped.
	''' </summary>
	Private TestPointer As IEnumerator
	Private Tests As Microsoft.VisualBasic.Collection

	Public Sub Cleanup()
		Config.GetInstance.SetConfig(Config.KEY_OFFLINE_TEST, OldOfflineSettings.ToString)
		CommandQueueClient.GetConfigurationInstance.DeleteObserver("TESTRUNNER")
		CommandQueueClient.GetConfigurationInstance.AirnoteClient(Nothing)
		' Clears any test file name that a test set through ChangeTestfile.
		CommandQueueClient.GetConfigurationInstance.ChangeTestfile("")
		CommandQueueClient.GetConfigurationInstance.ForgetSession()
		CommandQueueClient.GetConfigurationInstance.ResetModel()
		Me.Close()
	End Sub

	' WORLD ADAPTER

	Sub NotifyMessages(newCount As Integer) Implements Client.AWEObserver.NotifyMessages
		' Each callback forwards its Test event code, plus any data that event carries, to the
		' current test.
		TestDispatcher(newCount, Testing.Test.NOTIFYMSG, Nothing, False)
	End Sub
	Sub NotifyNewCapabilities() Implements Client.AWEObserver.NotifyNewCapabilities
		TestDispatcher(0, Testing.Test.CAPA, Nothing, False)
	End Sub

	Sub NotifyNotLoggedIn(ByVal unknownUserHandle As Boolean) Implements Client.AWEObserver.NotifyNotLoggedIn
		TestDispatcher(0, Testing.Test.NOTLOGGEDIN, Nothing, unknownUserHandle)
	End Sub

	Sub NotifyNewCharacter() Implements Client.AWEObserver.NotifyNewCharacter
		' Only this event passes the player character model, fetched from the world server at the
		' time of the call.
		TestDispatcher(0, Testing.Test.PC, CommandQueueClient.GetWorldServer().GetPCModel(), False)
	End Sub

	Sub NotifyQuests() Implements Client.AWEObserver.NotifyQuests
		TestDispatcher(0, Testing.Test.QUESTS, Nothing, False)
	End Sub

	Sub NotifyNewWorld() Implements Client.AWEObserver.NotifyNewWorld
		TestDispatcher(0, Testing.Test.WORLD, Nothing, False)
	End Sub

	Sub NotifyNews() Implements Client.AWEObserver.NotifyNews
		TestDispatcher(0, Testing.Test.NEWS, Nothing, False)
	End Sub

	''' <summary>
	''' Events with empty handlers are never forwarded, so no test can wait on them.
	''' </summary>
	Sub NotifyOnlineStatus(ByVal online As NetworkState.NetworkOpinion) _
			Implements Client.AWEObserver.NotifyOnlineStatus
	End Sub

	Sub NotifyNewSkills() Implements Client.AWEObserver.NotifyNewSkills
	End Sub

	Sub NotifyNewServerBuild(ByVal newBuild As String) Implements AWEObserver.NotifyNewServerBuild
	End Sub
	'AIRNOTE ADAPTER
	Sub NotifyAirnotes() Implements Client.AirnoteObserver.NotifyAirnotes
		TestDispatcher(0, Testing.Test.AIRNOTE, Nothing, False)
	End Sub

	Sub UploadFinished(ByVal uploadId As String, ByVal localFile As String) Implements AirnoteObserver.UploadFinished
	End Sub
End Class
