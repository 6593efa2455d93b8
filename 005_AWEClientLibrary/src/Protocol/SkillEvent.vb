' Turns the skills element into a SkillModel that wraps the SkillSet built by SkillSetFactory from
' the reader; Skills stays Nothing until ParseInnerXML has run.
Namespace Protocol
Public Class SkillEvent
    Inherits ServerEvent

    Private Sk As WorldModel.SkillModel

    Public Sub New(ByVal sep As ServerEventParserSettings)
        MyBase.New(sep)
    End Sub

    ReadOnly Property Skills() As WorldModel.SkillModel
        Get
            Return Me.Sk
        End Get
    End Property

    Public Overrides Function GetEventCode() As Integer
        Return CommandQueueInterpreter.SE_SKILLS
    End Function

    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
        Sk = New WorldModel.SkillModel(WorldModel.SkillSetFactory.condCreateSkillSet(pPreparedReader, Me.sep))
    End Sub

End Class
End Namespace
