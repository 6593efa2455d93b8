Imports AWEClientLibrary.WorldModel

Namespace Protocol
    ' This event class should be constructable when the skill block is fully read, 
    ' so just before the player element ends
    Public Class PlayerCharacterEvent
        Inherits ServerEvent

        Private PlayerCharacter As PlayerCharacterModel

        Public Sub New(ByVal sep As ServerEventParserSettings)
            MyBase.New(sep)
        End Sub

        Public Overrides Function GetEventCode() As Integer
            ' The interpreter uses this code to identify the player character event.
            Return CommandQueueInterpreter.SE_PLAYER_CHARACTER
        End Function

        ' Interface ServerEvent
        Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
            ' The whole character is built by the factory from the reader's current position.
            PlayerCharacter = PlayerCharacterFactory.condCreatePlayerCharacter(pPreparedReader, sep)
        End Sub

        Public Function GetPlayerCharacter() As PlayerCharacterModel
            ' Returns Nothing until ParseInnerXML has run.
            Return PlayerCharacter
        End Function
    End Class
End Namespace
