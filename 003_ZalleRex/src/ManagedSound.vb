' Plays sound resources through one Windows Media Player control that all sounds share. A sound
' counts as loaded from the start when declared local, or once LoadRemote finishes, whether or not
' the download worked; a failed download sets notAvailable, and Play then stays silent. PlaySound
' points the shared player at the local file, or appends the file to the player's playlist while a
' sound is already playing. The PlayStateChange handler clears the shared playing flags once the
' player has reported playing and then stopped.
Imports System
Imports Microsoft.VisualBasic

Public Class ManagedSound
    Inherits ManagedMediaResource

#Region "Sound system initialisation"

#Region "Init"

    ''' <summary>
    ''' This flag is shared by every sound. It is set even when creating the player throws, so no
    ''' later call tries to create the player again.
    ''' </summary>
    Private Shared soundsystemInitialized As Boolean = False
    ''' <summary>
    ''' PlaySound checks that this sample's m_pData is zero before it hands the file to the media
    ''' player.
    ''' </summary>
    Private m_Sample As CSound = New CSound()

    Public Shared Function EnsureSoundsystem() As Boolean

        'check if init has already been perfomed or not
        If soundsystemInitialized = False Then
            If mediaPlayer Is Nothing Then
                Try
                    mediaPlayer = New AxWMPLib.AxWindowsMediaPlayer
                    mediaPlayer.Enabled = True
                Catch ex As Exception

                End Try
            End If
            soundsystemInitialized = True
        End If
    End Function

    ''' <summary>
    ''' soundsystemInitialized stays set after this, so EnsureSoundsystem will not create a new player.
    ''' </summary>
    Public Shared Sub KillSoundsystem()
        If Not mediaPlayer Is Nothing Then
            Try
                mediaPlayer.Dispose()
                mediaPlayer = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Because the field is WithEvents, the Handles clauses below attach to whatever player is
    ''' assigned here. Assigning Nothing detaches them.
    ''' </summary>
    Private Shared WithEvents mediaPlayer As AxWMPLib.AxWindowsMediaPlayer = Nothing
    Private downloaded As Boolean = False
    Private notAvailable As Boolean = False
    ''' <summary>
    ''' playing is set when a file is handed to the player by URL. reallyPlaying is set once the
    ''' player reports the playing state. Both flags are shared, so one pair covers every sound.
    ''' </summary>
    Private Shared playing As Boolean = False
    Private Shared reallyPlaying As Boolean = False

    Public Shared Sub mediaPlayer_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles mediaPlayer.PlayStateChange
        Dim state As WMPLib.WMPPlayState
        state = mediaPlayer.playState

        ' A stopped state reported before the player has ever reached playing is ignored, because
        ' reallyPlaying is still false. That keeps playing set until the queued audio has actually
        ' run.
        If playing And Not reallyPlaying And state = WMPLib.WMPPlayState.wmppsPlaying Then
            reallyPlaying = True
        End If
        ' After both flags clear, the next PlaySound replaces the URL instead of appending to the
        ' playlist.
        If reallyPlaying And state = WMPLib.WMPPlayState.wmppsStopped Then
            If mediaPlayer.currentPlaylist.count > 0 Then
            End If
            reallyPlaying = False
            playing = False
        End If
    End Sub

    Public Shared Sub mediaPlayer_ErrorEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mediaPlayer.ErrorEvent
        If mediaPlayer.Error.errorCount > 0 Then
        End If
    End Sub

#End Region

    Public Sub New(ByVal MediaId As String, ByVal local As Boolean, ByVal URL As String, ByVal ServerDirectory As String, ByVal StorageDirectory As String)
        MyBase.New(MediaId, local, URL, ServerDirectory, StorageDirectory)
        ' Local resources count as loaded at once. Remote ones wait for LoadRemote.
        downloaded = local
    End Sub


    Public Overrides Sub SetToUnloaded()
    End Sub

    Public Overrides Sub Dispose()
    End Sub

    Public Overrides Function IsLoaded() As Boolean
        Return (downloaded)
    End Function

    Public Overrides Sub LoadFile()
    End Sub

    ''' <summary>
    ''' The resource is marked downloaded even when the download fails or throws. notAvailable then
    ''' makes Play return without a sound.
    ''' </summary>
    Public Overrides Sub LoadRemote(ByVal filesize As Integer)
        ' A file already present in local storage counts as downloaded without any network access.
        If IO.File.Exists(GetLocalPath()) Then
            downloaded = True
        Else
            Try
                ' The parts are joined with no separator added, so URL and ServerDirectory must
                ' already end with their own separators.
                notAvailable = Not DownloadFileBinary(URL + ServerDirectory + GetMediaId(), filesize)
                downloaded = True
            Catch ex As Exception
                downloaded = True
                notAvailable = True

            End Try
        End If
    End Sub

    Public Sub Play()
        ' This check comes before the loaded check, so a failed download plays nothing instead of
        ' beeping.
        If (notAvailable) Then Return

        If (Me.IsLoaded) Then
            ' Errors from creating or driving the player are caught, so a failed sound does not
            ' reach the caller.
            Try
                EnsureSoundsystem()
                PlaySound()
            Catch ex As Exception
            End Try
        Else
            ' The beep marks a sound whose download has not finished yet.
            Beep()
        End If
    End Sub


#Region "Internal sound-system interaction"


    Private Sub StopSound()
    End Sub

    Private Sub PlaySound()
        ' If the local file is missing, nothing plays, even though the resource counts as loaded.
        If IO.File.Exists(GetLocalPath()) Then

            EnsureSoundsystem()

            If m_Sample.m_pData = IntPtr.Zero Then

                ' While a sound is playing, the new file is queued on the current playlist so that
                ' it plays afterwards. Otherwise setting URL replaces the current media, and with
                ' the player's default autostart the new file begins playing.
                If playing Then
                    Dim smedia As WMPLib.IWMPMedia = mediaPlayer.newMedia(GetLocalPath())
                    mediaPlayer.currentPlaylist.appendItem(smedia)
                Else
                    mediaPlayer.URL = GetLocalPath()
                    playing = True
                End If

            End If

        End If
    End Sub

#End Region

    Public Class CSound
        Public m_pData As IntPtr = IntPtr.Zero
        Public m_iChannel As Integer = -1
    End Class


End Class
