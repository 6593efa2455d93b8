' IComparer that orders world objects by their distance in meters from a fixed base position,
' nearest first.
Imports System.Collections

Namespace WorldModel
    Public Class WODistanceComparer
        Implements IComparer

        Private basePosition As ZalleRex.TemporaryPosition

        Public Sub New(ByVal base As ZalleRex.TemporaryPosition)
            Me.basePosition = base
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim obj1 As WorldObject = Nothing
            Dim obj2 As WorldObject = Nothing

            Try
                obj1 = CType(x, WorldObject)
                obj2 = CType(y, WorldObject)
            Catch ex As InvalidCastException
            End Try

            Dim dist1 As Double = obj1.GetPosition().DistanceTo(basePosition).ToMeters().Value
            Dim dist2 As Double = obj2.GetPosition().DistanceTo(basePosition).ToMeters().Value
            ' The result is -1 when x is nearer, 0 for equal distances and 1 otherwise; e.g. x at
            ' 10 m and y at 25 m gives -1.
            Dim result As Integer = 1

            If dist1 < dist2 Then
                result = -1
            ElseIf dist1 = dist2 Then
                result = 0
            End If
            Return result
        End Function
    End Class
End Namespace
