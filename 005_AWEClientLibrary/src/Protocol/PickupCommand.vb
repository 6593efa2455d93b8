' Request asking the server to pick up an item, marked as user triggered. The query combines the
' action "pickup", the URL-encoded item id and a position part. The shared ServerCommand helper
' builds that position part from an optional location.
Option Strict On 
Option Explicit On 
Imports AWEClientLibrary.WorldModel
Imports ZalleRex

Namespace Protocol


    Public Class PickupCommand
        Inherits ServerCommand

        Private it As Item
        ''' <summary>
        ''' Stays Nothing when the two-argument constructor is used, in which case
        ''' GetPositionQueryString receives Nothing.
        ''' </summary>
        Private QueryLocation As TemporaryPosition = Nothing

        Sub New(ByVal it As WorldModel.Item, ByVal testfile As String)
            MyBase.New(testfile)
            Me.it = it
        End Sub

        Sub New(ByVal it As WorldModel.Item, ByVal pLocation As TemporaryPosition, ByVal testfile As String)
            MyBase.New(testfile)
            Me.it = it
            Me.QueryLocation = pLocation
        End Sub


        Public Overrides Function GetCommandId() As String
            Return "pickup"
        End Function

        Public Overrides Function GetQueryString() As String
            Return "action=" & URLEncoder.URLEncode(GetCommandId) & "&item_id=" & URLEncoder.URLEncode(it.GetId) & "&" & _
                 ServerCommand.GetPositionQueryString(QueryLocation)
        End Function

        Public Overrides Function IsUserTriggered() As Boolean
            Return True
        End Function
    End Class

End Namespace
