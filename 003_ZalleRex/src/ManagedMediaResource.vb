' Base for media items that are stored in a folder under their media id and can be fetched from a
' server. Subclasses supply loading, unloading and disposal. This class keeps each item's location
' and offers DownloadFileBinary, which saves an HTTP response to the local path. As an IJob, an
' item can be queued by LoadRemoteBackground, which stores the expected size and puts the item on
' a JobQueue; the worker later calls Execute, which passes that size to LoadRemote.
Imports System.IO
Imports System.Net

Public MustInherit Class ManagedMediaResource
    Implements IDisposable, IJob

    Private MediaId As String
    Private local As Boolean
    Protected URL, ServerDirectory, StorageDirectory As String

    ''' <summary>
    ''' Kept from LoadRemoteBackground until Execute, which takes no arguments.
    ''' </summary>
    Private filesize As Integer

    ''' <summary>
    ''' Set by subclasses and reported by GetRAMSize.
    ''' </summary>
    Protected sizeBytes As Long = 0
    Private QueuedForDownloading As Boolean = False

    Public MustOverride Sub SetToUnloaded()
    Public MustOverride Sub LoadFile()
    Public MustOverride Sub LoadRemote(ByVal filesize As Integer)
    Public MustOverride Function IsLoaded() As Boolean
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

    Public Sub New(ByVal MediaId As String, ByVal local As Boolean, ByVal URL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String)
        Me.MediaId = MediaId
        Me.local = local
        Me.URL = URL
        Me.ServerDirectory = ServerDirectory
        Me.StorageDirectory = StorageDirectory
    End Sub

    Public Function IsQueuedForDownloading() As Boolean
        Return Me.QueuedForDownloading
    End Function

    Public Function GetMediaId() As String
        Return Me.MediaId
    End Function

    ''' <summary>
    ''' Example: storage folder Images and id a.png give Images\a.png.
    ''' </summary>
    Public Function GetLocalPath() As String
        Return (Me.StorageDirectory & "\" & Me.MediaId)
    End Function

    Public Function GetFileName() As String
        Return Me.MediaId
    End Function

    Public Function IsLocal() As Boolean
        Return Me.local
    End Function

    Public Function GetRAMSize() As Long
        Return Me.sizeBytes
    End Function

    ''' <summary>
    ''' The flag is set before enqueuing, so it is already True when the worker thread starts the
    ''' job.
    ''' </summary>
    Public Sub LoadRemoteBackground(ByVal filesize As Integer, ByVal downloader As JobQueue)
        Me.QueuedForDownloading = True
        Me.filesize = filesize
        downloader.EnqueueJob(Me)
    End Sub

    Public Sub Execute() Implements IJob.Execute
        Me.LoadRemote(Me.filesize)
    End Sub


    Protected Function DownloadFileBinary(ByVal downloadUrl As String, Optional ByVal expectedFileSize As Integer = 0) As Boolean
        Dim totalBytesWritten As Long = 0
        Dim response As HttpWebResponse = Nothing
        Dim responseStream As Stream = Nothing
        Dim successful As Boolean = True
        Dim fileStream As FileStream = Nothing

        Try
            Dim request As HttpWebRequest = CType(HttpWebRequest.Create(downloadUrl), HttpWebRequest)
            request.Proxy = GlobalProxySelection.GetEmptyWebProxy()
            request.Method = "GET"
            response = CType(request.GetResponse(), HttpWebResponse)
            responseStream = response.GetResponseStream()
            ' FileMode.Create truncates any existing file at the local path.
            fileStream = New FileStream(GetLocalPath(), FileMode.Create)

            Dim bufferSize As Integer = 16384

            ' Zero or less (-1) means the size is unknown, so the buffer size is used.
            If (expectedFileSize <= 0) Then
                expectedFileSize = bufferSize
            End If

            ' The array bound is the last index, so the buffer has one spare byte; each read asks
            ' for at most expectedFileSize bytes, 16384 by default.
            Dim myBuffer(expectedFileSize) As [Byte]

            Dim currentBufferSize As Integer = responseStream.Read(myBuffer, 0, expectedFileSize)
            While currentBufferSize > 0
                fileStream.Write(myBuffer, 0, currentBufferSize)
                totalBytesWritten += currentBufferSize
                currentBufferSize = responseStream.Read(myBuffer, 0, expectedFileSize)
            End While

        Catch webException As WebException
            successful = False
            If (Not webException.Response Is Nothing) Then
                webException.Response.Close()
                CType(webException.Response, IDisposable).Dispose()
            End If
        Catch ex As Exception
            successful = False
        Finally
            If fileStream IsNot Nothing Then
                fileStream.Close()
            End If
            If responseStream IsNot Nothing Then
                responseStream.Close()
            End If
            If (Not response Is Nothing) Then
                response.Close()
                CType(response, IDisposable).Dispose()
            End If
            ' A failed download leaves no partial file, so ManagedImage.LoadRemote will not treat
            ' it as already cached.
            If Not successful AndAlso File.Exists(GetLocalPath) Then
                File.Delete(GetLocalPath)
            End If
        End Try

        Return successful
    End Function

End Class
