' Server event built directly from an upload result rather than parsed: its base receives Nothing
' and its event code is SE_UPLOAD_FINISHED. UploadId is the answer from UploadCommand.Upload,
' which is empty when that method judged the upload failed.
Imports System.Xml

Namespace Protocol


    Public Class UploadFinishedEvent
        Inherits ServerEvent

        Private Id As String
        Private localFile As String

        Public Sub New(ByVal Id As String, ByVal localFile As String)
            MyBase.New(Nothing)
            Me.Id = Id
            Me.localFile = localFile
        End Sub

        Public Overrides Function GetEventCode() As Integer
            Return CommandQueueInterpreter.SE_UPLOAD_FINISHED
        End Function

        Public Overrides Sub ParseInnerXML(ByRef pPreparedReader As XmlReader)
            '  nop, since the fields are set during creation.
        End Sub

        Public ReadOnly Property UploadId() As String
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property LocalFilename() As String
            Get
                Return localFile
            End Get
        End Property
    End Class
End Namespace
