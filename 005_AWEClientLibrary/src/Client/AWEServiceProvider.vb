' Exposes CommandQueueClient's shared factory and world-server accessors through the
' IAWEServiceProvider interface, so callers can depend on the interface instead of on
' CommandQueueClient. Each member forwards its arguments and returns the result unchanged.
Namespace Client
Public Class AWEServiceProvider
  Implements IAWEServiceProvider
  Function GetCommandQueueClientConfigurationInstance() As ICommandQueueClient Implements IAWEServiceProvider.GetCommandQueueClientConfigurationInstance
    Return CommandQueueClient.GetConfigurationInstance()
  End Function
  ''' <summary>
  ''' The calling view and the interpreter are passed through untouched.
  ''' </summary>
  Function GetCommandQueueClientConfigurationInstance(ByVal Caller As ICallingView, ByVal BackgroundThreadServer As AWEClientLibrary.Protocol.CommandQueueInterpreter) As ICommandQueueClient Implements IAWEServiceProvider.GetCommandQueueClientConfigurationInstance
    Return CommandQueueClient.GetConfigurationInstance(Caller, BackgroundThreadServer)
  End Function
  Public Function GetCommandQueueClientWorldServer() As WorldServer Implements IAWEServiceProvider.GetCommandQueueClientWorldServer
    Return CommandQueueClient.GetWorldServer()
  End Function
End Class
End Namespace
