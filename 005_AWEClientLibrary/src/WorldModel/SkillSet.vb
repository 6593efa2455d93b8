' Keeps skills keyed by their Id together with the actions they bring, and enumerates them through
' an optional filter. The set is its own enumerator: GetEnumerator restarts a shared inner
' enumerator and returns the set itself. It must therefore be called before Reset, MoveNext or
' Current, and only one enumeration of a set can run at a time.
Namespace WorldModel
Public Class SkillSet
    Implements IEnumerable, IEnumerator

    Private Skills As New Microsoft.VisualBasic.Collection
    Private EEnum As System.Collections.IEnumerator
    Private Filter As SkillFilter
    Private Actions As New PlayerActionSet

    ' Adds a new skill to the set of skill. New actions
    ' related to that skill and to that particular player
    ' are appended to the active set of player actions.
    Public Sub Add(ByVal skill As Skill)
        ' A second skill with the same Id makes Collection.Add throw before its action is added,
        ' so the two lists stay in step.
        Me.Skills.Add(skill, skill.Id)
        If Not skill.Action Is Nothing Then
            Me.Actions.Add(skill.Action)
        End If
    End Sub

    Public Function GetSkill(ByVal skillId As String) As Skill
        ' For an unknown id the VB Collection throws ArgumentException instead of returning
        ' Nothing.
        Return CType(Me.Skills(skillId), Skill)
    End Function

    Public Sub SetFilter(ByVal filter As SkillFilter)
        Me.Filter = filter
    End Sub

    Public Sub ClearFilter()
        Me.Filter = Nothing
    End Sub

#Region " IEnumerable and IEnumerator implementation "
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        EEnum.Reset()
    End Sub

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Dim hasNext As Boolean = True

        ' With a filter, skills that don't match are passed over. If only B of skills A and B
        ' matches, the first MoveNext skips A and returns True on B, and the next returns False.
        ' An empty set takes the plain branch and returns False.
        If Me.Skills.Count > 0 And Not Me.Filter Is Nothing Then
            Dim matched As Boolean = False
            Do
                hasNext = EEnum.MoveNext()

                If hasNext Then
                    matched = Me.Filter.Match(CType(EEnum.Current, Skill))
                End If
            Loop Until matched = True Or hasNext = False
        Else
            hasNext = EEnum.MoveNext()
        End If

        Return hasNext
    End Function

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return EEnum.Current
        End Get
    End Property

    ''' <summary>
    ''' Counts every skill and ignores the filter.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return Skills.Count
        End Get
    End Property

    Public ReadOnly Property SkillActions() As PlayerActionSet
        Get
            Return Actions
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Important!
        Me.EEnum = Me.Skills.GetEnumerator()

        Return Me
    End Function
#End Region

    Public Overrides Function ToString() As String
        Dim text As String
        text = "=== Skill Set ===" & Chr(&HD) & Chr(&HA)
        Dim skill As Skill
        ' For Each goes through GetEnumerator, so an active filter limits this listing, and any
        ' enumeration already in progress starts over.
        For Each skill In Me
            text = text & skill.ToString() & Chr(&HD) & Chr(&HA)
        Next skill

        text = text & "=== End Skill Set ==="
        Return text
    End Function
End Class
End Namespace
