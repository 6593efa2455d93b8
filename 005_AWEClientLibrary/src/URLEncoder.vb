Imports System.Text

Public Class URLEncoder

    ' for some reason, the BCL's System.Web.HTTPUtility class isn't available in compact framework

    ' NOTE: THIS IS NOT TO BE USED TO ENCODE PARAMETERS OF QUERY STRINGS. THAT WOULD BREAK THE TEGRITY
    ' OF THE QUERY STRING. USE THIS TO ENCODE THE __VALUES__ OF PARAMETERS ONLY

    Public Shared Function URLEncode(ByVal s As String) As String
        If s Is Nothing Then

            Return Nothing

        End If

        Dim sb As StringBuilder = New StringBuilder

        Dim i As Integer = 0
        ' The loop ends when s(i) runs past the end and throws, and the catch exits. Empty input
        ' gives an empty string.
        Do
            Try

                Dim n As Integer = Convert.ToInt32(s(i))
                ' Only ASCII letters and digits pass through; everything else becomes %XX. Space
                ' (32) gives "%20" and tab (9) gives "%09".
                If (n >= 48 AndAlso n <= 57) OrElse _
                       (n >= 65 AndAlso n <= 90) OrElse _
                       (n >= 97 AndAlso n <= 122) Then
                    sb.Append(ChrW(n))
                ElseIf n > 255 Then
                    ' Code points above 255 are sent as their UTF-8 bytes, each as %XX; a surrogate
                    ' pair is one code point.
                    Dim len As Integer = If(Char.IsSurrogatePair(s, i), 2, 1)
                    For Each b As Byte In Encoding.UTF8.GetBytes(s.Substring(i, len))
                        sb.Append("%" & b.ToString("X2"))
                    Next
                    i += len - 1
                Else
                    sb.Append("%")
                    ' Pads values up to 15 to two hex digits.
                    If n <= 15 Then
                        sb.Append("0")
                    End If
                    sb.Append(n.ToString("X"))
                End If
                i += 1
            Catch ex As Exception
                Exit Do
            End Try
        Loop

        Return sb.ToString()
    End Function

End Class
