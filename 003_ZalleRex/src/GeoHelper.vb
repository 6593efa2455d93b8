' Compares positions by the text of their latitude and longitude, so two count as equal when they
' print the same; Nothing on either side gives False.
Imports GeoFramework


Public Class GeoHelper
    Public Shared Function ValueEquals(ByVal a As Position, ByVal b As Position) As Boolean
        Dim result As Boolean = False

        If (Not a Is Nothing) And (Not b Is Nothing) Then
            result = a.Latitude.ToString.Equals(b.Latitude.ToString) AndAlso _
                     a.Longitude.ToString.Equals(b.Longitude.ToString)
        End If

        Return result
    End Function
End Class
