' A predicate that decides whether a PlayerAction passes a filter.
Namespace WorldModel

    Public Interface PlayerActionFilter
        Function Match(ByVal action As PlayerAction) As Boolean
    End Interface

End Namespace
