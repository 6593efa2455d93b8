' Filters player actions by how many of their parameters are still unset. Match accepts an action
' with no parameters, with none unset, or with exactly one unset parameter whose type the filter's
' type covers. It rejects actions with more than two parameters or with two unset ones.
Option Strict On 
Option Explicit On 
Imports AWEClientLibrary.Types

Namespace WorldModel

    ''' <summary>
    ''' If an action has only one parameter and this parameter is 
    ''' either unset or a this-parameter, true is returned.
    ''' </summary>
    Public Class NoOrThisParameterFilter
        Implements PlayerActionFilter

        Dim filterType As Types.WorldObjectType

        Sub New(ByVal filterType As WorldObjectType)
            Me.filterType = filterType
        End Sub

        Public Function Match(ByVal action As PlayerAction) As Boolean Implements PlayerActionFilter.Match
            If action.Parameters Is Nothing Then Return True
            If action.Parameters.Count = 0 Then Return True
            If action.Parameters.Count > 2 Then Return False

            Dim res As Boolean = True
            Dim param, lastParam As PlayerActionParameter
            lastParam = Nothing
            param = Nothing

            Dim setCount As Integer = 0
            Dim unsetCount As Integer = 0
            For Each param In action.Parameters
                ' A Nothing value also counts as unset, because VB's string comparison treats
                ' Nothing as equal to "".
                If param.ParamValue = "" Then
                    unsetCount += 1
                    lastParam = param
                Else
                    setCount += 1
                End If
            Next

            If unsetCount = 0 Then
                res = True
            ElseIf unsetCount > 1 Then
                res = False
            Else
                ' Example: parameters with values "sword" and "" pass only if filterType.HasType
                ' accepts the type of the empty one.
                If filterType.HasType(lastParam.ParamType) Then
                    res = True
                Else
                    res = False
                End If
            End If

            Return res
        End Function
    End Class

End Namespace
