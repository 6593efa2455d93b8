''' <summary>
''' Resource manager
''' </summary>
Public Class MediaResourceManager

    ''' <summary>
    ''' Every access to MediaCache, including the calls to IsDeclared, happens while this lock is
    ''' held.
    ''' </summary>
    Private CacheLock As New Object
    ''' <summary>
    ''' Maps media id strings to resources. The Hashtable indexer returns Nothing for an unknown
    ''' key, and the lookups below rely on that.
    ''' </summary>
    Private MediaCache As Hashtable
    Private Factory As ManagedMediaFactory
    Private BaseURL, ServerDirectory As String
    ''' <summary>
    ''' Background downloads for all remote resources are queued on this one job queue, which is
    ''' named after the manager.
    ''' </summary>
    Private downloader As JobQueue

    Public Sub New(ByVal ResourceManagerName As String, ByVal Factory As ManagedMediaFactory, ByVal BaseURL As String, ByVal ServerDirectory As String)
        MediaCache = New Hashtable
        downloader = New JobQueue(ResourceManagerName)
        Me.Factory = Factory
        Me.BaseURL = BaseURL
        Me.ServerDirectory = ServerDirectory
    End Sub

    ''' <summary>
    ''' Under the lock, each cached resource is marked unloaded and queued for download again.
    ''' </summary>
    Public Sub ReloadAll()
        SyncLock CacheLock
            For Each k As String In MediaCache.Keys
                Dim res As ManagedMediaResource
                res = MediaCache(k)
                res.SetToUnloaded()
                ' A file size of 0 is passed here, because the size given when the resource was
                ' declared is not stored.
                res.LoadRemoteBackground(0, downloader)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds up GetRAMSize across all cached resources while holding the lock.
    ''' </summary>
    Public Function RAMUsage() As Long
        Dim usage As Long = 0

        Dim de As DictionaryEntry
        SyncLock CacheLock
            For Each de In MediaCache
                usage += CType(de.Value, ManagedMediaResource).GetRAMSize()
            Next
        End SyncLock
        Return usage
    End Function

    Public Function GetMediaResource(ByVal MediaId As String) As ManagedMediaResource
        Dim TheResource As ManagedMediaResource = Nothing
        ' An empty id returns Nothing without touching the cache.
        If MediaId = "" Then Return Nothing


        SyncLock CacheLock
            TheResource = MediaCache(MediaId)
        End SyncLock

        ' A resource still queued for download is returned as it is. Any other unloaded resource
        ' is loaded from file on the caller's thread, outside the lock.
        If TheResource IsNot Nothing Then
            If TheResource.IsQueuedForDownloading = False Then
                If TheResource.IsLoaded = False Then
                    TheResource.LoadFile()
                End If
            End If
        End If
        Return TheResource
    End Function

    ''' <summary>
    ''' Returns the cached object without triggering a load, or Nothing for an unknown id. Unlike
    ''' GetMediaResource, it does not reject an empty id.
    ''' </summary>
    Public Function GetMediaResourceWrapper(ByVal MediaId As String) As ManagedMediaResource
        Dim TheResource As ManagedMediaResource = Nothing
        SyncLock CacheLock
            TheResource = MediaCache(MediaId)
        End SyncLock
        Return (TheResource)
    End Function

    ''' <summary>
    ''' Callers must hold CacheLock.
    ''' </summary>
    Private Function IsDeclared(ByVal MediaId As String) As Boolean
        Return (MediaCache(MediaId) IsNot Nothing)
    End Function

    Public Sub DeclareLocalResource(ByVal MediaId As String)
        SyncLock CacheLock
            ' Declaring an id that already exists keeps the first object, even if that one was
            ' declared remote.
            If IsDeclared(MediaId) = False Then
                MediaCache.Add(MediaId, Factory.GetMediaResource(MediaId, BaseURL, ServerDirectory, True))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The default filesize of -1 is passed straight on to the resource's background load.
    ''' </summary>
    Public Sub DeclareRemoteResource(ByVal MediaId As String, Optional ByVal filesize As Integer = -1)
        SyncLock CacheLock
            If IsDeclared(MediaId) = False Then
                Dim res As ManagedMediaResource
                res = Factory.GetMediaResource(MediaId, BaseURL, ServerDirectory, False)
                MediaCache.Add(MediaId, res)

                ' The download is queued while the lock is held, and it runs on the downloader
                ' queue.
                res.LoadRemoteBackground(filesize, downloader)
            End If
        End SyncLock
    End Sub

    Public Sub UndeclareAndDispose(ByVal MediaId As String)
        SyncLock CacheLock
            If IsDeclared(MediaId) = True Then
                Dim res As ManagedMediaResource
                res = MediaCache(MediaId)
                ' The resource is disposed before it is removed, so a later lookup for this id
                ' returns Nothing.
                res.Dispose()

                MediaCache.Remove(MediaId)
            End If
        End SyncLock
    End Sub

End Class
