' Resolves folders beside the running assembly and trims cache folders by size.
' InstallationDirectory is the folder of the executing assembly's code base, and EnsureDirectory
' joins a subfolder name to it and creates the folder if it is absent. LimitCacheDirectory uses
' FileListSize to find how far a folder is over its limit, then deletes the oldest eligible files.
Imports System.IO
Imports System
Imports System.Collections.Generic
Imports System.Reflection

Public Class LocalDirectoryManager

    Public Shared InstallationDirectory As String = Path.GetDirectoryName(New Uri([Assembly].GetExecutingAssembly().GetName().CodeBase()).LocalPath)

    ''' <summary>
    ''' Creation errors are swallowed, so the returned path may not exist.
    ''' </summary>
    Public Shared Function EnsureDirectory(ByVal localSubdirectory As String) As String
        Dim dirPath As String = InstallationDirectory & "\" & localSubdirectory
        If Not Directory.Exists(dirPath) Then
            Try
                Directory.CreateDirectory(dirPath)
            Catch ex As Exception
            End Try
        End If
        Return dirPath
    End Function

    ' Deletes old files until the directory fits into the byte limit
    Public Shared Sub LimitCacheDirectory(ByVal localSubdirectory As String, ByVal byteLimit As Integer, ByVal onlyIfOlder As DateTime, ByVal dontDelete As LinkedList(Of String))

        ' The argument is used as a path by itself, not joined to InstallationDirectory as in
        ' EnsureDirectory.
        Dim SubDir As New DirectoryInfo(localSubdirectory)
        Dim Files As System.IO.FileInfo() = SubDir.GetFiles()
        Array.Sort(Files, Function(a, b) a.LastWriteTime.CompareTo(b.LastWriteTime))
        Dim SizeBytes As Long = FileListSize(Files)

        ' Example: 1,500,000 bytes on disk with a 1,000,000 limit leaves 500,000 to free; at or
        ' under the limit this is zero or negative and nothing is deleted.
        Dim BytesToFree As Long = SizeBytes - byteLimit

        Dim DeletedBytes As Long = 0,obsoleteFile As FileInfo
        Dim fileEnumerator As IEnumerator = Files.GetEnumerator()

        ' Files are taken oldest first. The loop stops once enough bytes are
        ' freed or the list ends.
        While fileEnumerator.MoveNext() And DeletedBytes < BytesToFree
            obsoleteFile = CType(fileEnumerator.Current, FileInfo)
            ' Files newer than onlyIfOlder, or whose name (not full path) is in dontDelete, are
            ' passed over and count nothing toward the freed bytes; a failed delete counts nothing
            ' either.
            If (obsoleteFile.LastWriteTime < onlyIfOlder) AndAlso Not dontDelete.Contains(obsoleteFile.Name) Then
                Dim thisFileLength As Long = obsoleteFile.Length

                Try
                    obsoleteFile.Delete()
                    DeletedBytes += thisFileLength
                Catch ex As Exception
                End Try
            End If
        End While
    End Sub

    Public Shared Function FileListSize(ByVal files As FileInfo()) As Long
        Dim size As Long = 0

        ' Nothing gives a size of 0.
        If files IsNot Nothing Then
            Dim listedFile As FileInfo

            For Each listedFile In files
                size += listedFile.Length
            Next
        End If

        Return size
    End Function
End Class
