' Builds Item and Character world objects from the server's XML. condCreateWorldObject reads the
' attributes of the current character or item element, steps into its children and reads
' description, image and action set in that order, then chooses the subclass. Other elements yield
' Nothing with the reader unmoved. The remaining helpers parse slot lists, descriptions and render
' modifier lists for it and for other parsers such as SkillSetFactory.
Imports System.Xml
Imports AWEClientLibrary.WorldModel
Imports AWEClientLibrary.Protocol
Imports ZalleRex

Public Class WorldObjectFactory
    Public Shared Function condCreateWorldObject(ByRef pPreparedTextReader As XmlReader, ByVal sep As ServerEventParserSettings) _
    As WorldModel.WorldObject

        Dim id As String
        Dim type As Types.WorldObjectType
        Dim position As ZalleRex.TemporaryPosition

        Dim name As String

        Dim description As String
        Dim mediaInfo As TypedMediaId
        Dim mediaId As String = ""
        Dim hp As Double
        Dim race As String ' should be parsed as well
        Dim strHp, strCount As String

        Dim renderModifiers As LinkedList(Of RenderModifier)

        Dim result As WorldModel.WorldObject = Nothing
        Dim isCharacter As Boolean
        Dim isItem As Boolean

        ' begin parsing
        Dim localName As Object = pPreparedTextReader.LocalName
        ' Is compares references, so these tests rely on sep's element names being the same
        ' instances the reader returns for those names.
        isCharacter = localName Is sep.element_character
        isItem = localName Is sep.element_item

        If (isCharacter Or isItem) Then
            Dim itemcount As Integer
            Dim slot As WorldModel.InventoryModel.WearableSlots
            Dim slots As String
            ' this is a world object, parse all relevant information
            id = pPreparedTextReader.GetAttribute(sep.attr_id)
            ' The type id must be one declared by TypeSystem.InitializeTypeSystem, such as
            ' "WEAPON", so that call has to come first.
            type = Types.TypeSystem.GetWOType(pPreparedTextReader.GetAttribute(sep.attr_type))
            position = PositionParser.parsePosition(pPreparedTextReader, sep)
            name = pPreparedTextReader.GetAttribute(sep.attr_name)

            If isItem Then
                slot = InventoryModel.ParseWearableSlot(pPreparedTextReader.GetAttribute(sep.attr_slot))
                slots = pPreparedTextReader.GetAttribute(sep.attr_slots)
                strCount = pPreparedTextReader.GetAttribute(sep.attr_count)

                ' A missing or empty count means NOT_COUNTED; an unparseable count is swallowed
                ' and leaves itemcount at its default of 0.
                If Not strCount = "" Then
                    Try
                        itemcount = Integer.Parse(strCount)
                    Catch ex As Exception
                    End Try
                Else
                    itemcount = Item.NOT_COUNTED
                End If

                renderModifiers = parseRenderModifiers(pPreparedTextReader.GetAttribute(sep.attr_render))
            Else
                race = pPreparedTextReader.GetAttribute(sep.attr_race)

                strHp = pPreparedTextReader.GetAttribute(sep.attr_health)
                If strHp <> "" Then
                    Try
                        ' Only a decimal point is allowed, so a signed or grouped value throws and
                        ' gives 0; a missing attribute also leaves hp at 0.
                        hp = Double.Parse(strHp, Globalization.NumberStyles.AllowDecimalPoint, ServerCommand.FormatCulture)
                    Catch ex As Exception
                        hp = 0
                    End Try
                End If
            End If

            ' Leaves the start element. The child readers below must run in this order, because
            ' each expects the reader to be on its own element.
            pPreparedTextReader.Read() ' move to the next element
            pPreparedTextReader.MoveToContent()
            ' parse an empty or non-empty description element
            description = condReadDescription(pPreparedTextReader, sep)

            ' parse an empty or non-empty image element
            mediaInfo = MediaParser.condCreateImageFromXML(pPreparedTextReader, sep)
            mediaId = mediaInfo.MediaId

            ' we are done parsing, let's attempt to instantiate an object.
            Dim defaultAction As WorldModel.PlayerActionParameter
            Dim actions As WorldModel.PlayerActionSet

            ' Default parameter handed to condCreateActionSet, carrying the root type and this
            ' object's id.
            defaultAction = New WorldModel.PlayerActionParameter("0", Types.TypeSystem.GetWOType(), 50, WorldModel.PlayerActionParameter.SetRestriction.Everywhere, id)
            actions = PlayerActionFactory.condCreateActionSet(pPreparedTextReader, sep, defaultAction)

            ' creating the object will still not generate any actions, so will just keep it in store
            If isItem Then
                result = New Item(position, "(item specific message parsing not implemented)", id, name, type, description, mediaId, actions, itemcount, slot, renderModifiers)
                ' Only items read slots; a missing attribute is Nothing, which equals "" in VB, so
                ' no slot list is parsed.
                If slots <> "" Then
                    parseSlotList(slots, result)
                End If
            Else
                result = New WorldModel.Character(id, name, hp, type, race, position, description, mediaId, actions)
            End If

        End If
        Return result
    End Function

    Public Shared Sub parseSlotList(ByVal slotList As String, ByVal it As Item)
        Dim wearSlot As InventoryModel.WearableSlots
        ' Each comma-separated entry is parsed and allowed on the item. Entries are not trimmed,
        ' so spaces after commas reach ParseWearableSlot.
        Dim slotarray() As String = slotList.Split(","c)
        Dim i As Integer
        For i = 0 To slotarray.Length - 1
            wearSlot = InventoryModel.ParseWearableSlot(slotarray(i))
            it.AllowForSlot(wearSlot)
        Next
    End Sub

    Public Shared Function condReadDescription(ByRef pPreparedTextReader As XmlReader, ByVal sep As ServerEventParserSettings) As String
        Dim gotDescriptionForWO As String

        gotDescriptionForWO = Nothing
        ' Without a description element the reader stays put and a fixed generic text is returned,
        ' so callers always get text.
        If pPreparedTextReader.LocalName Is sep.element_description Then
            ' parse description element
            pPreparedTextReader.Read()
            gotDescriptionForWO = pPreparedTextReader.ReadString()
            pPreparedTextReader.Read() ' jump to the next element. might be image.
            pPreparedTextReader.MoveToContent()
        Else
            gotDescriptionForWO = "The object that you are looking at seems strangely non-descript, generic. Like they all do."
        End If
        Return gotDescriptionForWO
    End Function

    Public Shared Function parseRenderModifiers(ByVal modifierList As String) As LinkedList(Of RenderModifier)
        Dim result As LinkedList(Of RenderModifier) = Nothing

        ' An empty or missing list yields Nothing, not an empty list.
        If modifierList <> "" Then
            result = New LinkedList(Of RenderModifier)
            Dim modifierArray() As String = modifierList.Split(" "c)

            For j As Integer = 0 To modifierArray.Length - 1
                Dim modifier As RenderModifier
                Try
                    ' Space-separated names are matched case-sensitively. Unknown names, and the
                    ' empty entries that doubled spaces produce, become RenderModifier.TEST.
                    modifier = CType([Enum].Parse(GetType(RenderModifier), modifierArray(j), False), RenderModifier)
                Catch ex As Exception
                    modifier = RenderModifier.TEST
                End Try
                result.AddLast(modifier)
            Next
        End If
        Return result
    End Function

End Class
