' Builds a PlayerAttributeMaster from the attributes of one server element. readAttributeBlock
' walks the attribute names in readAttributes in order, parses each value as an integer, and
' passes the value with its index to FillInByIndex. That method's Select maps each index to one
' property, so the name list and the Select cases must stay aligned by position.
Imports System.Xml

Namespace WorldModel

    ''' -----------------------------------------------------------------------------
    ''' Project	 : AWEClientLibrary
    ''' Class	 : PlayerAttributeMasterFactory
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Creator of player profile.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class PlayerAttributeMasterFactory

        ''' <summary>
        ''' Position carries the meaning: index 0 sets Strength, 4 MaxMana, 5 MaxLife, 10 Level and
        ''' 15 SkillImprovement. Inserting a name shifts every later field.
        ''' </summary>
        Private Shared readAttributes() As String = New String() {"bs", "bi", "bd", "bc", "bmm", "bml", "bch", _
                                                                  "bsg", "bsi", "bss", "bl", "bnl", "bx", _
                                                                  "bsc", "ba", "bsk"}
        Private readList() As Boolean = New Boolean(20) {}

        Public Sub New()
            For i As Integer = 0 To 20
                readList(i) = False
            Next
        End Sub


        Public Function readAttributeBlock(ByVal pPreparedReader As XmlReader) As PlayerAttributeMaster
            Dim newPAM As PlayerAttributeMaster = New PlayerAttributeMaster
            Dim value As Integer
            Dim i As Integer
            For i = 0 To readAttributes.Length - 1
                Try
                    Dim attributeName As String = readAttributes(i)
                    If Not attributeName = "" Then
                        ' A missing attribute gives Nothing, which Integer.Parse rejects, and
                        ' non-numeric text fails the same way. The Catch then assigns Nothing to
                        ' an Integer, which is 0, so an element without bl leaves Level at 0.
                        value = Integer.Parse(pPreparedReader.GetAttribute(attributeName))
                    Else
                        value = 0
                    End If
                Catch ex As Exception
                    value = Nothing
                End Try
                ' Called for every index, failed parses included, so each listed property is
                ' always written.
                FillInByIndex(newPAM, i, value)
            Next
            Return newPAM
        End Function

        'Assign current read value to PAM object (PAM = Player Attribute Master)
        Private Shared Sub FillInByIndex(ByVal pam As PlayerAttributeMaster, ByVal attrIndex As Integer, ByVal value As Integer)
            ' An index with no Case, 16 or higher for example, changes nothing.
            Select Case attrIndex
                Case 0 : pam.Strength = value
                Case 1 : pam.Intelligence = value
                Case 2 : pam.Dexterity = value
                Case 3 : pam.Constitution = value
                Case 4 : pam.MaxMana = value
                Case 5 : pam.MaxLife = value
                Case 6 : pam.Chivalry = value
                Case 7 : pam.Guilds = value
                Case 8 : pam.Inquisition = value
                Case 9 : pam.Scholastics = value
                Case 10 : pam.Level = value
                Case 11 : pam.NextLevelXP = value
                Case 12 : pam.XP = value
                Case 13 : pam.SchoolImprovement = value
                Case 14 : pam.AttributeImprovement = value
                Case 15 : pam.SkillImprovement = value
            End Select
        End Sub
    End Class
End Namespace
