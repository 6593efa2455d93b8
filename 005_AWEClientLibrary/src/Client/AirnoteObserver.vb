Namespace Client
    ''' <summary>
    ''' Observers of the queue implement this Interface
    '''  and can detect when calls are initiated either as a
    '''  result of service or user-triggered requests.
    ''' </summary>
    Public Interface AirnoteObserver

        '/////// AIRNOTE OBSERVER /////////////
        Sub NotifyAirnotes()
        ''' <summary>
        ''' Reports the id an upload received, together with the local file it came from.
        ''' </summary>
        Sub UploadFinished(ByVal uploadId As String, ByVal localFile As String)

    End Interface
End Namespace
