' IComparer that orders world objects by GetNiceName without regard to case. The order is
' ascending, or descending when the comparer is constructed with True.
Imports System.Collections

Namespace WorldModel
    Public Class WONameComparer
        Implements IComparer

        Private reverseOrder As Boolean

        Public Sub New(ByVal reverse As Boolean)
            reverseOrder = reverse
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim obj1 As WorldObject = Nothing
            Dim obj2 As WorldObject = Nothing

            Try
                ' Descending order comes from swapping the operands rather than negating the
                ' result; e.g. "apple" against "Birch" is negative ascending and positive
                ' reversed.
                If Not reverseOrder Then
                    obj1 = CType(x, WorldObject)
                    obj2 = CType(y, WorldObject)
                Else
                    obj1 = CType(y, WorldObject)
                    obj2 = CType(x, WorldObject)
                End If
            Catch ex As InvalidCastException
            End Try

            Dim comp As CaseInsensitiveComparer = New CaseInsensitiveComparer
            Return comp.Compare(obj1.GetNiceName(), obj2.GetNiceName())
        End Function
    End Class
End Namespace
