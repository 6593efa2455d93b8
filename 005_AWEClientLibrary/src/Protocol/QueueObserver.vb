Namespace Protocol
    ''' <summary>
    ''' Observers of the queue implement this Interface
    '''  and can detect when calls are initiated either as a
    '''  result of service or user-triggered requests.
    ''' </summary>
    Public Interface QueueObserver
        ''' <summary>
        ''' Notifies about a new set of user possible usrCmnds that can be issued to the server.
        ''' There are two kinds of commands: statefull and stateless. For some commands, a
        ''' parameter is needed for input. If no parameter is needed, the next function and end
        ''' command is sent to the command queue instantly. For statefull actions, a Command object
        ''' is asked through the callback interface and returned. The command is then send to the
        ''' command queue.
        ''' </summary>
        ''' <param name="usrCmnds">usrCmnds array of string indicating possible user usrCmnds
        ''' (not all usrCmnds can be issued from all command->subcommand states)
        ''' </param>
        Sub NotifyUserCommands(ByVal usrCmnds() As String)
    End Interface
End Namespace
