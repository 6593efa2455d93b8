Option Strict On 
Option Explicit On 
Imports System.Net

Namespace Protocol
    ''' <summary>Fired on network failures. Per implementation we fire
    ''' the event that it belongs to, so we translate from here to a 
    ''' NetworkFailureEvent.</summary>
    Public Class NetworkFailureEvent
        Inherits ServerEvent

        Private createdAt As Date
        Private exc As WebException
        Public Enum WebError
            UNKNOWN
            HTTP_404
            HTTP_500
            HTTP_UNHANDLED
            TIME_OUT
            CONNECT_FAILURE
        End Enum
        Private errorType As WebError = WebError.UNKNOWN

        Sub New(ByVal exc As System.Net.WebException)
            ' No parser settings are passed because this event is built on the client and has no
            ' XML.
            MyBase.New(Nothing)
            ' NetworkState uses this time to drop failures older than 60 seconds.
            createdAt = Now
            If Not exc Is Nothing Then
                Me.exc = exc

                If (exc.Status = WebExceptionStatus.ProtocolError) Then
                    Me.errorType = WebError.HTTP_UNHANDLED
                    If CheckForErrorType(exc, "404") Then Me.errorType = WebError.HTTP_404
                    If CheckForErrorType(exc, "500") Then Me.errorType = WebError.HTTP_500
                End If
                ' Status holds one value, so at most one of these branches applies. Any status not
                ' handled here keeps UNKNOWN, as does a Nothing exception.
                If exc.Status = WebExceptionStatus.Timeout Then
                    Me.errorType = WebError.TIME_OUT
                End If
                If exc.Status = WebExceptionStatus.ConnectFailure Then
                    Me.errorType = WebError.CONNECT_FAILURE
                End If
            End If
        End Sub

        ''' <summary>
        ''' Routes this event under the network error code in the command queue interpreter.
        ''' </summary>
        Overrides Function GetEventCode() As Integer
            Return CommandQueueInterpreter.SE_NETWORK_ERROR
        End Function

        Overrides Sub ParseInnerXML(ByRef pPreparedReader As Xml.XmlReader)
            ' Not needed. There is no inner XML.
        End Sub

        ''' <summary>
        ''' Returns the enum classification, not an HTTP status number.
        ''' </summary>
        Function GetErrorCode() As NetworkFailureEvent.WebError
            Return Me.errorType
        End Function

        Function CreationDate() As Date
            Return createdAt
        End Function

        ''' <summary>
        ''' Checks given Exception whether or not it has specified error code.
        ''' </summary>
        ''' <param name="ex">The Exception to look for the error code.</param>
        ''' <param name="errorText">The errortext such as "404"</param>
        ''' <remarks>Recursively examins the message of the given exception
        ''' and its inner exceptions.</remarks>
        Private Shared Function CheckForErrorType(ByVal ex As Exception, ByVal errorText As String) As Boolean
            Dim found As Boolean = False
            If Not ex Is Nothing Then
                If ex.Message.IndexOf(errorText) > 0 Then
                    found = True
                Else
                    found = CheckForErrorType(ex.InnerException, errorText)
                End If
            End If
            Return found
        End Function

    End Class
End Namespace
