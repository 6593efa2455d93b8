' Holds an ordered list of actions and acts as its own enumerator, optionally skipping actions
' that an attached PlayerActionFilter does not match. GetEnumerator replaces the inner enumerator
' over the action Collection and returns the set itself. Each For Each therefore restarts at the
' first action, and all enumerations of one set use the same cursor. Append and ToString clear the
' filter while they walk every action, then put it back.
Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Encapsulation of a server default object.
    ''' </summary>
    ''' <remarks>
    '''   This is neither a singleton nor an abstract class.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerActionSet
        Implements System.Collections.IEnumerator
        Implements System.Collections.IEnumerable

        Private Actions As Collection
        ''' <summary>
        ''' Created by GetEnumerator. Reset, MoveNext and Current all go through it, so
        ''' GetEnumerator must run first.
        ''' </summary>
        Private EEnum As IEnumerator
        ''' <summary>
        ''' Nothing means every action is enumerated.
        ''' </summary>
        Private Filter As PlayerActionFilter = Nothing

        Public Sub New()
            Actions = New Collection
        End Sub

        Public Sub Add(ByVal action As PlayerAction)
            Actions.Add(action)
        End Sub

        ''' <summary>
        ''' Searches all actions, whatever the filter. The first action with the id wins, and an
        ''' unknown id gives Nothing.
        ''' </summary>
        Public Function GetAction(ByVal actionId As String) As PlayerAction
            Dim ret As PlayerAction = Nothing
            For Each act As PlayerAction In Actions
                If (act.Id = actionId) Then
                    ret = act
                    Exit For
                End If
            Next
            Return ret
        End Function

        Public Sub Append(ByVal other As PlayerActionSet)
            If other Is Nothing = False Then
                ' Without this, only the actions matching the other set's filter would be copied.
                ' The other set's filter is set again afterwards.
                Dim otherFilter As PlayerActionFilter = other.Filter
                other.ClearFilter()
                ' Enumerating other restarts other's cursor. other.Current is the same action as
                ' o.
                For Each o As PlayerAction In other
                    Me.Add(other.Current)
                Next
                other.SetFilter(otherFilter)
            End If
        End Sub

        ''' <summary>
        ''' Counts every stored action, ignoring the filter.
        ''' </summary>
        Public Function UnfilteredCount() As Integer
            Return Actions.Count
        End Function

        ' Very simple filtering mechanism:
        ' WorldObjectFunctionCollection = the functions *and*ed together that you want
        Public Sub SetFilter(ByVal ActionFilter As PlayerActionFilter)
            Filter = ActionFilter
        End Sub

        Public Sub ClearFilter()
            Filter = Nothing
        End Sub

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            EEnum.Reset()
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' With a filter, advances until an action matches or the list ends. For example, with
            ' actions A, B and C where only C matches, the first call stops on C and the next
            ' returns False.
            If Actions.Count > 0 And Filter Is Nothing = False Then
                Dim match As Boolean = False
                MoveNext = True

                Do While Not (match Or Not MoveNext)
                    MoveNext = EEnum.MoveNext
                    If MoveNext Then
                        match = Filter.Match(CType(EEnum.Current, PlayerAction))
                    End If
                Loop
            Else
                MoveNext = EEnum.MoveNext
            End If
        End Function

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return EEnum.Current
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            EEnum = Actions.GetEnumerator
            ' Returning Me keeps all enumeration state on the set itself.
            Return Me
        End Function

        Public Overrides Function ToString() As String
            Dim res As String = "--- ActionSet ---" + vbCrLf
            ' The filter is cleared so every action is listed, and it is set again afterwards.
            Dim savedFilter As PlayerActionFilter = Filter
            Me.ClearFilter()
            For Each action As PlayerAction In Me
                res += action.ToString + vbCrLf
            Next
            Me.SetFilter(savedFilter)
            Return res
        End Function

    End Class
End Namespace
