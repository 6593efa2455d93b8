' A predicate that WorldObjectSet.MoveNext uses to skip world objects that don't match.
Namespace WorldModel

    Public Interface WorldObjectFilter
        Function Match(ByVal wo As WorldObject) As Boolean
    End Interface

End Namespace
