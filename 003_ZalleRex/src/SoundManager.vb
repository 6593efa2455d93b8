''' <summary>
''' Process-wide entry point for sounds. Init builds the single instance around a
''' MediaResourceManager that uses a ManagedSoundFactory with the given storage path. GetInstance
''' returns Nothing until Init has run, and calling Init again replaces the instance along with its
''' cache. Sounds are declared local or remote, played by id, with unknown ids ignored, and
''' undeclared to dispose them. The expectedLength argument becomes the download size only for
''' remote sounds.
''' </summary>
Public Class SoundManager

    Private Shared instance As SoundManager

    Private Manager As MediaResourceManager

    Public Shared Function GetInstance() As SoundManager
        Return instance
    End Function

    Public Shared Sub Init(ByVal BaseURL As String, ByVal ServerDirectory As String, ByVal StoragePath As String)
        instance = New SoundManager(BaseURL, ServerDirectory, StoragePath)
    End Sub

    Private Sub New(ByVal BaseURL As String, ByVal ServerDirectory As String, ByVal StoragePath As String)
        Manager = New MediaResourceManager("SoundManager", New ManagedSoundFactory(StoragePath), BaseURL, ServerDirectory)
    End Sub

    Public Sub PlaySound(ByVal MediaId As String)
        Dim snd As ManagedSound = Manager.GetMediaResource(MediaId)
        If snd IsNot Nothing Then
            snd.Play()
        End If
    End Sub


    Public Sub DeclareLocalSound(ByVal MediaId As String, ByVal expectedLength As Integer)
        Manager.DeclareLocalResource(MediaId)
    End Sub

    Public Sub DeclareRemoteSound(ByVal MediaId As String, ByVal expectedLength As Integer)
        Manager.DeclareRemoteResource(MediaId, expectedLength)
    End Sub

    Public Sub UndeclareAndDisposeSound(ByVal MediaId As String)
        Manager.UndeclareAndDispose(MediaId)
    End Sub

End Class
