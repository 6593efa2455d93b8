' Contract for a keyed menu tree node: text, enabled state, root flag, children found by key, and
' click handlers.
Namespace Menus
	Public Interface MenuNode
		Property Key As String
		Property IsRoot As Boolean
		Property Text As String
		Property Enabled As Boolean
		Sub AddChild(ByVal child As MenuNode)
		Sub DeleteChildren()
		Function GetChildByKey(key As String) As MenuNode

		Sub AddClickEventHandler(ByVal handler As System.EventHandler)
	End Interface
End Namespace
