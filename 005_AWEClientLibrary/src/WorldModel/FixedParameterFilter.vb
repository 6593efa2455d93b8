Namespace WorldModel
''' <summary>
''' Decides whether a player action carries every parameter value registered through
''' DemandThisParameterValue, so values must be demanded before Match is called.
''' </summary>
Public Class FixedParameterFilter
    Implements PlayerActionFilter

    Private Class LightParameter
        Public ParamType As String
        Public ParamValue As String
    End Class

    Private DemandedParameters As New Collection

    Public Sub DemandThisParameterValue(ByVal ParameterValue As String)
        Dim demanded As New LightParameter

        ' Only the value is stored; ParamType stays unset, so the parameter's type plays no part
        ' in matching.
        demanded.ParamValue = ParameterValue
        DemandedParameters.Add(demanded)
    End Sub

    ''' <summary>
    ''' All demanded values must be present. With none demanded, every action matches.
    ''' </summary>
    Public Function Match(ByVal action As WorldModel.PlayerAction) As Boolean Implements WorldModel.PlayerActionFilter.Match
        Dim demanded As LightParameter
        Dim res As Boolean = True

        For Each demanded In DemandedParameters
            ' And does not short-circuit, so HasParameterWithValue runs for every demanded value
            ' even after a miss.
            res = res And action.HasParameterWithValue(demanded.ParamValue)
        Next
        Return res
    End Function

End Class
End Namespace
