' Builds PlayerActionSet, PlayerAction and PlayerActionParameter objects from a server XML stream
' through a chain of cond-create functions. Each function first checks whether the reader is on
' its own element, named in the parser settings. If not, it returns Nothing without moving the
' reader; otherwise it consumes the element and leaves the reader on the next content node.
' condCreateActionSet calls condCreateAction until it gets Nothing, and condCreateAction calls
' condCreateParam the same way, so a list ends at the first node of another kind.
Imports System.Xml

Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Creator of player action instances.
    ''' </summary>
    ''' <remarks>
    '''   This is neither a singleton nor an abstract class.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerActionFactory

        Public Shared Function condCreateActionSet(ByRef pPreparedTextReader As XmlReader, ByVal sep As Protocol.ServerEventParserSettings, Optional ByVal ImpliedParameters As PlayerActionParameter = Nothing) As PlayerActionSet
            Dim actionset As PlayerActionSet = Nothing
            ' Is compares string references, so this matches only when the settings' name is the
            ' same string instance the reader returns for LocalName.
            If (pPreparedTextReader.LocalName Is sep.element_actions) Then
                ' Taken before Read: a self-closing element has no closing tag to consume after
                ' the loop.
                Dim empty As Boolean = pPreparedTextReader.IsEmptyElement

                actionset = New PlayerActionSet

                pPreparedTextReader.Read() 'skip opening tag '
                pPreparedTextReader.MoveToContent() 'and to WO data

                Dim pContinue As Boolean = True
                Do While (pContinue)
                    ' Every action gets the same ImpliedParameters object appended, so all actions
                    ' in the set share that one object until PlayerAction's copy constructor
                    ' clones it.
                    Dim newAction As PlayerAction = condCreateAction(pPreparedTextReader, ImpliedParameters, sep)
                    pContinue = (newAction IsNot Nothing)
                    If (pContinue) Then
                        actionset.Add(newAction)
                    End If
                Loop
                ' Consumes the node the action loop stopped on, the closing actions tag.
                If empty = False Then
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End If

            End If
            Return actionset
        End Function


        Public Shared Function condCreateAction(ByRef pPreparedTextReader As XmlReader, ByVal ImpliedParameter As PlayerActionParameter, ByVal sep As Protocol.ServerEventParserSettings) As PlayerAction
            Dim res As PlayerAction = Nothing
            If (pPreparedTextReader.LocalName Is sep.element_action) Then
                Dim empty As Boolean = pPreparedTextReader.IsEmptyElement

                Dim actionId As String = pPreparedTextReader.GetAttribute(sep.attr_id)
                Dim manaText As String = pPreparedTextReader.GetAttribute(sep.attr_mana)
                Dim mana As Integer = 0
                ' GetAttribute gives Nothing for a missing attribute, which compares equal to "",
                ' so a missing or empty mana gives 0. Non-numeric text makes Integer.Parse throw
                ' out of this function.
                If manaText <> "" Then mana = Integer.Parse(manaText)
                pPreparedTextReader.Read() 'skip opening tag '
                pPreparedTextReader.MoveToContent() 'and to WO data
                'Collection 1: Description
                Dim description As String = WorldObjectFactory.condReadDescription(pPreparedTextReader, sep)
                'Collection 2 *and* 3: Audio
                Dim audio As String
                ' Description and sound are read in this fixed order before any parameter
                ' elements.
                Dim sound As ZalleRex.TypedMediaId = Protocol.MediaParser.condCreateSoundFromXML(pPreparedTextReader, sep)
                audio = sound.MediaId
                'Collection 4: Parameters

                Dim EndOfParameters As Boolean = False
                Dim Params As Collection = New Collection
                Do While (Not EndOfParameters)
                    Dim newParam As PlayerActionParameter = condCreateParam(pPreparedTextReader, sep)
                    EndOfParameters = (newParam Is Nothing)
                    If Not EndOfParameters Then
                        Params.Add(newParam)
                    End If
                Loop
                ' The implied parameter is appended after those read from XML, so it is always the
                ' last one.
                If Not ImpliedParameter Is Nothing Then
                    Params.Add(ImpliedParameter)
                End If

                ' Create the Action
                res = New PlayerAction(actionId, "NOT IMPLEMENTED", mana, description, Params, audio)

                ' Consumes the closing action tag that stopped the parameter loop.
                If empty = False Then
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End If

            End If
            Return res
        End Function


        Public Shared Function condCreateParam(ByVal pPreparedTextReader As XmlReader, ByVal sep As Protocol.ServerEventParserSettings) As PlayerActionParameter
            Dim res As PlayerActionParameter = Nothing
            If (pPreparedTextReader.LocalName Is sep.element_param) Then
                Dim paramId As String = pPreparedTextReader.GetAttribute(sep.attr_id)
                Dim type As Types.WorldObjectType = Types.TypeSystem.GetWOType(pPreparedTextReader.GetAttribute(sep.attr_type))
                Dim empty As Boolean = pPreparedTextReader.IsEmptyElement
                ' Missing or unknown set text yields Everywhere.
                Dim [set] As PlayerActionParameter.SetRestriction = PlayerActionParameter.ParseSetRestriction(pPreparedTextReader.GetAttribute(sep.attr_set))
                Dim rangeText As String = pPreparedTextReader.GetAttribute(sep.attr_range)
                Dim range As Double
                ' A missing range means 0, which is unranged. An unparsable range also leaves 0.
                ' Double.Parse uses the protocol's decimal point, whatever the device culture.
                If (rangeText <> "") Then
                    Try
                        range = Double.Parse(rangeText, Protocol.ServerCommand.FormatCulture)
                    Catch ex As Exception
                    End Try
                Else
                    range = 0
                End If


                ' No value is passed, so the parameter starts empty and HasValue is False until
                ' the client sets one.
                res = New PlayerActionParameter(paramId, type, range, [set])

                ' For a self-closing param the reader stays on the element, the skip loop below
                ' does nothing, and the final Read moves past it.
                If Not empty Then
                    pPreparedTextReader.Read() 'skip opening tag '
                    pPreparedTextReader.MoveToContent() 'and to WO data
                End If

                ' Skips any child content up to the closing param tag. For example, an element
                ' with content goes from the opening tag through its children and stops on the end
                ' tag.
                While (Not (pPreparedTextReader.LocalName Is sep.element_param))
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End While
                ' Always true once the loop exits; this consumes either the self-closing element
                ' or the closing tag.
                If (pPreparedTextReader.LocalName Is sep.element_param) Then
                    pPreparedTextReader.Read()
                    pPreparedTextReader.MoveToContent()
                End If
            End If
            Return res
        End Function
    End Class
End Namespace
