' Accumulates player action sets into one PlayerActionSet by appending each added set.
Namespace WorldModel
Public Class CapabilityModel
  Private Actions As New PlayerActionSet

  Public Sub AddActionSet(ByVal ActionSet As PlayerActionSet)
    Actions.Append(ActionSet)
  End Sub
  Public Function GetActionSet() As PlayerActionSet
    Return Actions
  End Function
End Class
End Namespace
