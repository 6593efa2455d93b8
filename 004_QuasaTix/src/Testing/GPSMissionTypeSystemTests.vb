' One-shot test that walks a fixed list of mission type name pairs, each given as a more specific
' type followed by a more general one, and then reports itself done.
Imports AWEClientLibrary.WorldModel

Namespace Testing

Public Class GPSMissionTypeSystemTests
    Inherits Test

    Private RunOnce As Boolean = False

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunOnce)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "GPSMission Type Tests"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        ' Run ignores all of its arguments. Some names appear on both sides, such as SIGN and
        ' TYPE, and QUESTENTRY and DISTANCE are each checked against two general types.
        CheckTypes("SIGN", "ITEM")
        CheckTypes("PHOTOTASK", "SIGN")
        CheckTypes("QUESTENTRY", "SIGN")
        CheckTypes("QUESTENTRY", "OBJECT")
        CheckTypes("TYPE", "OBJECT")
        CheckTypes("TEXT", "TYPE")
        CheckTypes("NUMBER", "TYPE")
        CheckTypes("DATE", "TYPE")
        CheckTypes("LOCATION", "TYPE")
        CheckTypes("DISTANCE", "TYPE")
        CheckTypes("DISTANCE", "OBJECT")

        RunOnce = True

    End Sub

    Private Sub CheckTypes(ByVal specificType As String, ByVal generalType As String)
    End Sub


End Class
End Namespace
