' Two-step quest list test driven by repeated Run calls from the runner. The first call points the
' command queue client at a quest test file and requests a position update. The second reads the
' first two quests, and the first two messages of each, from the world server's quest model. Done
' turns true once Run has been called twice.
Imports AWEClientLibrary.Client
Imports AWEClientLibrary.WorldModel

Namespace Testing
	Public Class QuestListTest
		Inherits Test

		''' <summary>
		''' Counts Run calls; it picks which step runs and drives Done.
		''' </summary>
		Private RunCount As Integer = 0

		Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
			If RunCount = 0 Then
				CommandQueueClient.GetConfigurationInstance().ChangeTestfile("questtest1.xml")
				CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()
			End If

			If RunCount = 1 Then

				Dim qm As QuestsModel = CommandQueueClient.GetWorldServer().GetQuestsModel()
				Dim questList As ArrayList = qm.QuestList

				' ArrayList.Item throws if the quest list holds fewer than two quests or a quest
				' holds fewer than two messages, so short data fails this step.
				Dim quest1 As Quest = questList.Item(0)
				Dim msgs As ArrayList = quest1.Messages
				Dim msg1 As MessageModel = msgs.Item(0)
				Dim msg2 As MessageModel = msgs.Item(1)

				Dim quest2 As Quest = questList.Item(1)
				Dim msgs2 As ArrayList = quest2.Messages
				Dim msg21 As MessageModel = msgs2.Item(0)
				Dim msg22 As MessageModel = msgs2.Item(1)

			End If
			RunCount = RunCount + 1
		End Sub

		Private Sub CompareQuest(ByVal quest As Quest, ByVal xName As String, ByVal xDesc As String, ByVal xMsgs() As MessageModel)

		End Sub

		Public Overrides Function GetName() As String
			Return "QuestListTest"
		End Function


		Public Overrides ReadOnly Property Done() As Boolean
			Get
				Return (RunCount > 1)
			End Get
		End Property

	End Class
End Namespace
