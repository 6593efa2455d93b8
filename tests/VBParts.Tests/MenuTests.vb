Imports Xunit
Imports QuasaTix.ContextMenus
Imports QuasaTix.Menus

Public Class MenuTests

    <Fact>
    Public Sub AKeyedMenuTreeFindsItsChildrenByKeyAndRaisesClicks()
        ' The root is flagged IsRoot and has no key, while each child gets a string key for
        ' lookup.
        Dim root As MenuNode = New KeyedMenuItem() With {.IsRoot = True, .Text = "Menu"}
        Dim game As MenuNode = New KeyedMenuItem() With {.Key = "game", .Text = "Game"}
        Dim quit As New KeyedMenuItem() With {.Key = "quit", .Text = "Quit"}
        root.AddChild(game)
        root.AddChild(New KeyedMenuItem() With {.Key = "help", .Text = "Help"})
        game.AddChild(quit)

        Assert.Same(game, root.GetChildByKey("game"))
        Assert.Equal("Help", root.GetChildByKey("help").Text)
        Assert.Same(quit, root.GetChildByKey("game").GetChildByKey("quit"))
        ' GetChildByKey searches only direct children: quit sits under game, so the root does not
        ' find it.
        Assert.Null(root.GetChildByKey("quit"))

        Dim clicks As Integer = 0
        ' The handler is attached through the lookup result, and clicking quit directly reaches
        ' it, which shows both are the same object.
        game.GetChildByKey("quit").AddClickEventHandler(Sub(sender, e) clicks += 1)
        quit.PerformClick()
        Assert.Equal(1, clicks)

        game.Enabled = False
        ' Enabled set through the node shows on the underlying Windows Forms MenuItem.
        Assert.False(CType(game, System.Windows.Forms.MenuItem).Enabled)

        root.DeleteChildren()
        ' After DeleteChildren a former child's key no longer resolves.
        Assert.Null(root.GetChildByKey("game"))
    End Sub

End Class
