Imports System.IO
Imports Xunit
Imports ZalleRex

Public Class ConfigTests

    <Fact>
    Public Sub LoadsAConfigFileChangesAKeyAndWritesItBack()
        ' A fresh random temporary directory keeps this test's config file apart from every other
        ' run.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        ' The file holds comma-separated key,value lines ended by a THEENB marker line, and the
        ' last assertion checks that the marker is still the final line after the rewrite.
        File.WriteAllLines(Path.Combine(dir, "game.cfg"), {"player,demo", "password,secret", "THEENB"})

        Dim conf As Config = Config.GetInstance()
        Assert.True(conf.LoadConfigurationWithPath("game.cfg", dir))
        Assert.Equal("demo", conf.GetConfig(Config.KEY_PLAYER))

        conf.SetConfig(Config.KEY_PLAYER, "alice")
        ' WriteConfiguration is given no path, so the reads below show that it writes back to the
        ' file the earlier load named.
        conf.WriteConfiguration()

        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "game.cfg"))
        Assert.Contains("player,alice", lines)
        Assert.Contains("password,secret", lines)
        Assert.Equal("THEENB", lines(lines.Length - 1))
    End Sub

End Class
