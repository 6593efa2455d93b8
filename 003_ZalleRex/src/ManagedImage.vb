' Image resource whose bitmap is held only through a WeakReference, so the garbage collector may
' reclaim it; GetBitmap then reads the file again. Remote images are downloaded into the storage
' folder once and loaded from there afterwards. When a download fails or a file cannot be read,
' the code deletes an unreadable cached copy and asks the owning ImageManager, found by managerId,
' to drop the image and redeclare it as remote. SetToUnloaded keeps local images and disposes
' remote ones.
Imports System.Drawing
Imports System.Diagnostics
Imports System.IO

Public Class ManagedImage
    Inherits ManagedMediaResource

    Private maxSize As Size
    Private imageRef As WeakReference = Nothing
    Private managerId As Integer

    Public Sub New(ByVal managerId As Integer, ByVal MediaId As String, ByVal local As Boolean, ByVal URL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String, ByVal maxSize As Drawing.Size)
        MyBase.New(MediaId, local, URL, ServerDirectory, StorageDirectory)
        Me.managerId = managerId
        Me.maxSize = maxSize
    End Sub

    Public Function GetBitmap() As Drawing.Bitmap
        ' Returning Nothing makes ImageManager.GetImage show its downloading placeholder.
        If Not Me.IsLoaded Then Return Nothing
        ' Target is read before IsAlive so that a live bitmap is held strongly and cannot be
        ' collected between the check and the return.
        Dim pic = imageRef.Target
        If Not imageRef.IsAlive Then
            pic = Me.RestoreFromFile()
        End If
        Return CType(pic, Drawing.Bitmap)
    End Function

    ''' <summary>
    ''' True once any WeakReference exists, even if its bitmap was collected or the file failed to
    ''' load; GetBitmap covers both cases by reading the file again.
    ''' </summary>
    Public Overrides Function IsLoaded() As Boolean
		Return Not imageRef Is Nothing
    End Function

    Public Overrides Sub LoadFile()
        Me.imageRef = New WeakReference(LocalLoadBitmap(Me.GetLocalPath))
    End Sub

    Public Overrides Sub SetToUnloaded()
        If Me.IsLocal Then Return
		Me.Dispose()
        Me.imageRef = Nothing
    End Sub

    ''' <summary>
    ''' Disposes the bitmap only if it is still reachable; imageRef itself is left for SetToUnloaded
    ''' or RestoreFromFile to replace.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not Me.imageRef Is Nothing Then
            Dim target = Me.imageRef.Target
            If Me.imageRef.IsAlive Then
                If Not target Is Nothing Then
                    CType(target, Bitmap).Dispose()
                End If
            End If
        End If
    End Sub

    Public Overrides Sub LoadRemote(ByVal filesize As Integer)
        Dim downloadFailed As Boolean = False

        ' An already cached file is not downloaded again.
        If Not File.Exists(Me.GetLocalPath) Then
            Try
                ' An expected size of 0 makes the download read in 16384-byte chunks, and a failed
                ' download leaves no file, so the next call tries again.
                downloadFailed = Not DownloadFileBinary(Me.GetDownloadURL, 0)
            Catch ex As Exception
                downloadFailed = True
            End Try
        End If

        If Not downloadFailed Then
            Me.RestoreFromFile()
        Else
            Retry()
        End If
    End Sub

    Private Function GetDownloadURL() As String
        Dim params As String = ""
        ' Example: a maxSize of 320 by 240 appends ?maxWidth=320&maxHeight=240&allowUpscale=false
        ' after the server folder and media id; an empty size requests the full image.
        If Not Me.maxSize.IsEmpty Then
            params = "?maxWidth=" & Me.maxSize.Width.ToString() & "&maxHeight=" & Me.maxSize.Height.ToString() & "&allowUpscale=false"
        End If
        Return (Me.URL & Me.ServerDirectory & Me.GetMediaId & params)
    End Function

    Private Function RestoreFromFile() As Bitmap
        Dim newBitmap As Bitmap = LocalLoadBitmap(Me.GetLocalPath)
        If newBitmap Is Nothing Then
            ' Load failures go to HandleLocalLoadError, which returns the NO_PIC bitmap; imageRef
            ' is set only for a bitmap that loaded.
            newBitmap = HandleLocalLoadError()
        Else
            Me.imageRef = New WeakReference(newBitmap)
        End If
        Return newBitmap
    End Function

    Private Sub CountFilesize()
        Try
            Me.sizeBytes = (New FileInfo(Me.GetLocalPath)).Length
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any failure to open or decode the file gives Nothing instead of an exception, and the stream
    ''' is closed in every case.
    ''' </summary>
    Public Shared Function LocalLoadBitmap(ByVal filename As String) As Bitmap
        Dim pic As Bitmap = Nothing
        Dim s As Stream = Nothing

        Try
            s = File.OpenRead(filename)
            pic = New Bitmap(s)
        Catch ex As FileNotFoundException
            ' No image file present
        Catch ex As ArgumentException
        Catch ex As Exception
            'If a unknown exception occurs, don't crash, simply display no picture.
        Finally
            If s IsNot Nothing Then
                s.Close()
            End If
        End Try

        Return pic
    End Function

    ''' <summary>
    ''' Deleting the unreadable file matters because LoadRemote skips the download whenever the file
    ''' exists.
    ''' </summary>
    Private Function HandleLocalLoadError() As Bitmap
        If File.Exists(Me.GetLocalPath) Then
            ' An error occured during loading, this could be a zero size file due to insufficient storage. Delete it and retry.
            Try
                File.Delete(Me.GetLocalPath)
            Catch ex As Exception
            End Try
        End If
        Me.Retry()
        Return ImageManager.GetInstance(Me.managerId).GetImage(ImageManager.NO_PIC)
    End Function

    ''' <summary>
    ''' Undeclaring and then redeclaring the id makes it a fresh remote resource in the owning
    ''' ImageManager, and clearing imageRef makes IsLoaded False here.
    ''' </summary>
    Private Sub Retry()
        ImageManager.GetInstance(Me.managerId).UndeclareAndDisposeBitmap(Me.GetMediaId)
        ImageManager.GetInstance(Me.managerId).DeclareRemoteBitmap(Me.GetMediaId)
        Me.imageRef = Nothing
    End Sub

    ''' <summary>
    ''' Conditional("DEBUG") drops calls to this method from builds without the DEBUG symbol; an
    ''' older copy in BrokenFiles is replaced.
    ''' </summary>
    <Conditional("DEBUG")> _
    Public Sub CopyBrokenFile()
        Dim cpPath As String = LocalDirectoryManager.EnsureDirectory("BrokenFiles") & "\" & Me.GetFileName()
        If File.Exists(cpPath) Then
            File.Delete(cpPath)
        End If
        File.Copy(Me.GetLocalPath(), cpPath)
    End Sub

    <Conditional("DEBUG")> _
    Public Shared Sub DebugMessagebox(ByVal s As String)
        MsgBox(s)
    End Sub

    Private Function GetMethodId() As String
        Return "MANAGED IMAGE (" & Me.GetMediaId & "): "
    End Function

End Class
