''' <summary>
''' Builds a ManagedSound for MediaResourceManager. Each sound gets the storage directory fixed at
''' construction, plus the id, URL, server directory and local flag passed in.
''' </summary>
Public Class ManagedSoundFactory
    Implements ManagedMediaFactory

    Private StorageDirectory As String

    Public Sub New(ByVal StorageDirectory As String)
        Me.StorageDirectory = StorageDirectory
    End Sub

    Public Function GetMediaResource(ByVal MediaId As String, ByVal URL As String, ByVal ServerDirectory As String, ByVal local As Boolean) As ManagedMediaResource Implements ManagedMediaFactory.GetMediaResource
        Return New ManagedSound(MediaId, local, URL, ServerDirectory, StorageDirectory)
    End Function

End Class
