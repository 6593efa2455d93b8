' Holds the single, lazily created set of XML reader settings and protocol names that all parsing
' code shares. Element names are added to one NameTable that becomes the reader's name table. A
' reader built from GetSettings() therefore reports those same string instances, and parsers can
' compare LocalName with Is. Attribute names are plain strings passed to GetAttribute. An element
' name can be recognized by reference only if the constructor added it to the table.
Imports System.Xml

Namespace Protocol
Public Class ServerEventParserSettings
    Private Shared instance As ServerEventParserSettings
    Private settings As XmlReaderSettings

    Public Function GetSettings() As XmlReaderSettings
        Return Me.settings
    End Function

    ''' <summary>
    ''' The first call builds the instance, and later calls return the same object, so every reader
    ''' and parser shares one name table.
    ''' </summary>
    Public Shared Function GetInstance() As ServerEventParserSettings
        If instance Is Nothing Then
            instance = New ServerEventParserSettings()
        End If
        Return instance
    End Function

    Private Sub New()
        'Instanciate and init settings object, i.e. xml reader settings.

        settings = New System.Xml.XmlReaderSettings
        ' Whitespace nodes are dropped, which helps each Read followed by MoveToContent land on an
        ' element or end tag.
        settings.IgnoreWhitespace = True


        ' Add returns the stored instance of the name, and adding the same text again returns that
        ' earlier instance. Each field thus holds the exact object the reader will report for that
        ' name.
        Dim nTable As New NameTable
        ' Here we set up all the element names that are expected to occur.
        element_obvovio = nTable.Add("o")
        element_character = nTable.Add("c")
        element_error = nTable.Add("err")
        ' indicates that the server is accepting events
        element_pong = nTable.Add("p")
        element_message = nTable.Add("m")
        element_actions = nTable.Add("acs")
        element_skills = nTable.Add("sks")
        element_quests = nTable.Add("qs")
        element_environment = nTable.Add("e")
        element_inventory = nTable.Add("in")
        element_airnotes = nTable.Add("ans")
        element_news = nTable.Add("n")

        element_action = nTable.Add("ac")
        element_item = nTable.Add("it")
        ' e.g. <item type="armor">...</item>
        element_description = nTable.Add("d")
        'text 0..4096 characters
        element_quest = nTable.Add("q")
        element_link = nTable.Add("lnk")
        'text 0..255 characters
        element_param = nTable.Add("pr")
        element_skill = nTable.Add("s")
        element_image = nTable.Add("i")
        element_sound = nTable.Add("snd")

        ' The table is assigned only after all names are in, so readers created from these
        ' settings atomize names through it.
        settings.NameTable = nTable
    End Sub

    'outermost element <obvovio>

    Public element_obvovio As Object
    ''' <summary>
    ''' These fields are typed Object but hold the atomized strings. The comparisons elsewhere use
    ''' Is, so callers must use these fields, not literal copies of the text.
    ''' </summary>
    Public element_character As Object
    Public element_error As Object
    Public element_pong As Object
    Public element_message As Object
    Public element_actions As Object
    Public element_skills As Object
    Public element_quests As Object
    Public element_environment As Object
    Public element_inventory As Object
    Public element_airnotes As Object
    Public element_news As Object

    Public element_action As Object
    Public element_item As Object
    ' e.g. <item type="armor">...</item>
    Public element_description As Object
    'text 0..4096 characters
    Public element_quest As Object
    Public element_link As Object
    'text 0..255 characters
    Public element_param As Object
    Public element_skill As Object
    Public element_position As Object
    Public element_image As Object
    Public element_sound As Object

    ' =======================

    '
    'Here we set up all the attribute names that are expected to occur.
    '

    Public attr_session As String = "s"
    ''' <summary>
    ''' Attribute names are compared by value through GetAttribute and need no entry in the name
    ''' table. The same short text can mean different things in different places: "i" is both the id
    ''' attribute and the image element name, and "it" is both the item type attribute and the item
    ''' element name.
    ''' </summary>
    Public attr_buildDate As String = "b"
    Public attr_id As String = "i"

    Public attr_points As String = "pts"
    Public attr_name As String = "n"
    Public attr_type As String = "t"
    Public attr_health As String = "h"
    Public attr_race As String = "r"
    Public attr_level As String = "lvl"
    Public attr_slot As String = "sl"
    Public attr_slots As String = "sls"
    Public attr_count As String = "cnt"
    Public attr_render As String = "rnd"
    Public attr_url As String = "url"
    Public attr_title As String = "tit"

    Public attr_from As String = "f"
    Public attr_fromName As String = "fn"
    Public attr_icon As String = "ic"
    Public attr_time As String = "ts"


    Public attr_width As String = "iw"
    Public attr_height As String = "ih"
    Public attr_duration As String = "sd"
    Public attr_filesize As String = "fs"
    Public attr_completed As String = "cpl"
    Public attr_severity As String = "sev"
    Public attr_school As String = "sch"

    Public attr_life As String = "lf"
    Public attr_mana As String = "mn"
    Public attr_itemtype As String = "it"
    Public attr_customitem As String = "ci"
    Public attr_range As String = "rng"
    Public attr_amount As String = "am"
    Public attr_set As String = "set"
    ''' <summary>
    ''' PositionParser reads this attribute and expects two values separated by a semicolon.
    ''' </summary>
    Public attr_position As String = "p"

    Public attr_code As String = "code"

End Class
End Namespace
