Imports System.Xml
Imports System.IO
Imports ZalleRex
Imports AWEClientLibrary.Protocol
Imports AWEClientLibrary.WorldModel

Namespace Testing
	''' <summary>
	''' Base for runner tests: the runner calls Run again on each client event until Done is true,
	''' passing that event's data.
	''' </summary>
	Public MustInherit Class Test
		''' <summary>
		''' The event codes the runner passes to Run.
		''' </summary>
		Public Const DEBUGMESSAGE As String = "dbgmsg"
		Public Const NOTIFYMSG As String = "ntfymsg"
		Public Const CAPA As String = "capabilities"
		Public Const PC As String = "pc"
		Public Const WORLD As String = "wrld"
		Public Const QUESTS As String = "qsts"
		Public Const AIRNOTE As String = "airnote"
		Public Const NOTLOGGEDIN As String = "notloggedin"
		Public Const NEWS As String = "news"
		Protected parserSettings As XmlReaderSettings

		Public MustOverride Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
		Public MustOverride Function GetName() As String
		Public MustOverride ReadOnly Property Done() As Boolean

		Sub New()
			parserSettings = ServerEventParserSettings.GetInstance.GetSettings ' For parsing the testdata
		End Sub

		Protected testStream As FileStream = Nothing
		''' <summary>
		''' The stream is kept in testStream so Cleanup can close it, so call Cleanup before opening
		''' another file.
		''' </summary>
		Protected Function GetTestXMLReader(ByVal testfile As String) As XmlReader
			Try
				testStream = File.OpenRead(LocalDirectoryManager.EnsureDirectory("Testdata_compact") + "\" + testfile)
			Catch ex As Exception
				Throw
			End Try
			Return XmlReader.Create(testStream, parserSettings)
		End Function

		Protected Sub Cleanup()
			If Not testStream Is Nothing Then
				testStream.Close()
				testStream = Nothing
			End If
		End Sub

		''' <summary>
		''' Collection.Add throws on a key already present, and the returned Count is the number of
		''' distinct objects seen.
		''' </summary>
		Protected Shared Function CheckNotTwice(ByVal TestSet As WorldObjectSet) As Microsoft.VisualBasic.Collection
			Dim objectsById As New Microsoft.VisualBasic.Collection ' Keyed by ID, so a duplicate ID fails
			For Each wo As WorldObject In TestSet
				objectsById.Add(wo, wo.GetID())
			Next
			Return objectsById
		End Function
	End Class
End Namespace
