' Event that collects player capabilities. ParseInnerXML asks PlayerActionFactory for an action
' set from the reader and appends it to the CapabilityModel created with the event, which
' GetCapabilities returns.
Imports AWEClientLibrary.WorldModel
Namespace Protocol
Public Class CapabilitiesEvent
  Inherits ServerEvent
  Private Capabilities As New CapabilityModel()

  Public Sub New(ByVal sep As ServerEventParserSettings)
    MyBase.New(sep)
  End Sub
  Public Overrides Function GetEventCode() As Integer
    Return CommandQueueInterpreter.SE_CAPABILITIES
  End Function

  Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
    Dim actionSet As PlayerActionSet = PlayerActionFactory.condCreateActionSet(pPreparedReader, sep, Nothing)
    ' The factory may return Nothing, in which case the model is left unchanged.
    If Not actionSet Is Nothing Then
      Capabilities.AddActionSet(actionSet)
    End If

  End Sub
  Public Function GetCapabilities() As CapabilityModel
    Return Capabilities
  End Function

End Class
End Namespace
