' Gets a server reply and turns it into a ServerEventList. The reply comes over HTTP, or from a
' local file when offline testing is configured, and is first buffered in memory. DoRequest owns
' every stream and turns any failure into a list holding one NetworkFailureEvent. ParseRequest
' walks the children of the root element and hands each known element to a new ServerEvent
' subclass, matching names by reference through the shared ServerEventParserSettings name table.
Imports System.Net
Imports System.IO
Imports System.Xml

Namespace Protocol
Public Class ServerEventParser

    Shared perflog As ZalleRex.TextFileListener

    <Diagnostics.Conditional("PARSER_PERF_LOGGING")> _
    Private Shared Function GetPerfLog() As ZalleRex.TextFileListener
        ' The listener is created on first use and then reused.
        If (perflog Is Nothing) Then
            perflog = New ZalleRex.TextFileListener("perflog.txt")
        End If

        Return perflog
    End Function

    <Diagnostics.Conditional("PARSER_PERF_LOGGING")> _
    Private Shared Sub WritePerfLog(ByVal s As String)
        GetPerfLog().Write(s)
    End Sub

    ''' <summary>
    ''' Gets the raw reply, copies it into a memory stream and passes a reader built with the shared
    ''' settings to ParseRequest. Every exception is caught, so callers get a list either way.
    ''' </summary>
    Public Shared Function DoRequest(ByVal pCompleteURL As String) As ServerEventList
        Dim fs As FileStream
        Dim webStream As Stream
        Dim xmlStream As XmlReader

        Dim sel As ServerEventList = Nothing
        Dim req As WebRequest = Nothing
        Dim webResp As HttpWebResponse = Nothing
        Dim timeMark1, timeMark2 As Long

        ' Two timings are taken: download and buffering, then parsing.
        Dim hc As New ZalleRex.HighResolutionClock()

        webStream = Nothing
        fs = Nothing
        xmlStream = Nothing

        Try
            Dim sep As ServerEventParserSettings

            sep = ServerEventParserSettings.GetInstance()

            hc.StartWatch()

            ' Only the exact text False.ToString(), "False", selects the network. Any other value
            ' treats pCompleteURL as a local file path.
            If (ZalleRex.Config.GetInstance().GetConfig(ZalleRex.Config.KEY_OFFLINE_TEST) = False.ToString()) Then
                req = System.Net.WebRequest.Create(pCompleteURL)

                ' The empty proxy makes the request go direct, and the shared TimeOut, in
                ' milliseconds, limits the wait for the response.
                req.Proxy = GlobalProxySelection.GetEmptyWebProxy()
                req.Timeout = ServerEventParser.TimeOut
                webResp = CType(req.GetResponse(), HttpWebResponse)
                webStream = webResp.GetResponseStream()

                ' dynamically change the Timeout
                If ServerEventParser.TimeOut > 15000 Then
                    ' After each successful response, a timeout above 15000 ms drops by 5000. From
                    ' the start value 20000, the first success sets 15000, and the field then
                    ' stays there unless other code changes it.
                    ServerEventParser.TimeOut = ServerEventParser.TimeOut - 5000
                End If
            Else
                Try
                    ' An open failure is swallowed and leaves webStream as Nothing. The copy loop
                    ' then fails, its message only goes to the console, and the empty buffer makes
                    ' ParseRequest fail, which ends as NetworkFailureEvent(Nothing).
                    fs = File.OpenRead(pCompleteURL)
                Catch ex As Exception

                End Try
                webStream = fs
            End If

            'Make sure we can reread the stream.
            Dim ms As New MemoryStream()
            ' The VB upper bound 1024 gives a buffer of 1025 bytes.
            Dim buf(1024) As Byte

            Try
                Dim firstRead As Integer
                ' Reads until Read returns 0, the end of the stream. An error midway keeps the
                ' bytes already copied, so a partial document may still reach the parser.
                firstRead = webStream.Read(buf, 0, buf.Length)

                While firstRead > 0
                    ms.Write(buf, 0, firstRead)
                    firstRead = webStream.Read(buf, 0, buf.Length)
                End While
            Catch e As Exception
                Console.WriteLine(e.Message)
            End Try

            ' Rewinds so the XmlReader starts at the first byte written.
            ms.Seek(0, SeekOrigin.Begin)

            ' The reader must use the shared settings so that its name table is the one whose
            ' strings ParseRequest compares with Is.
            xmlStream = XmlReader.Create(ms, sep.GetSettings())

            ' timeMark1 and timeMark2 are measured but not returned.
            timeMark1 = hc.ReadWatch()

            hc.StartWatch()
            sel = ServerEventParser.ParseRequest(xmlStream)

            timeMark2 = hc.ReadWatch()
        Catch webErr As WebException
            ' Closes the error response to free its connection, then reports the failure as a
            ' single event that carries the WebException.
            If Not webErr.Response Is Nothing Then
                webErr.Response.Close()
            End If

            sel = New ServerEventList()
            sel.eventList.Add(New NetworkFailureEvent(webErr))
        Catch e As Exception
            ' Any other failure, including a ParseResultException from ParseRequest, becomes a
            ' NetworkFailureEvent with no exception attached.
            sel = New ServerEventList()

            sel.eventList.Add(New NetworkFailureEvent(Nothing))
        Finally
            ' In offline mode fs and webStream are the same stream. Everything opened is closed
            ' here, whichever path was taken.
            If (Not fs Is Nothing) Then
                fs.Close()
            End If
            If (Not webStream Is Nothing) Then
                webStream.Close()
            End If
            If (Not webResp Is Nothing) Then
                webResp.Close()
            End If
            If Not xmlStream Is Nothing Then
                xmlStream.Close()
            End If
        End Try

        Return sel
    End Function


    ''' <summary>
    ''' Request timeout in milliseconds, shared by all requests and lowered by DoRequest after
    ''' successful responses.
    ''' </summary>
    Public Shared TimeOut As Integer = 20000

    ''' <summary>
    ''' Parses a reply whose root must be the obvovio element. Any failure is rethrown as
    ''' ParseResultException, and the details of other exceptions are dropped.
    ''' </summary>
    Public Shared Function ParseRequest(ByVal xmlReader As XmlReader) As ServerEventList
        Dim sel As ServerEventList

        sel = New ServerEventList()
        Dim hc As New ZalleRex.HighResolutionClock

        Dim sep As ServerEventParserSettings
        sep = ServerEventParserSettings.GetInstance()

        ' A missing session or build attribute is read back as Nothing, which replaces the list's
        ' empty-string defaults.
        Try
            ' Jump over all initial whitespace.
            xmlReader.MoveToContent()

            ' Check if we load light markup of a compound document.
            If Not xmlReader.LocalName Is sep.element_obvovio Then
                ' LocalName is compared by reference with the atomized root name. A reader built
                ' without the shared name table would fail here even on a correct root.
                Throw New ZalleRex.ParseResultException("Parse error: No 'obvovio' element.")
            End If

            ' Retrieve the D20session ID that is provided with each
            ' request.
            sel.D20Session = xmlReader.GetAttribute(sep.attr_session)
            ' Retrieve build date.
            sel.serverBuild = xmlReader.GetAttribute(sep.attr_buildDate)

            ' Jump into first subordinated element.
            xmlReader.Read()
            ' Jump over all whitespace.
            xmlReader.MoveToContent()

            ' Accept any semantically unordered ordering of different
            ' elements. Given a malformed structure of events the
            ' parser may raise exceptions.

            Do
                Dim locTimeElapsed As Long
                Dim se As ServerEvent
                Dim matchFound As Boolean = True
                se = Nothing

                ' Each test below compares by reference against a settings field. The first match
                ' wins, because the remaining tests require se to still be Nothing.
                Dim elementName As Object = xmlReader.LocalName
                If se Is Nothing And elementName Is sep.element_character Then
                    se = New PlayerCharacterEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_error Then
                    se = New ErrorEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_pong Then
                    se = New PongEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_message Then
                    se = New MessageEvent(sep)
                End If

                ' Media items are produced by the Parse...XML routines of
                ' the specific Worldobject computed by the ...Event class.

                If se Is Nothing And elementName Is sep.element_actions Then
                    se = New CapabilitiesEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_skills Then
                    se = New SkillEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_environment Then
                    se = New EnvironmentEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_inventory Then
                    se = New InventoryEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_quests Then
                    se = New QuestsEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_airnotes Then
                    se = New AirnotesEvent(sep)
                End If
                If se Is Nothing And elementName Is sep.element_news Then
                    se = New NewsEvent(sep)
                End If

                ' A recognized element is parsed by its event, which must move the reader past
                ' that element, or the loop would handle the same node again.
                If Not se Is Nothing Then
                    hc.StartWatch()
                    se.ParseInnerXML(xmlReader)
                    ' locTimeElapsed is measured for each event but not stored.
                    locTimeElapsed = hc.ReadWatch()
                    sel.eventList.Add(se)
                Else
                    ' Unknown elements are skipped whole, children included. The root's own end
                    ' tag matches no event, so Skip moves past it and EOF ends the loop. An empty
                    ' root reaches EOF right after the first Read and gives an empty list.
                    xmlReader.Skip()
                End If
            Loop Until xmlReader.EOF

        Catch e As ZalleRex.ParseResultException
            Throw e
        Catch e1 As System.Threading.ThreadAbortException
            ' A thread abort gets its own message, so it can be told apart from a parse failure.
            Throw New ZalleRex.ParseResultException("Aborting thread.")
        Catch e As Exception
            Throw New ZalleRex.ParseResultException("Critical error in parsing server answer.")
        End Try

        Return sel
    End Function

    ''' <summary>
    ''' Returns the whole text of the file, or an empty string when it can't be opened or read,
    ''' because other exceptions are swallowed.
    ''' </summary>
    Public Shared Function ReadFromFile(ByVal pathname As String) As String
        Dim SourceFile As StreamReader
        Dim markup As String
        markup = ""
        SourceFile = Nothing
        Try
            Dim fs As FileStream
            fs = File.OpenRead(pathname)

            SourceFile = New StreamReader(fs)
            markup = SourceFile.ReadToEnd()
            fs.Close()

        Catch webErr As WebException
            MsgBox("REQUEST FAILURE [" & pathname & "] " & webErr.Message)
            MsgBox(webErr.ToString)
        Catch e As Exception
        Finally
            If Not SourceFile Is Nothing Then
                ' Closing the StreamReader also closes the FileStream under it, which covers the
                ' case where reading failed before fs.Close ran.
                SourceFile.Close()
            End If
        End Try

        Return markup
    End Function
End Class
End Namespace
