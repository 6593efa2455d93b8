Imports ZalleRex

Namespace WorldModel

    ''' <summary>
    ''' This interface provides all the necessary information
    '''  for a map to display a locatable world-object like
    '''  an ItemPile or Project.
    ''' </summary>
    Public Interface ILocatable

        ' expects LatLong coordinates
        Function GetPosition() As TemporaryPosition
        ' returns a caption for the locatable
        Function GetNiceName() As String
        ' returns image based on overlay
        Function GetImageId() As String
        ' returns a detailed description of the locatable
        Function GetDescription() As String
        ''' <summary>
        ''' The id of the shown object.
        ''' </summary>
        Function GetId() As String

        ' Used for selecting image tiles and sizes
        Enum LocatableType
            ''' <summary>
            ''' Values are implicit and start at 0. Inserting a member shifts the numbers of all
            ''' members after it.
            ''' </summary>
            WorldObject
            Airnote
            QuestMessage
            Message
            News
        End Enum
        ''' <summary>
        ''' Tells a map which kind of locatable this is, so it can pick tiles and sizes.
        ''' </summary>
        Function GetTypeInfo() As LocatableType

    End Interface


End Namespace
