' Parses a skills element and its skill children from an XmlReader positioned on the element.
' condCreateSkillSet steps into the set and calls condReadSkill until it returns Nothing, then
' steps past the closing tag. Each skill is read from its attributes, then from child elements in
' the fixed order action, description, image. Both functions return Nothing and leave the reader
' unmoved when the current element is not the expected one.
Imports AWEClientLibrary.Protocol
Imports System.Xml
Imports ZalleRex

Namespace WorldModel
    Public Class SkillSetFactory
        Public Shared Function condReadSkill(ByRef pPreparedReader As XmlReader, ByVal sep As ServerEventParserSettings) As Skill
            Dim result As Skill = Nothing
            ' Is compares references, so a match needs sep's name to be the same string instance
            ' the reader returns, as with names atomized in the reader's name table.
            If pPreparedReader.LocalName Is sep.element_skill Then
                Dim description As String
                Dim id As String = pPreparedReader.GetAttribute(sep.attr_id)
                Dim image As TypedMediaId
                Dim name As String = pPreparedReader.GetAttribute(sep.attr_name)
                Dim strSchool As String = pPreparedReader.GetAttribute(sep.attr_school)
                Dim attributes As PlayerAttributeMaster
                Dim attributeFactory As PlayerAttributeMasterFactory
                Dim intPoints As Integer
                Dim strPoints As String = pPreparedReader.GetAttribute(sep.attr_points)

                attributeFactory = New PlayerAttributeMasterFactory
                ' Read while the reader is still on the skill element, before it moves to the
                ' children.
                attributes = attributeFactory.readAttributeBlock(pPreparedReader)

                intPoints = 0
                ' A missing attribute is Nothing, which VB treats as equal to "", so points
                ' default to 0; a non-numeric value throws.
                If strPoints <> "" Then
                    intPoints = Integer.Parse(strPoints)
                End If
                pPreparedReader.Read() ' move to the next element or </skill>
                pPreparedReader.MoveToContent()

                ' read the action list associated with the skill or the empty element
                Dim skillActions As PlayerAction
                skillActions = PlayerActionFactory.condCreateAction(pPreparedReader, Nothing, sep)

                description = WorldObjectFactory.condReadDescription(pPreparedReader, sep)


                image = MediaParser.condCreateImageFromXML(pPreparedReader, sep)
                ' Advances past the image so that the set's loop sees the next skill or the
                ' closing skills tag.
                pPreparedReader.Read() ' move to the next element
                pPreparedReader.MoveToContent()
                result = New Skill(id, name, description, image.MediaId, intPoints, attributes, WorldModel.PlayerAttributeMaster.ParseSchool(strSchool), _
                                   skillActions)
            End If

            Return result
        End Function

        Public Shared Function condCreateSkillSet(ByRef pPreparedReader As XmlReader, ByVal sep As ServerEventParserSettings) As SkillSet
            Dim result As SkillSet
            result = Nothing

            If pPreparedReader.LocalName Is sep.element_skills Then
                ' this is a skill now, do go on parsing this object
                Dim wasEmpty As Boolean = pPreparedReader.IsEmptyElement
                Dim currentSkill As Skill
                result = New SkillSet
                pPreparedReader.Read() ' move to the next element
                pPreparedReader.MoveToContent()
                Dim continue1 As Boolean = True

                ' add all skills to the set
                While continue1
                    currentSkill = condReadSkill(pPreparedReader, sep)
                    continue1 = (Not currentSkill Is Nothing)
                    If continue1 Then
                        result.Add(currentSkill)
                    End If
                End While

                If Not wasEmpty Then
                    pPreparedReader.Read() ' move to the next element or </skills>
                    pPreparedReader.MoveToContent()
                End If
            End If

            Return result
        End Function
    End Class
End Namespace
