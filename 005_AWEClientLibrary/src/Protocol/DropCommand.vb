' Queued command that drops an inventory item, with a count for counted items.
Imports AWEClientLibrary.WorldModel

Namespace Protocol
Public Class DropCommand
    Inherits ServerCommand

    Private it As Item
    Private howmany As Integer

    ''' <summary>
    ''' No count is given here, so howmany stays 0; that value is sent only if the item reports
    ''' IsCounted.
    ''' </summary>
    Public Sub New(ByVal it As Item, ByVal testfile As String)
        MyBase.New(testfile)
        Me.it = it
    End Sub

    Public Sub New(ByVal it As Item, ByVal howmany As Integer, ByVal testfile As String)
        MyBase.New(testfile)
        Me.it = it
        Me.howmany = howmany
    End Sub

    Public Overrides Function GetCommandId() As String
        Return "drop"
    End Function

    Public Overrides Function GetQueryString() As String
        Dim qs As String = "action=" & URLEncoder.URLEncode(GetCommandId()) & "&item_id=" & URLEncoder.URLEncode(it.GetId())
        ' The item is checked again when the query is built, so the count field follows IsCounted
        ' at send time.
        If it.IsCounted Then
            qs += ("&count=" & URLEncoder.URLEncode(howmany.ToString))
        End If
        Return qs
    End Function

    Public Overrides Function IsUserTriggered() As Boolean
        Return True
    End Function
End Class
End Namespace
