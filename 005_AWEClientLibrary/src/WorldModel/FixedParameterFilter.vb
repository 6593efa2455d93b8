Namespace WorldModel
Public Class FixedParameterFilter
    Implements PlayerActionFilter

    Private Class LightParameter
        Public PT As String
        Public PV As String
    End Class

    Private DemandedParameters As New Collection

    Public Sub DemandThisParameterValue(ByVal ParameterValue As String)
        Dim pPV As New LightParameter

        pPV.PV = ParameterValue
        DemandedParameters.Add(pPV)
    End Sub

    ''' <summary>
    ''' All demanded values must be present. With none demanded, every action matches.
    ''' </summary>
    Public Function Match(ByVal action As WorldModel.PlayerAction) As Boolean Implements WorldModel.PlayerActionFilter.Match
        Dim pPV As LightParameter
        Dim res As Boolean = True

        For Each pPV In DemandedParameters
            res = res And action.HasParameterWithValue(pPV.PV)
        Next
        Return res
    End Function

End Class
End Namespace
