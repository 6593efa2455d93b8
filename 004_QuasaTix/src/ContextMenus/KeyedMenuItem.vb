' Wraps a Windows Forms MenuItem so it can be used through the Menus.MenuNode interface. Each item
' carries a string key, a caller-owned data object and a root flag. AddChild appends children, and
' GetChildByKey finds one again by key among direct children only. Text and Enabled forward to the
' base MenuItem, and ShowAlternativeText and ShowNormalText swap the caption temporarily.
Imports System.Windows.Forms

Namespace ContextMenus
'KeyedMenuItem is inherited from MenuItem but contains a
'ItemKey member variable that is used to
'keep track of certain menu items for easy reference.
'the root member variable is also used to checking the levels
'in the menu.

Public Class KeyedMenuItem
    Inherits MenuItem
    Implements Menus.MenuNode

    ''' <summary>
    ''' GetItemByKey matches on this key, but nothing enforces uniqueness, so with duplicate keys
    ''' the earliest child in the collection wins.
    ''' </summary>
    Private ItemKey As String

    Private FreeData As Object

    Private root As Boolean

    Public Property Key() As String Implements Menus.MenuNode.Key
        Get
            Return ItemKey
        End Get
        Set(ByVal Value As String)
            ItemKey = Value
        End Set
    End Property

    Public Property Data() As Object
        Get
            Return FreeData
        End Get
        Set(ByVal value As Object)
            FreeData = value
        End Set
    End Property

    Public Property IsRoot() As Boolean Implements Menus.MenuNode.IsRoot
        Get
            Return root
        End Get
        Set(ByVal Value As Boolean)
            root = Value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean Implements Menus.MenuNode.Enabled
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption saved by ShowAlternativeText; it stays empty while the normal caption is showing.
    ''' </summary>
    Dim SaveText As String = ""
    Public Sub ShowAlternativeText(ByVal alterText As String)
        ' Only the first call saves, so on an item reading "Open", ShowAlternativeText("Wait")
        ' then ShowAlternativeText("Busy") still keeps "Open" for ShowNormalText to restore.
        If SaveText = "" Then SaveText = MyBase.Text
        MyBase.Text = alterText
    End Sub

    Public Sub ShowNormalText()
        If SaveText <> "" Then MyBase.Text = SaveText
        SaveText = ""
    End Sub

    Public Function GetChildByKey(ByVal key As String) As Menus.MenuNode Implements Menus.MenuNode.GetChildByKey
        Return GetItemByKey(MyBase.MenuItems, key)
    End Function

    Public Sub DeleteChildren() Implements Menus.MenuNode.DeleteChildren
        MenuItems.Clear()
    End Sub

    Public Sub AddChild(ByVal child As Menus.MenuNode) Implements Menus.MenuNode.AddChild
        Try
            ' Any MenuNode that is not a KeyedMenuItem fails this cast, and the catch below leaves
            ' that child unadded.
            Dim menuitem As MenuItem = CType(child, KeyedMenuItem)
            MyBase.MenuItems.Add(menuitem)
        Catch e As InvalidCastException
            'couldn't cast, apparently you're not using correct child items
        End Try
    End Sub

    Public Shadows Property Text() As String Implements Menus.MenuNode.Text
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
        End Set
    End Property


    Public Sub AddClickEventHandler(ByVal handler As System.EventHandler) Implements Menus.MenuNode.AddClickEventHandler
        AddHandler Me.Click, handler
    End Sub

    'GetItemByKey searches the given menu items
    'until key is found.

    Private Shared Function GetItemByKey(ByVal ItemCollection As Menu.MenuItemCollection, ByVal key As String) As KeyedMenuItem
        Dim ReturnItem As KeyedMenuItem = Nothing
        Dim item As KeyedMenuItem
        ' Each entry is cast to KeyedMenuItem as it is visited; only direct children are searched,
        ' and Nothing comes back when no key matches.
        For Each item In ItemCollection
            If item.Key = key Then
                ReturnItem = item
                Exit For
            End If
        Next item
        Return ReturnItem
    End Function
End Class
End Namespace
