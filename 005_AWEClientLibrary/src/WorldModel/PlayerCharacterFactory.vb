' Builds the player's character model from the character element. Id, type, race, position, name,
' attribute block, life and mana are read while the reader is on the start tag. It then steps into
' the children for the image and finally past the end tag. The type id is mapped through the type
' system, and the result pairs the Character with its attributes, life and mana.
Imports System.Xml

Namespace WorldModel
Public Class PlayerCharacterFactory


    Public Shared Function condCreatePlayerCharacter(ByRef pPreparedReader As XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As PlayerCharacterModel
        ' Variables
        Dim ID As String = pPreparedReader.GetAttribute(sep.attr_id)
        Dim name, img As String
        Dim life, mana As Integer
        Dim typeId As String
        Dim attributes As PlayerAttributeMaster
        Dim pos As ZalleRex.TemporaryPosition
        Dim race As String
        Dim imgId As ZalleRex.TypedMediaId
        Dim chara As Character
        Dim [type] As Types.WorldObjectType

        ' Parse character element =>
        typeId = pPreparedReader.GetAttribute(sep.attr_type)
        race = pPreparedReader.GetAttribute(sep.attr_race)

        ' A bad or missing position gives a fallback position, not Nothing.
        pos = Protocol.PositionParser.parsePosition(pPreparedReader, sep)

        name = pPreparedReader.GetAttribute(sep.attr_name)

        Dim attributeFactory As New PlayerAttributeMasterFactory()
        attributes = attributeFactory.readAttributeBlock(pPreparedReader)

        ' Both values start at 0, and one Try covers both parses. A bad life therefore leaves mana
        ' at 0 as well, while a valid life with a missing mana keeps the life: "40" with no mana
        ' gives 40 and 0.
        life = 0
        mana = 0
        Try
            life = Integer.Parse(pPreparedReader.GetAttribute(sep.attr_life))
            mana = Integer.Parse(pPreparedReader.GetAttribute(sep.attr_mana))
        Catch ex As Exception

        End Try
        [type] = Types.TypeSystem.GetWOType(typeId)


        ' Every attribute has to be read before this point, because Read leaves the start tag for
        ' its first child.
        pPreparedReader.Read()
        pPreparedReader.MoveToContent()

        imgId = Protocol.MediaParser.condCreateImageFromXML(pPreparedReader, sep)
        img = imgId.MediaId

        ' When the reader stands on the character end tag, which has the same local name, it is
        ' stepped past so the caller sees the next sibling.
        If (pPreparedReader.LocalName Is sep.element_character) Then
            pPreparedReader.Read()
            pPreparedReader.MoveToContent()
        End If

        ' The third argument is always 0.0, and every player character gets the same fixed
        ' description text.
        chara = New Character(ID, name, 0.0, [type], race, pos, "This is you. You will have to live with it.", img, Nothing)
        Return New PlayerCharacterModel(chara, attributes, life, mana)
    End Function


End Class
End Namespace
