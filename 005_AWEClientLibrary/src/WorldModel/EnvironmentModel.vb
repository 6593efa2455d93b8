' Wraps a set of world objects and answers nearest-object queries over it; condReadEnvironment
' builds one from the reply XML.
Imports AWEClientLibrary.Types
Imports ZalleRex
Imports System.Collections
Imports AWEClientLibrary.Client

Namespace WorldModel
Public Class EnvironmentModel
    Private wos As WorldObjectSet

    Public Sub New(ByVal WorldObjects As WorldObjectSet)
        wos = WorldObjects
    End Sub

    Public ReadOnly Property WorldObjects() As WorldObjectSet
        Get
            Return wos
        End Get
    End Property

    ''' <summary>
    ''' Finds the nearest object of a type. The set is sorted by distance from base, a type filter
    ''' is applied and the first match is taken. When includeMe is False and that first match is the
    ''' client's own standard character, the second match, or Nothing, is returned instead.
    ''' </summary>
    Public Function GetClosestOfType(ByVal type As WorldObjectType, ByVal base As TemporaryPosition, ByVal includeMe As Boolean) As WorldObject
        Dim res As WorldObject = Nothing
        Dim distanceComparer As New WODistanceComparer(base)
        Dim it As IEnumerator

		wos.Sort(distanceComparer)

        wos.PushLoopContext()
		wos.SetFilter(New WOTypeFilter(type))

		it = wos.GetEnumerator()

		If it.MoveNext Then
			res = CType(it.Current, WorldObject)
			If Not includeMe Then
				If res.GetId() = CommandQueueClient.GetWorldServer().GetPCModel().GetStandardCharacter().GetId() Then
					res = Nothing
					If it.MoveNext Then res = CType(it.Current, WorldObject)
				End If
			End If
		End If
		wos.SetFilter(Nothing)
        wos.PopLoopContext()

		Return res
    End Function

    Public Shared Function condReadEnvironment(ByVal pPreparedReader As System.Xml.XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As EnvironmentModel
        Dim result As EnvironmentModel = Nothing
        Dim environment As WorldObjectSet = WorldObjectSetFactory.condCreateWOSet(pPreparedReader, sep.element_environment, sep)

        ' Returns Nothing when the reply holds no environment set, unlike condReadInventory, which
        ' always builds a model.
        If Not environment Is Nothing Then
            result = New EnvironmentModel(environment)
        End If
        Return result
    End Function

End Class
End Namespace
