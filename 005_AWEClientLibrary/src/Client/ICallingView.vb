Imports ZalleRex

Namespace Client

    ''' <summary>
    ''' Observers of the queue implement this Interface
    '''  correspond to all form (activity) objects that
    '''  are able to start a command over the queue.
    '''  They provide information like requests input. 
    ''' </summary>
    Public Interface ICallingView
        ' request custom user message
        Function GetUserMessage() As String
        ' returns a position used for Look commands
        Function GetPosition() As TemporaryPosition
        ''' <summary>
        ''' A single string holding both the address and the port.
        ''' </summary>
        Function GetServerIPandPort() As String
        Function GetServerSubdomain() As String
    End Interface

End Namespace
