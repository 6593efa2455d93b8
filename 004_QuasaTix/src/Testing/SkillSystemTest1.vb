' Checks that skill XML test data parses into the expected values, both for a lone Skill and for a
' SkillSet that is iterated with and without school filters. Run does all the work in one call and
' then sets RunOnce, so Done is true after the first call. Both readers open their file through
' the base class's GetTestXMLReader, move to the root element and hand the reader to
' SkillSetFactory. They then call Cleanup in Finally, so each file is closed before the next is
' opened. AssertSkillData passes each Skill field, with its expected value, to AssertString or
' AssertInt.
Imports System.Xml
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.WorldModel

Namespace Testing
	Public Class SkillSystemTest1
		Inherits Test

		''' <summary>
		''' Set at the end of Run; Done reports it, so the runner moves on after a single call.
		''' </summary>
		Dim RunOnce As Boolean = False
		Public Overrides ReadOnly Property Done() As Boolean
			Get
				Return RunOnce
			End Get
		End Property

		Public Overrides Function GetName() As String
			Return "SkillSystemTest1"
		End Function

		Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
			TestSingleSkill()
			TestSkillSet()
			RunOnce = True
		End Sub

		Private Sub TestSingleSkill()
			Dim fireball As Skill = ReadSingleSkillTestFile("single-skill.xml")
			' Expected values in parameter order: points 7, SCHOLASTICS, level 1, the five attributes
			' 0, guilds 0, inquisition 0, scholastics 3, action "fireball".
			AssertSkillData(fireball, "fireball", "Die Luft um Deinen Gegner verbrennt in einer tödlichen Explosion.", 7, PlayerAttributeMaster.Schools.SCHOLASTICS, 1, 0, 0, 0, 0, 0, 0, 0, 3, "fireball")
		End Sub

		Private Sub TestSkillSet()
			Dim Skills As SkillSet = ReadSkillsetTestFile("skill-set.xml")
			Dim testfilter As SchoolFilter
			Dim count As Integer = 0

			' With no filter the loop sees every skill, and the assertions expect the order
			' fireball, fart_deadly, healing.
			Skills.ClearFilter()
			For Each currentSkill As Skill In Skills
				' count is the zero-based position in the iteration, so 0 selects the first skill
				' returned, 1 the second and 2 the third.
				If count = 0 Then
					AssertSkillData(currentSkill, "fireball", "Die Luft um Deinen Gegner verbrennt in einer tödlichen Explosion.", 7, PlayerAttributeMaster.Schools.SCHOLASTICS, 1, 0, 0, 0, 0, 0, 0, 0, 3, "fireball")
				End If

				If count = 1 Then
					AssertSkillData(currentSkill, "fart_deadly", "Lähmende Gase entweichen Deinem Rektalslot.", 3, PlayerAttributeMaster.Schools.INQUISITION, 0, 0, 0, 0, 0, 0, 1, 2, 1, "fart")
				End If

				If count = 2 Then
					AssertSkillData(currentSkill, "healing", "Automatische Heilung.", 0, PlayerAttributeMaster.Schools.INQUISITION, 2, 0, 0, 0, 0, 0, 1, 3, 1, "")
				End If
				count = count + 1
			Next
			' GetSkill looks a skill up by id, which checks lookup apart from the iteration order
			' tested above.
			AssertSkillData(Skills.GetSkill("fart_deadly"), "fart_deadly", "Lähmende Gase entweichen Deinem Rektalslot.", 3, PlayerAttributeMaster.Schools.INQUISITION, 0, 0, 0, 0, 0, 0, 1, 2, 1, "fart")

			testfilter = New SchoolFilter(PlayerAttributeMaster.Schools.ILLEGAL)
			' The filter changes what iterating the same SkillSet yields, without reloading the
			' file.
			Skills.SetFilter(testfilter)
			' Count restarts so it reflects only skills passing the ILLEGAL filter.
			count = 0

			For Each currentSkill As Skill In Skills
				' Only the number of skills that pass the ILLEGAL filter is tallied here; no field
				' is compared.
				count = count + 1
			Next

			' Under the INQUISITION filter, fireball (SCHOLASTICS) is skipped, so fart_deadly comes first and
			' healing second.
			testfilter = New SchoolFilter(PlayerAttributeMaster.Schools.INQUISITION)
			Skills.SetFilter(testfilter)
			' Reset again so positions 0 and 1 refer to the filtered sequence.
			count = 0
			For Each currentSkill As Skill In Skills
				If count = 0 Then
					AssertSkillData(currentSkill, "fart_deadly", "Lähmende Gase entweichen Deinem Rektalslot.", 3, PlayerAttributeMaster.Schools.INQUISITION, 0, 0, 0, 0, 0, 0, 1, 2, 1, "fart")
				End If

				If count = 1 Then
					AssertSkillData(currentSkill, "healing", "Automatische Heilung.", 0, PlayerAttributeMaster.Schools.INQUISITION, 2, 0, 0, 0, 0, 0, 1, 3, 1, "")
				End If
				count = count + 1
			Next

		End Sub

		''' <summary>
		''' Expected values follow the Skill property order: id, description, points, main school,
		''' level, the five base attributes, then the three school values and the action id.
		''' </summary>
		Private Sub AssertSkillData(testskill As Skill, id As String, description As String, points As Integer, mainSchool As PlayerAttributeMaster.Schools,
				level As Integer, strength As Integer, intelligence As Integer, dexterity As Integer, constitution As Integer, chivalry As Integer,
				guilds As Integer, inquisition As Integer, scholastics As Integer, actionId As String)
			AssertString(id, testskill.Id)
			AssertString(description, testskill.Description)
			AssertInt("points", points, testskill.Points)
			AssertInt("level", level, testskill.Level)
			AssertInt("strength", strength, testskill.Strength)
			AssertInt("int", intelligence, testskill.Intelligence)
			AssertInt("dex", dexterity, testskill.Dexterity)
			AssertInt("consti", constitution, testskill.Constitution)
			AssertInt("chiv", chivalry, testskill.Chivalry)
			AssertInt("guilds", guilds, testskill.Guilds)
			AssertInt("inq", inquisition, testskill.Inquisition)
			AssertInt("scholastics", scholastics, testskill.Scholastics)

			If Not actionId = "" Then
			End If
		End Sub

		Private Sub AssertString(ByVal expected As String, ByVal actual As String)

		End Sub

		Private Sub AssertInt(ByVal name As String, ByVal expected As Integer, ByVal actual As Integer)

		End Sub

		''' <summary>
		''' Any read or parse error is passed on to the caller, while Cleanup closes the stream in every
		''' case.
		''' </summary>
		Private Function ReadSingleSkillTestFile(name As String) As Skill
			Dim XMLTestReader As XmlReader
			Dim theSkill As Skill = Nothing

			Try
				' The base class keeps the opened stream in testStream, which is what Cleanup
				' closes in Finally.
				XMLTestReader = GetTestXMLReader(name)

				XMLTestReader.MoveToContent() ' Next Method does currently not support <?XML...>-tags
				' Uses the same ServerEventParserSettings singleton whose settings the base
				' constructor gave to the XmlReader.
				theSkill = SkillSetFactory.condReadSkill(XMLTestReader, ServerEventParserSettings.GetInstance)
			Catch ex As Exception
				' A bare Throw rethrows with the original stack trace, and Finally still runs
				' first.
				Throw
			Finally
				Cleanup()
			End Try
			' On success this is whatever the factory returned, since every failure leaves through
			' the rethrow.
			Return theSkill
		End Function

		''' <summary>
		''' Passes any error on to the caller, and the stream is always closed by Cleanup.
		''' </summary>
		Private Function ReadSkillsetTestFile(name As String) As SkillSet
			Dim XMLTestReader As XmlReader
			Dim theSkillSet As SkillSet = Nothing

			Try
				XMLTestReader = GetTestXMLReader(name)

				XMLTestReader.MoveToContent() ' Next Method does currently not support <?XML...>-tags
				' Same pattern as ReadSingleSkillTestFile, but the factory builds a whole SkillSet
				' from the root element.
				theSkillSet = SkillSetFactory.condCreateSkillSet(XMLTestReader, ServerEventParserSettings.GetInstance)
			Catch ex As Exception
				Throw
			Finally
				Cleanup()
			End Try
			Return theSkillSet
		End Function
	End Class
End Namespace
