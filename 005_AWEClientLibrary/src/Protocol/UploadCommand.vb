' Uploads a local media file to a session-specific server path and wraps the outcome in an
' UploadFinishedEvent. It bypasses the query-string path: GetQueryString gives Nothing and
' sendRequest gives False, while Upload does the transfer. Being user-triggered, it counts toward
' SyncCommandQueue's limit of three waiting user commands.
Namespace Protocol
    Public Class UploadCommand
        Inherits ServerCommand

        Public Const COM_ID As String = "upload"

        Private localFile As String
        Private allowedSuffices() As String
        Private serverIPAndPort As String
        Private subdirectory As String
        Private sessionId As String

        Public Sub New(ByVal localFile As String, ByVal allowedSuffices() As String, ByVal sessionId As String, ByVal serverIPAndPort As String, ByVal subdirectory As String, ByVal testfile As String)
            MyBase.New(testfile)
            Me.localFile = localFile
            Me.allowedSuffices = allowedSuffices
            Me.serverIPAndPort = serverIPAndPort
            Me.sessionId = sessionId
            Me.subdirectory = subdirectory
        End Sub


        Public Overrides Function GetCommandId() As String
            Return UploadCommand.COM_ID
        End Function

        Public Overrides Function GetQueryString() As String
            Return Nothing
        End Function

        Public Overrides Function IsUserTriggered() As Boolean
            Return True
        End Function

        Public Overrides Function sendRequest() As Boolean
            Return False
        End Function

        Public Function Upload() As Protocol.UploadFinishedEvent
            Dim answer As String = ""
            ' Empty when the file's last three characters match no allowed suffix; then nothing is
            ' uploaded and the empty answer fails the checks below.
            Dim filetype As String = UploadCommand.GetFiletypeName(localFile, allowedSuffices)

            If filetype <> "" Then
                ' Example: server "host:80", subdirectory "app", session "s1" and type "JPG" give
                ' "host:80/app/media/s1/JPG".
                answer = ZalleRex.FileUploader.UploadFile(localFile, Me.serverIPAndPort + "/" + Me.subdirectory + "/media/" + Me.sessionId + "/" + filetype)
            End If

            Dim success As Boolean = True
            ' The answer must end in a dot plus the file type and start with a number, e.g.
            ' "2048.JPG": the last four characters are dropped and the rest must parse as a Long.
            ' Any failed check leaves the event with an empty id.
            If Not answer.ToLower().EndsWith("." + filetype.ToLower()) Then
                success = False
            End If

            Try
                If answer.Length > 4 Then
                    Dim length As String = answer.Substring(0, answer.Length - 4)
                    Dim fileLength As Long = Long.Parse(length)
                Else
                    success = False
                End If
            Catch ex As Exception
                success = False
            End Try

            If Not success Then
                answer = ""
            End If

            Return New UploadFinishedEvent(answer, localFile)
        End Function

        Private Shared Function GetFiletypeName(ByVal filename As String, ByVal allowedSuffices() As String) As String
            Dim result As String = ""
            If filename IsNot Nothing Then
                For Each test As String In allowedSuffices
                    ' Suffixes are compared case-sensitively against the upper-cased last three
                    ' characters, so only upper-case entries such as "JPG" can match; "photo.jpg"
                    ' then yields "JPG".
                    If result = "" AndAlso test.Equals(filename.Substring(filename.Length - 3, 3).ToUpper()) Then
                        result = test.ToUpper()
                    End If
                Next
            End If
            Return result
        End Function

    End Class

End Namespace
