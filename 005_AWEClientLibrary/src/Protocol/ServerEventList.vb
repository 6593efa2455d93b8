' Holds one reply: its events in document order plus its session and build strings.
Namespace Protocol
Public Class ServerEventList
    Public eventList As New Collection
    Public D20Session As String = ""
    Public serverBuild As String = ""
End Class
End Namespace
