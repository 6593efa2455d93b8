' One-shot timing test: Run creates a fresh clock and calls MeasuredParse. MeasuredParse opens
' long_answer.xml through GetTestXMLReader 20 times, parses it each time with
' ServerEventParser.ParseRequest and records the clock reading, then sums the readings.
Imports AWEClientLibrary.WorldModel
Imports ZalleRex
Imports System.Xml
Imports AWEClientLibrary.Protocol

Namespace Testing

''' <summary>
''' Load large test file and parse it 20 times, registering the elapsed time for each parse,
''' then add up the times.
''' </summary>
''' <remarks></remarks>
Public Class ParserPerformanceTest
    Inherits Test

    Private RunOnce As Boolean = False
    Dim watch As HighResolutionClock

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunOnce)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "ParserPerformanceTest"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)

        watch = New HighResolutionClock()

        MeasuredParse()


        RunOnce = True

    End Sub

    Private Sub MeasuredParse()

        Dim runNumber As Integer
        Dim events As ServerEventList
        ' times(20) declares indices 0 to 20, so runs 1 to 20 map directly to their own index and
        ' slot 0 stays zero.
        Dim times(20) As Long
        Dim total As Long
        Dim reader As XmlReader = Nothing
        For runNumber = 1 To 20 Step 1
            watch.StartWatch()
            reader = GetTestXMLReader("long_answer.xml")
            events = ServerEventParser.ParseRequest(reader)
            ' Each reading covers both opening the reader and parsing, because the watch starts
            ' before GetTestXMLReader; Cleanup runs after the reading and is not timed.
            times(runNumber) = watch.ReadWatch()
            Cleanup()
        Next

        total = 0
        For runNumber = 1 To 20 Step 1
            total = total + times(runNumber)
        Next

    End Sub
End Class
End Namespace
