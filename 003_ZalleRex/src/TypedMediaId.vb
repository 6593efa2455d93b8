''' <summary>
''' Pairs a media id with a MIME-style type string. GetCheckedId returns the id only when MediaType
''' exactly matches one of the supplied types, and returns an empty string otherwise. For example,
''' type "audio/wav" checked against {"audio/ogg", "audio/wav"} yields the id, while the same type
''' checked against {"image/png"} or an empty array yields "".
''' </summary>
Public Class TypedMediaId

    Public Const MEDIA_NO_MEDIA As String = ""
    Public Const MEDIA_IMAGE_BMP As String = "image/bmp"
    Public Const MEDIA_IMAGE_PNG As String = "image/png"
    Public Const MEDIA_IMAGE_JPG As String = "image/jpeg"
    Public Const MEDIA_AUDIO_OGG As String = "audio/ogg"
    Public Const MEDIA_AUDIO_WAV As String = "audio/wav"
    Public Const MEDIA_AUDIO_MP3 As String = "audio/mp3"

    Public MediaType As String = ""
    Public MediaId As String = ""

    Public Function GetCheckedId(ByVal supportedTypes As String()) As String
        Dim supported As Boolean
        Dim checkedId As String = ""
        supported = False
        For Each supportedType As String In supportedTypes
            supported = supported Or (supportedType = MediaType)
        Next
        If supported Then
            checkedId = MediaId
        End If
        Return checkedId
    End Function

End Class
