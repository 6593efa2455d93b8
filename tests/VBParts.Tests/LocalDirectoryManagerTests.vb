Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZalleRex

Public Class LocalDirectoryManagerTests

    <Fact>
    Public Sub LimitCacheDirectoryDeletesTheOldestFilesUntilTheDirectoryFits()
        Dim dir As String = LocalDirectoryManager.EnsureDirectory("Cache_" & Path.GetRandomFileName())
        ' Name, size in bytes, age in hours: names run against age, so name order is not age order.
        Dim files = {Tuple.Create("keep.dat", 300, 6), Tuple.Create("e.dat", 100, 5), Tuple.Create("d.dat", 200, 4),
                     Tuple.Create("c.dat", 400, 3), Tuple.Create("b.dat", 250, 2), Tuple.Create("a.dat", 500, 1)}
        For Each f In files
            Dim filePath As String = Path.Combine(dir, f.Item1)
            File.WriteAllBytes(filePath, New Byte(f.Item2 - 1) {})
            File.SetLastWriteTime(filePath, Date.Now.AddHours(-f.Item3))
        Next

        Try
            ' 1750 bytes against 1100: e, d and c (700 bytes) go; keep.dat is the oldest but must stay.
            LocalDirectoryManager.LimitCacheDirectory(dir, 1100, Date.Now, New LinkedList(Of String)({"keep.dat"}))

            Dim left As FileInfo() = New DirectoryInfo(dir).GetFiles()
            Assert.Equal({"a.dat", "b.dat", "keep.dat"}, left.Select(Function(f) f.Name).OrderBy(Function(n) n))
            Assert.Equal(1050L, LocalDirectoryManager.FileListSize(left))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
