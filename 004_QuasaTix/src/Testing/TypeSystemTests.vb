' Run only sets RunOnce, so Done becomes true after the first call and the runner moves straight
' on to the next test.
Imports AWEClientLibrary.WorldModel

Namespace Testing
	Public Class TypeSystemTests
		Inherits Test

		Dim RunOnce As Boolean = False
		Public Overrides ReadOnly Property Done() As Boolean
			Get
				Return RunOnce
			End Get
		End Property

		Public Overrides Function GetName() As String
			Return "TypeSystemTests"
		End Function

		Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)

			RunOnce = True
		End Sub

	End Class
End Namespace
