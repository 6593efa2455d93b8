' Keeps the program's settings as string key/value pairs in one shared, lazily created instance.
' The pairs are read from and written back to a text file in the Config folder of the installation
' directory. Each line of that file holds key,value, and a line reading THEENB ends it.
' LoadConfiguration fills the table and then checks that every key given to SetArguments is
' present, so SetArguments has to come first for that check to mean anything. WriteConfiguration
' rewrites the file named by the last LoadConfiguration call, so it needs one beforehand.
Imports System.IO

Public Class Config

    Private Shared instance As Config

    Public Shared KEY_IP As String = "ip"
    Public Shared KEY_PLAYER As String = "player"
    Public Shared KEY_PASSWORD As String = "password"
    Public Shared KEY_OFFLINE_TEST As String = "offline"
    Public Shared KEY_DEFAULT_TEST_FILE As String = "testfile"
    Public Shared KEY_LOAD_REMOTE_MEDIA As String = "remote_media"
    Public Shared KEY_NMEA_REPLAY_FILE As String = "replay_file"
    Public Shared KEY_CHEATING As String = "cheating"
    Public Shared KEY_LONGITUDE As String = "longitude"
    Public Shared KEY_LATITUDE As String = "latitude"
    Public Shared KEY_SUBDIR As String = "subdir"
    Public Shared KEY_SERVERBUILD As String = "serverbuild"
    Public Shared KEY_TIMEOUT As String = "timeout"
    Public Shared KEY_MANDANT As String = "mandant"

    Public Shared ALL_CONFIGS_ARRAY As String() = New String() {KEY_IP,KEY_PLAYER,KEY_PASSWORD,KEY_OFFLINE_TEST,KEY_LOAD_REMOTE_MEDIA,KEY_DEFAULT_TEST_FILE,KEY_NMEA_REPLAY_FILE,KEY_CHEATING,KEY_LATITUDE,KEY_LONGITUDE,KEY_SUBDIR,KEY_SERVERBUILD,KEY_MANDANT}

    Private confFile As String
    Private confPath As String
    Private tuples As Hashtable
    Private requiredArguments As String()
    Private Shared configLock As Object = New Object()

    ''' <summary>
    ''' The lock makes threads racing on the first call share one instance instead of each creating
    ''' its own.
    ''' </summary>
    Public Shared Function GetInstance() As Config
        Dim result As Config = Nothing

        SyncLock configLock
            If instance Is Nothing Then
                instance = New Config()
            End If
            result = instance
        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' The Config subfolder is created if missing; confPath is only the default folder, and
    ''' LoadConfigurationWithPath can replace it.
    ''' </summary>
    Private Sub New()
        tuples = New Hashtable()
        requiredArguments = New String() {}
        confPath = LocalDirectoryManager.EnsureDirectory("Config")
    End Sub

    Public Sub SetArguments(ByVal reqArgs As String())
        requiredArguments = reqArgs
    End Sub

    ''' <summary>
    ''' A key never loaded or set gives Nothing here.
    ''' </summary>
    Public Function GetConfig(ByVal key As String) As String
        Return CStr(tuples(key))
    End Function

    ''' <summary>
    ''' Adds a new key or overwrites an existing one; nothing reaches the disk until
    ''' WriteConfiguration.
    ''' </summary>
    Public Sub SetConfig(ByVal key As String, ByVal value As String)
        tuples(key) = value
    End Sub


    Public Function LoadConfiguration(ByVal confFile As String) As Boolean
        Me.confFile = confFile
        Dim success As Boolean = True
        Try
            Using reader As New StreamReader(confPath & "\" & confFile)
                Dim tupleLine As String
                tupleLine = reader.ReadLine()
                ' A file without the THEENB line runs to its end, where ReadLine gives Nothing,
                ' the comparison still passes and the Split on Nothing throws, so the load returns
                ' False.
                While tupleLine <> "THEENB"
                    Dim tupleArray() As String
                    tupleArray = tupleLine.Split(","c)
                    ' The message box only warns. A line with no comma then fails at tupleArray(1)
                    ' and ends the load as failed, while a line like a,b,c keeps a and b.
                    If tupleArray.Length() <> 2 Then
                        MsgBox("Broken configuration file.")
                    End If
                    ' Add throws on a key already in the table, so a duplicate line, or a second
                    ' load into the same instance, returns False; pairs read before the failure
                    ' stay in the table.
                    tuples.Add(tupleArray(0), tupleArray(1))
                    tupleLine = reader.ReadLine()
                End While
                reader.Close()
            End Using
        Catch ex As Exception
            success = False
        End Try
        ' And evaluates both sides, so CheckComplete runs even after a failed read; True needs a
        ' full read and all required keys.
        Return (success And CheckComplete())
    End Function

    ''' <summary>
    ''' The new path stays in confPath, so later loads and WriteConfiguration use it too.
    ''' </summary>
    Public Function LoadConfigurationWithPath(ByVal confFile As String, ByVal path As String) As Boolean
        confPath = path
        Return Me.LoadConfiguration(confFile)
    End Function

    ''' <summary>
    ''' Pairs come out in Hashtable enumeration order, not in load order, and a value containing a
    ''' comma would read back as more than two fields.
    ''' </summary>
    Public Sub WriteConfiguration()
        If (File.Exists(confPath & "\" & confFile)) Then
            File.Delete(confPath & "\" & confFile)
        End If
        Dim writer As StreamWriter = File.CreateText(confPath & "\" & confFile)
        Dim pair As DictionaryEntry
        Dim enumer As IDictionaryEnumerator = tuples.GetEnumerator()
        While enumer.MoveNext()
            pair = CType(enumer.Current(), DictionaryEntry)
            writer.WriteLine((CStr(pair.Key()) & "," & CStr(pair.Value())))
        End While
        ' The end line is required, since LoadConfiguration reads until it.
        writer.WriteLine("THEENB")
        writer.Flush()
        writer.Close()
    End Sub

    ''' <summary>
    ''' With no required keys this returns True; a key counts only if it is stored with a value
    ''' other than Nothing.
    ''' </summary>
    Private Function CheckComplete() As Boolean
        Dim check As Boolean = True
        Dim requiredKey As String
        For Each requiredKey In Me.requiredArguments
            check = check And Not (tuples(requiredKey) Is Nothing)
        Next
        Return check
    End Function

End Class
