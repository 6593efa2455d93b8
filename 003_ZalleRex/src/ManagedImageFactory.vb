''' <summary>
''' Factory given to MediaResourceManager. It builds each ManagedImage from the per-call id, URL,
''' server folder and local flag, plus the manager id, storage folder and maximum size fixed when
''' the factory is constructed.
''' </summary>
Public Class ManagedImageFactory
    Implements ManagedMediaFactory

    Private StorageDirectory As String
    Private imageManagerId As Integer
    Private maxSize As Drawing.Size

    Public Sub New(ByVal imageManagerId As Integer, ByVal StorageDirectory As String, ByVal maxSize As Drawing.Size)
        Me.StorageDirectory = StorageDirectory
        Me.imageManagerId = imageManagerId
        Me.maxSize = maxSize
    End Sub

    Public Function GetMediaResource(ByVal MediaId As String, ByVal URL As String, ByVal ServerDirectory As String, ByVal local As Boolean) As ManagedMediaResource Implements ManagedMediaFactory.GetMediaResource
        Return New ManagedImage(Me.imageManagerId, MediaId, local, URL, ServerDirectory, Me.StorageDirectory, Me.maxSize)
    End Function
End Class
