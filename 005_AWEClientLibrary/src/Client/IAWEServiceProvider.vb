Namespace Client

    ''' <summary>
    ''' A part of the Factory Method which is the only representation
    ''' of a ServiceProvider on the Client side. It makes sure that a
    ''' CommandQueueClient is refereed no matter who requests it.
    ''' </summary>
    Public Interface IAWEServiceProvider
        ' loads a client used for changing default configuration
        Function GetCommandQueueClientConfigurationInstance() As ICommandQueueClient
        ''' <summary>
        ''' This overload binds the client to the calling view and to the interpreter that serves
        ''' its background thread.
        ''' </summary>
        Function GetCommandQueueClientConfigurationInstance(ByVal Caller As ICallingView, _
                                                            ByVal BackgroundThreadServer As Protocol.CommandQueueInterpreter) As ICommandQueueClient

        ' returns an interface for sending commands to the server
        Function GetCommandQueueClientWorldServer() As WorldServer
    End Interface

End Namespace
