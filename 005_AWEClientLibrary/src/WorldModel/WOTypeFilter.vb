' Keeps world objects whose type is the given type or a descendant of it.
Namespace WorldModel

    Public Class WOTypeFilter
        Implements WorldObjectFilter

        Private FilterType As Types.WorldObjectType = Nothing

        Public Sub New(ByVal type As Types.WorldObjectType)
            FilterType = type
        End Sub

        Public Function Match(ByVal wo As WorldObject) As Boolean _
            Implements WorldObjectFilter.Match
            ' HasType walks the object's type chain up to the root.
            Return wo.GetItemType.HasType(FilterType)
        End Function

    End Class

End Namespace
