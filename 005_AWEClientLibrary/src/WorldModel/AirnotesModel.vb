' Reads an airnotes element into a list of MessageModel notes, tags each note as an Airnote, and
' steps past the closing airnotes element.
Namespace WorldModel
Public Class AirnotesModel

  Private ans As ArrayList
  Public Sub New()
    ans = New ArrayList()
  End Sub
  Public ReadOnly Property AirNotes() As ArrayList
    Get
      Return ans
    End Get
  End Property

  Public Shared Function hardReadAirnotes(ByVal reader As System.Xml.XmlReader, ByVal sep As AWEClientLibrary.Protocol.ServerEventParserSettings) As AirnotesModel
    Dim result As New AirnotesModel
    Dim note As MessageModel

    reader.Read()
    reader.MoveToContent()

    ' Names are compared by reference, so they must be the reader's own string instances.
    ' hardCreateMessage must also advance the reader on each call, or the loop never ends.
    While reader.LocalName Is sep.element_message
      note = MessageModel.hardCreateMessage(reader, sep)
      note.LocatableType = ILocatable.LocatableType.Airnote
      result.ans.Add(note)
    End While
    If reader.LocalName Is sep.element_airnotes Then
      reader.Read()
      reader.MoveToContent()
    End If

    Return result

  End Function

End Class
End Namespace
