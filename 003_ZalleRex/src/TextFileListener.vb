' A trace listener that writes to a file in the Logs directory, deleting any older file of the
' same name at startup. WriteLine puts a time-stamp line before each message. Every write is
' flushed immediately, and a failed write shows a message box instead of throwing.
Imports System.Diagnostics

Public Class TextFileListener
    Inherits TraceListener
    Private logfile As System.IO.StreamWriter

    Public Shared Sub WriteExcelFriendlyDebugTime(ByVal t As Date)

    End Sub

    Sub New(ByVal fileName As String)
        fileName = LocalDirectoryManager.EnsureDirectory("Logs") & "\" & fileName
        If System.IO.File.Exists(fileName) Then
            System.IO.File.Delete(fileName)
        End If
        logfile = System.IO.File.CreateText(fileName)
    End Sub 'New

    Public Overrides Sub WriteLine(ByVal message As String)
        AppendTextToFile("** [ " & Date.Now.ToString("HH:mm:ss") & " ]")
        AppendTextToFile(message)
    End Sub 'WriteLine

    Public Overrides Sub Write(ByVal message As String)
        AppendTextToFile(message)
    End Sub 'Write

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
        MyBase.Dispose(disposing)
    End Sub 'Dispose

    Public Overrides Sub Close()
        MyBase.Close()
        ' BaseStream is Nothing once the writer has closed, so a second Close, such as one coming
        ' from Dispose, returns here.
        If logfile.BaseStream Is Nothing Then Return ' already closed
        logfile.Flush()
        logfile.Close()
    End Sub 'Close

    Public Overrides Sub Flush()
        MyBase.Flush()
        logfile.Flush()
    End Sub 'Flush

    Private Sub AppendTextToFile(ByVal strData As String)
        Try
            logfile.WriteLine(strData)
            logfile.Flush()
        Catch ex As Exception
            MsgBox("Trace listener failure [file closed]. Tried to append: " & strData)
        End Try
    End Sub
End Class
