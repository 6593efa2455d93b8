Imports System.Diagnostics
Imports System.IO
Imports Xunit
Imports ZalleRex

Public Class TextFileListenerTests

    <Fact>
    Public Sub TraceLinesGoFlushedIntoAFreshLogFile()
        ' A random name keeps this log apart from the others in the shared Logs directory.
        Dim name As String = Path.GetRandomFileName() & ".log"
        Dim logPath As String = Path.Combine(LocalDirectoryManager.EnsureDirectory("Logs"), name)
        ' This text already exists, and the three-line count below shows the listener replaced it
        ' rather than appending to it.
        File.WriteAllText(logPath, "an earlier log")

        Dim listener As New TextFileListener(name)
        Trace.Listeners.Add(listener)
        Try
            ' WriteLine and Write each produce a whole line, and a timestamp header line comes
            ' before them.
            Trace.WriteLine("parser took 12 ms")
            Trace.Write("done")

            ' Read while the listener still holds the file open: every line is already flushed.
            Dim lines As New List(Of String)
            ' FileShare.ReadWrite lets this reader open a file the listener still has open for
            ' writing.
            Using reader As New StreamReader(New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                While Not reader.EndOfStream
                    lines.Add(reader.ReadLine())
                End While
            End Using
            Assert.Equal(3, lines.Count)
            ' The first line is two stars followed by a bracketed time of three two-digit fields.
            Assert.Matches("^\*\* \[ \d\d:\d\d:\d\d \]$", lines(0))
            Assert.Equal({"parser took 12 ms", "done"}, lines.Skip(1))
        Finally
            ' The listener is removed before Dispose, so no later Trace output reaches a disposed
            ' writer.
            Trace.Listeners.Remove(listener)
            listener.Dispose()
            File.Delete(logPath)
        End Try
    End Sub

End Class
