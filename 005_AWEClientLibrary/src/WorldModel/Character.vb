' World object for a character that also stores relative health and race, passing its other data
' to the WorldObject constructor.
Namespace WorldModel
Public Class Character
  Inherits WorldObject

  Public Sub New(ByVal ID As String, ByVal Name As String, ByVal relHealth As Double, ByVal type As Types.WorldObjectType, ByVal charRace As String, ByVal Position As ZalleRex.TemporaryPosition, ByVal Description As String, ByVal ImageId As String, Optional ByVal Actions As PlayerActionSet = Nothing)

    MyBase.New(Position, ID, Name, type, Description, ImageId, Nothing, Actions)

    Me.relHealth = relHealth
    Me.charRace = charRace
  End Sub

  Public Overrides Function ShallowClone() As WorldObject
    ' The copy keeps every value passed to the constructor except the action set, which is left as
    ' Nothing.
    Return New Character(GetId(), GetNiceName, RelativeHealth, GetItemType, Race, GetPosition, GetDescription, GetImageId, Nothing)
  End Function

  Private relHealth As Double


  Public ReadOnly Property RelativeHealth() As Double
    Get
      Return relHealth
    End Get
  End Property

  Private charRace As String

  Public ReadOnly Property Race() As String
    Get
      Return charRace
    End Get
  End Property

End Class
End Namespace
