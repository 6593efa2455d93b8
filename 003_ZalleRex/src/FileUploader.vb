' Sends a local file's bytes as the body of an HTTP POST and returns the server's reply as text.
' The request bypasses any proxy and waits up to 120000 ms, two minutes. A missing file or any
' failure along the way yields an empty string, so the caller cannot tell an error from an empty
' reply.
Imports System
Imports System.Net
Imports System.IO

Public Class FileUploader

    Public Shared Function UploadFile(ByVal localFile As String, ByVal uploadUrl As String) As String
        Dim serverResponse As String = ""

        If (File.Exists(localFile)) Then
            Dim httpRequest As HttpWebRequest = Nothing
            Dim httpResponse As HttpWebResponse = Nothing
            Dim fileStream As FileStream = Nothing
            Dim requestStream As Stream = Nothing

            Try
                httpRequest = CType(HttpWebRequest.Create(uploadUrl), HttpWebRequest)
                httpRequest.Proxy = GlobalProxySelection.GetEmptyWebProxy()
                httpRequest.Timeout = 120000
                httpRequest.Method = "POST"
                httpRequest.AllowWriteStreamBuffering = True
                httpRequest.ContentType = "multipart/form-data"

                ' The request stream is opened before the file, and if the file cannot be opened
                ' the Finally still closes the stream.
                requestStream = httpRequest.GetRequestStream()
                fileStream = New FileStream(localFile, FileMode.Open)
                Dim fileSize As Long = fileStream.Length

                Dim bufferSize As Int32 = 4096
                Dim currentBufferSize As Int32
                ' A VB array bound is its last index, so this buffer holds 4097 bytes, and each
                ' Read asks for up to that many.
                Dim myBuffer(bufferSize) As [Byte]
                currentBufferSize = fileStream.Read(myBuffer, 0, myBuffer.Length)

                Dim numBytesWritten As Int64 = 0
                While currentBufferSize > 0
                    numBytesWritten += currentBufferSize
                    requestStream.Write(myBuffer, 0, currentBufferSize)
                    currentBufferSize = fileStream.Read(myBuffer, 0, myBuffer.Length)
                End While

                ' Closing both streams completes the request body before GetResponse; the Finally
                ' closes them a second time, which a closed stream tolerates.
                fileStream.Close()
                requestStream.Close()

                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                serverResponse = (New StreamReader(httpResponse.GetResponseStream()).ReadToEnd())
            Catch webException As WebException
                ' Server returned e.g. 404
                If (Not webException.Response Is Nothing) Then
                    ' Closing the error response releases its connection; serverResponse stays
                    ' empty.
                    webException.Response.Close()
                End If
            Catch ex As Exception
                'Unable to upload due to some error, so exit
            Finally
                If (Not fileStream Is Nothing) Then
                    fileStream.Close()
                End If
                If (Not requestStream Is Nothing) Then
                    requestStream.Close()
                End If
                ' The response is closed only when one was actually received.
                If ((Not httpResponse Is Nothing) AndAlso (Not httpResponse.GetResponseStream() Is Nothing)) Then
                    httpResponse.Close()
                End If
            End Try

        End If

        Return serverResponse

    End Function


End Class
