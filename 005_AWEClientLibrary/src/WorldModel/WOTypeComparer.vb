Namespace WorldModel

    ''' <summary> Enables the sorting of two WorldObjects by comparing their TypeStrings </summary>
    Public Class WOTypeComparer
        Implements IComparer

        ''' <summary>
        ''' When set, the arguments are swapped, which turns ascending order into descending order.
        ''' </summary>
        Private reverseOrder As Boolean

        ''' <summary> Creates a new sorter for WOTypes </summary>
        ''' <param name="reverse"> Indicates if the type sorting should be reversed (i.e. true for descending sorting) </param>
        Public Sub New(ByVal reverse As Boolean)
            reverseOrder = reverse
        End Sub

        ''' <summary> Compares two WorldObjects </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            Dim wo1 As WorldObject = Nothing
            Dim wo2 As WorldObject = Nothing

            Try
                If Not reverseOrder Then
                    wo1 = DirectCast(x, WorldObject)
                    wo2 = DirectCast(y, WorldObject)
                Else
                    wo1 = DirectCast(y, WorldObject)
                    wo2 = DirectCast(x, WorldObject)
                End If
            Catch e As InvalidCastException
                Exit Try
            End Try
            Dim comparer As New CaseInsensitiveComparer
            ' Compares full type paths case-insensitively. A parent type sorts before its
            ' subtypes, and subtypes of one parent stay together: "root/a/" comes before
            ' "root/a/b/", which comes before "root/c/".
            Return comparer.Compare(wo1.GetItemType().TypeAncestryToString, wo2.GetItemType.TypeAncestryToString)

        End Function 'IComparer.Compare

    End Class

End Namespace
