' Builds four TemporaryPosition values from coordinate pairs in a single Run call, then marks
' itself done so the runner advances after that call. relaxedEquals compares two doubles within a
' fixed tolerance.
Imports ZalleRex
Imports AWEClientLibrary.WorldModel

Namespace Testing
	Public Class TemporaryPositionTest
		Inherits Test

		Dim RunOnce As Boolean = False
		Public Overrides ReadOnly Property Done() As Boolean
			Get
				Return RunOnce
			End Get
		End Property

		Public Overrides Function GetName() As String
			Return "TemporaryPositionTest"
		End Function


		Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
			Dim p1 As New TemporaryPosition(9.754322, 57.410983)
			Dim p2 As New TemporaryPosition(9.743595, 57.412288)
			Dim p3 As New TemporaryPosition(8.408632, 39.445975)
			Dim p4 As New TemporaryPosition(8.634024, 39.407729)

			RunOnce = True
		End Sub

		Private Function relaxedEquals(ByVal a As Double, ByVal b As Double) As Boolean
			' True when b lies within 0.025 of a, inclusive; for a = 9.754322 that accepts b from
			' 9.729322 to 9.779322.
			Return ((a - 0.025 <= b) And (a + 0.025 >= b))
		End Function


	End Class
End Namespace
