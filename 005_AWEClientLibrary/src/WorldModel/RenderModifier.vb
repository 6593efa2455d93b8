Namespace WorldModel

    ''' <summary>
    ''' Enum defining several modes for dealing with the
    '''   rendering of a WorldObject on the map
    ''' </summary>
    Public Enum RenderModifier
        ''' <summary>
        ''' Values are implicit and start at 0. Inserting a member shifts the numbers of the members
        ''' after it.
        ''' </summary>
        TEST
        SUBSCRIBED
        RATING1
        RATING2
        RATING3
        RATING4
        RATING5
    End Enum

End Namespace
