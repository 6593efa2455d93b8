''' <summary>
''' Holds up to two image caches, in slots STANDARD_MANAGER (0) and MAP_MANAGER (1). GetInstance
''' returns Nothing for a slot until Init fills it, and Init replaces any earlier instance. Each
''' cache passes creation of ManagedImage objects to a MediaResourceManager through a
''' ManagedImageFactory. It also declares NO_PIC as a local resource and loads DOWNLOADING from the
''' storage folder as a placeholder. GetImage falls back to the NO_PIC image when the manager
''' returns no resource for the id, and to the placeholder while the image is not loaded.
''' IsDownloadingBitmap recognises that placeholder by reference.
''' </summary>
Public Class ImageManager

    Public Const STANDARD_MANAGER As Integer = 0
    Public Const MAP_MANAGER As Integer = 1

    Private Shared instance() As ImageManager = New ImageManager(1) {}
    Private Manager As MediaResourceManager
    Private StorageDirectory As String
    Private StillDownloading As System.Drawing.Bitmap = Nothing
    Private imgManagerId As Integer

    Public Shared Function GetInstance() As ImageManager
        Return GetInstance(STANDARD_MANAGER)
    End Function

    Public Shared Function GetInstance(ByVal id As Integer) As ImageManager
        Return instance(id)
    End Function

    Public Shared Sub Init(ByVal BaseURL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String, ByVal maxSize As Drawing.Size)
        instance(STANDARD_MANAGER) = New ImageManager(STANDARD_MANAGER, BaseURL, ServerDirectory, StorageDirectory, maxSize)
    End Sub

    Public Shared Sub Init(ByVal id As Integer, ByVal BaseURL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String, ByVal maxSize As Drawing.Size)
        instance(id) = New ImageManager(id, BaseURL, ServerDirectory, StorageDirectory, maxSize)
    End Sub

    Private Sub New(ByVal imgManagerId As Integer, ByVal BaseURL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String, ByVal maxSize As Drawing.Size)
        Me.imgManagerId = imgManagerId
        Me.StorageDirectory = StorageDirectory
        Me.Manager = New MediaResourceManager("ImageManager" & imgManagerId.ToString(), New ManagedImageFactory(imgManagerId, StorageDirectory, maxSize), BaseURL, ServerDirectory)
        Me.Manager.DeclareLocalResource(NO_PIC)
        Me.StillDownloading = ManagedImage.LocalLoadBitmap(StorageDirectory & "\" & DOWNLOADING)
    End Sub

    Public Function GetImage(ByVal MediaId As String) As Drawing.Bitmap
        Dim res As ManagedImage = CType(Me.Manager.GetMediaResource(MediaId), ManagedImage)
        If res Is Nothing Then
            res = CType(Me.Manager.GetMediaResource(NO_PIC), ManagedImage)
        End If

        Dim bitmap As Drawing.Bitmap = res.GetBitmap

        If (bitmap Is Nothing) Then
            bitmap = StillDownloading
        End If

        Return bitmap
    End Function

    Public Sub DeclareLocalBitmap(ByVal MediaId As String)
        Me.Manager.DeclareLocalResource(MediaId)
    End Sub

    Public Sub DeclareRemoteBitmap(ByVal MediaId As String)
        Me.Manager.DeclareRemoteResource(MediaId, -1)
    End Sub

    Public Sub UndeclareAndDisposeBitmap(ByVal MediaId As String)
        Me.Manager.UndeclareAndDispose(MediaId)
    End Sub

    Public Function IsDownloadingBitmap(ByVal thisBitmap As Drawing.Bitmap) As Boolean
        Return thisBitmap Is StillDownloading
    End Function

    Public Sub ReloadAll()
        Me.Manager.ReloadAll()
    End Sub

    Public Const NO_PIC As String = "nopicture.png"
    Public Const DOWNLOADING As String = "downloading.png"

End Class
