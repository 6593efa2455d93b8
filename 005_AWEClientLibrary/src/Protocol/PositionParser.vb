' Turns the position attribute of the element the reader stands on into a TemporaryPosition
' without moving the reader. A missing, empty or malformed value, or one the constructor rejects,
' falls back to TemporaryPosition(False), so callers never get Nothing.
Imports System.Xml

Namespace Protocol
Public Class PositionParser

    Public Shared Function parsePosition(ByVal pPreparedReader As XmlReader, ByVal sep As ServerEventParserSettings) As ZalleRex.TemporaryPosition
        Dim pos As ZalleRex.TemporaryPosition = Nothing
        Dim positionText As String

        positionText = pPreparedReader.GetAttribute(sep.attr_position)
        If Not positionText Is Nothing Then
            If positionText <> "" Then
                Dim parts() As String
                parts = positionText.Split(";"c)
                ' Exactly two parts are needed. For "a;b" the constructor gets "b" then "a";
                ' "a;b;c" or text without a semicolon uses the fallback.
                If parts.GetLength(0) = 2 Then
                    Try
                        pos = New ZalleRex.TemporaryPosition(parts(1), parts(0))
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        If pos Is Nothing Then
            pos = New ZalleRex.TemporaryPosition(False)
        End If
        Return pos
    End Function

End Class
End Namespace
