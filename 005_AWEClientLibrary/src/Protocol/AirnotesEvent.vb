' Server event that carries airnotes. ParseInnerXML hands the positioned reader and the shared
' parser settings to AirnotesModel.hardReadAirnotes, and the Airnotes property returns that model,
' which stays Nothing until parsing has run.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class AirnotesEvent
  Inherits ServerEvent

  Private airnotesM As AirnotesModel
  Public Sub New(ByVal sep As ServerEventParserSettings)
    MyBase.New(sep)
  End Sub
  Public Overrides Function GetEventCode() As Integer
    Return CommandQueueInterpreter.SE_AIRNOTES
  End Function

  Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
    airnotesM = AirnotesModel.hardReadAirnotes(pPreparedReader, sep)
  End Sub
  Public ReadOnly Property Airnotes() As AirnotesModel
    Get
      Return airnotesM
    End Get
  End Property
End Class
End Namespace
