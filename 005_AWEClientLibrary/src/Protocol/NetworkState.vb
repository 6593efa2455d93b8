' Keeps a short rolling record of network failures and turns it into advice on how to go on.
' ReportFailure appends failure events to a queue capped at ten entries. AnalyzeFailHistory first
' drops entries older than one minute, then counts the rest by error kind and picks an opinion
' with a reason. Both are stored, so GetLastOpinion and AskForReason reflect the latest analysis;
' until one has run, they return NO_OPINION and the initial reason.
Namespace Protocol

    ''' <summary>Remembers recent network failures and gives an opinion
    ''' on how to go on.</summary>
    Public Class NetworkState

        Public Enum NetworkOpinion
            JUST_FINE
            FATAL
            RETRY
            RETRY_LONGER_TIMEOUT
            RETRY_LATER
            NO_OPINION
        End Enum

        Private FailHistory As System.Collections.Queue = Nothing
        Private LastReason As String = "It's just so."
        Private LastOpinion As NetworkOpinion = NetworkOpinion.NO_OPINION

        Public Sub New()
            FailHistory = New System.Collections.Queue()
        End Sub

        Public Sub ReportFailure(ByVal nf As NetworkFailureEvent)
            FailHistory.Enqueue(nf)
            ' The oldest failure is dropped once an eleventh arrives, so every threshold below is
            ' judged over at most ten events.
            If FailHistory.Count > 10 Then
                FailHistory.Dequeue()
            End If
        End Sub

        Private Sub ThrowAwayOldData()
            If FailHistory.Count > 0 Then
                ' Only the head is examined. This works because events are enqueued as they are
                ' created, so the queue runs oldest first. The recursion stops at the first entry
                ' younger than sixty seconds.
                Dim age As TimeSpan = Now.Subtract(CType(FailHistory.Peek(), NetworkFailureEvent).CreationDate())
                If age > New TimeSpan(0, 0, 60) Then
                    FailHistory.Dequeue()
                    ThrowAwayOldData()
                End If
            End If
        End Sub

        Public Function AnalyzeFailHistory() As NetworkOpinion
            ThrowAwayOldData()
            Dim res As NetworkOpinion = NetworkOpinion.RETRY
            LastReason = "Too little errors recently, try again."
            Dim nf As NetworkFailureEvent
            Dim notFound, connectFailures, unhandled, serverErrors, timeouts, unknown As Integer

            If FailHistory.Count = 0 Then
                res = NetworkOpinion.JUST_FINE
                LastReason = "No network errors."
            Else
                notFound = 0
                timeouts = 0
                unhandled = 0
                connectFailures = 0
                serverErrors = 0
                unknown = 0
                For Each nf In FailHistory
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.HTTP_404 Then
                        notFound += 1
                    End If
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.TIME_OUT Then
                        timeouts += 1
                    End If
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.HTTP_UNHANDLED Then
                        unhandled += 1
                    End If
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.CONNECT_FAILURE Then
                        connectFailures += 1
                    End If
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.HTTP_500 Then
                        serverErrors += 1
                    End If
                    If nf.GetErrorCode() = NetworkFailureEvent.WebError.UNKNOWN Then
                        unknown += 1
                    End If
                Next

                ' The checks run in this order, and each later match overwrites res and
                ' LastReason, so the last applicable rule wins. Example: three timeouts plus two
                ' HTTP 500 errors first give RETRY_LONGER_TIMEOUT, then RETRY_LATER. A single
                ' failure of any kind except HTTP_UNHANDLED leaves the default RETRY.
                If notFound > 1 Then
                    res = NetworkOpinion.FATAL
                    LastReason = "Cannot reach server resource. Probably wrong IP configuration."
                End If
                If timeouts > 2 Then
                    res = NetworkOpinion.RETRY_LONGER_TIMEOUT
                    LastReason = "Had timeouts."
                End If
                If timeouts > 5 Then
                    res = NetworkOpinion.FATAL
                    LastReason = "Too many timeouts."
                End If
                If unhandled > 0 Then
                    res = NetworkOpinion.FATAL
                    LastReason = "Unknown http errors that probably will not go away."
                End If
                If connectFailures > 4 Then
                    res = NetworkOpinion.FATAL
                    LastReason = "Transport layer problems. Need internet access."
                End If
                If serverErrors > 1 Then
                    res = NetworkOpinion.RETRY_LATER
                    LastReason = "Game server not working."
                End If
                ' Because the queue holds at most ten events, this needs nine or ten unknown
                ' failures within the last minute.
                If unknown > 8 Then
                    res = NetworkOpinion.FATAL
                    LastReason = "Unknown errors that don't seem to go away."
                End If
            End If

            LastOpinion = res
            Return res
        End Function

        Public Function GetLastOpinion() As NetworkOpinion
            Return LastOpinion
        End Function

        Public Function AskForReason() As String
            Return LastReason
        End Function

    End Class

End Namespace
