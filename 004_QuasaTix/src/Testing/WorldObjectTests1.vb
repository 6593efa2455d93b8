' Loads a world object set from XML test data and checks lookups by id. It also checks that
' iterating the set yields no ID twice, first unfiltered and then restricted to the ITEM type. Run
' performs both checks in one call and sets RunOnce. CreateTestWOSet steps inside the root element
' before handing the reader to WorldObjectSetFactory, and it closes the stream through Cleanup
' whether or not parsing fails.
Imports System.Xml
Imports AWEClientLibrary.Types
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.WorldModel

Namespace Testing
	Public Class WorldObjectTests1
		Inherits Test

		Dim RunOnce As Boolean = False
		Public Overrides ReadOnly Property Done() As Boolean
			Get
				Return RunOnce
			End Get
		End Property

		Public Overrides Function GetName() As String
			Return "WorldObjectTests1"
		End Function

		Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
			SlotTests()
			WOSetIterationTests()
			RunOnce = True
		End Sub

		Private Sub SlotTests()
			Dim TestSet As WorldObjectSet = CreateTestWOSet("testset1.xml")

			Dim t1 As Item = TestSet.GetWO("T1")
			Dim t4 As Item = TestSet.GetWO("T4")
			Dim t9 As Item = TestSet.GetWO("T9")
		End Sub

		Private Sub WOSetIterationTests()
			Dim TestSet As WorldObjectSet = CreateTestWOSet("testset1.xml")
			Dim objectsById As Microsoft.VisualBasic.Collection

			' CheckNotTwice adds each object to a Collection keyed by its ID, and Add throws on a
			' repeated key. Reaching the next line therefore means every ID in this pass was
			' distinct.
			objectsById = Test.CheckNotTwice(TestSet)

			Dim ItemFilter As WorldObjectFilter = New WOTypeFilter(TypeSystem.GetWOType("ITEM"))
			' Setting the filter changes what the same set yields when iterated, so the second
			' check covers only ITEM objects.
			TestSet.SetFilter(ItemFilter)

			objectsById = Test.CheckNotTwice(TestSet)

		End Sub

		''' <summary>
		''' Passes any read or parse error on to the caller, and Cleanup closes the stream in every case.
		''' </summary>
		Private Function CreateTestWOSet(name As String) As WorldObjectSet
			Dim XMLTestreader As XmlReader
			Dim theSet As WorldObjectSet = Nothing

			Try
				XMLTestreader = GetTestXMLReader(name)

				' MoveToContent lands on the root element, Read steps into it, and the second
				' MoveToContent skips whitespace to the first child, which is where the factory
				' starts.
				XMLTestreader.MoveToContent()
				XMLTestreader.Read()
				XMLTestreader.MoveToContent()

				theSet = WorldObjectSetFactory.condCreateWOSet(XMLTestreader, ServerEventParserSettings.GetInstance)
			Catch ex As Exception
				Throw
			Finally
				Cleanup()
			End Try
			Return theSet
		End Function
	End Class
End Namespace
