' Server event carrying a set of world objects, parsed by EnvironmentModel.condReadEnvironment and
' reported with code SE_ENVIRONMENT.
Imports AWEClientLibrary.WorldModel


Namespace Protocol
Public Class EnvironmentEvent
    Inherits ServerEvent
    Private Env As EnvironmentModel


    Public Sub New(ByVal sep As ServerEventParserSettings)
        MyBase.New(sep)
    End Sub

    Public ReadOnly Property Environment() As EnvironmentModel
        Get
            Return Env
        End Get
    End Property

	Public Overrides Function GetEventCode() As Integer
		Return CommandQueueInterpreter.SE_ENVIRONMENT
	End Function

    Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As System.Xml.XmlReader)
        ' Env stays Nothing when condCreateWOSet finds no environment set in the reader.
        Env = EnvironmentModel.condReadEnvironment(pPreparedReader, sep)
    End Sub
End Class
End Namespace
