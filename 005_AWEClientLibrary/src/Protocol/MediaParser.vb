' Reads optional media and link children out of an XML stream for the server event parser. Each
' function looks at the element the reader currently sits on. If the name matches, it takes the
' attributes and moves the reader past that element; otherwise it leaves the reader alone and
' returns an unset result or Nothing. Callers can therefore probe for optional children one after
' another in a fixed order. Image ids are also declared to the image manager, as remote or local
' bitmaps depending on configuration.
Option Strict On 
Option Explicit On

Imports ZalleRex

Namespace Protocol

    Public Class MediaParser

        Public Shared Function condCreateSoundFromXML(ByRef pPreparedTextReader As Xml.XmlReader, ByVal sep As ServerEventParserSettings) As TypedMediaId
            Dim result As New TypedMediaId

            ' Is compares string references, so the element name in sep must be the same atomized
            ' instance the reader's name table hands out. An equal but separate string would not
            ' match.
            If pPreparedTextReader.LocalName Is sep.element_sound Then
                ' Only these three audio types are accepted. Any other type leaves result with its
                ' initial, unset type and id, but the element is still skipped below.
                If pPreparedTextReader.GetAttribute(sep.attr_type) = "audio/ogg" Or pPreparedTextReader.GetAttribute(sep.attr_type) = "audio/wav" Or pPreparedTextReader.GetAttribute(sep.attr_type) = "audio/mp3" Then
                    result.MediaType = pPreparedTextReader.GetAttribute(sep.attr_type)
                    result.MediaId = pPreparedTextReader.GetAttribute(sep.attr_id)

                    If Config.GetInstance.GetConfig(Config.KEY_LOAD_REMOTE_MEDIA) = Boolean.TrueString Then
                        If result.MediaId <> "" Then
                            Dim tfilesize As String
                            tfilesize = pPreparedTextReader.GetAttribute(sep.attr_filesize)
                        End If
                    Else
                        If result.MediaId <> "" Then
                            Dim tfilesize As String
                            tfilesize = pPreparedTextReader.GetAttribute(sep.attr_filesize)
                        End If
                    End If
                End If

                ' Steps off the start tag. For an element with content, the reader then lands on
                ' the end tag of the same name, which the second Read skips. For a self-closing
                ' element, the first Read already leaves it.
                pPreparedTextReader.Read()
                pPreparedTextReader.MoveToContent()
                If pPreparedTextReader.LocalName Is sep.element_sound Then
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Registers and declares application wide image references when an popular image type is found.
        ''' </summary><param name="pPreparedTextReader">A given xml stuff about images that might get registered.</param>
        ''' <returns>Returns id and type of an application wide image reference.</returns>
        Public Shared Function condCreateImageFromXML(ByVal pPreparedTextReader As Xml.XmlReader, ByVal sep As ServerEventParserSettings) As TypedMediaId
            Dim result As New TypedMediaId

            If pPreparedTextReader.LocalName Is sep.element_image Then
                If pPreparedTextReader.GetAttribute(sep.attr_type) = "image/bmp" Or pPreparedTextReader.GetAttribute(sep.attr_type) = "image/png" Or pPreparedTextReader.GetAttribute(sep.attr_type) = "image/jpeg" Then
                    result.MediaType = pPreparedTextReader.GetAttribute(sep.attr_type)
                    result.MediaId = "nopicture.png"
                    result.MediaId = pPreparedTextReader.GetAttribute(sep.attr_id)

                    ' This is a string comparison with Boolean.TrueString, so only the exact text
                    ' "True" selects the remote path. Any other value declares the bitmap locally.
                    If Config.GetInstance.GetConfig(Config.KEY_LOAD_REMOTE_MEDIA) = Boolean.TrueString Then
                        'If an media id is specified:
                        If result.MediaId <> "" Then
                            'Register the miror image ...
                            ImageManager.GetInstance().DeclareRemoteBitmap(result.MediaId)
                        End If
                    Else
                        'If an media id is specified:
                        If result.MediaId <> "" Then
                            'Register the miror image ...
                            ImageManager.GetInstance().DeclareLocalBitmap(result.MediaId)
                        End If
                    End If
                End If

                pPreparedTextReader.Read()
                pPreparedTextReader.MoveToContent()
                If pPreparedTextReader.LocalName Is sep.element_image Then
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End If
            End If
            Return result
        End Function

        Public Shared Function condReadWebLink(ByVal reader As Xml.XmlReader, ByVal sep As ServerEventParserSettings) As WebLink
            Dim res As WebLink = Nothing

            ' When the element is present, the link is built from the title and url attributes.
            ' When it is absent, Nothing is returned and the reader is not moved.
            If reader.LocalName Is sep.element_link Then
                res = New WebLink(reader.GetAttribute(sep.attr_title), reader.GetAttribute(sep.attr_url))
                reader.Read()
                reader.MoveToContent()
                If reader.LocalName Is sep.element_link Then
                    reader.Read()
                    reader.MoveToContent()
                End If
            End If

            Return res
        End Function

    End Class

End Namespace
