' Three news tests driven by repeated Run calls. NewsTest1 and NewsTest2 each load one news test
' file in the first call and step through the first three entries of the news list in the second.
' NewsTest3 loads three files in succession and keeps in fields the news model read after each of
' the first two. Every stage that loads a file calls ChangeTestfile before AtomicPositionUpdate.
Imports AWEClientLibrary.Client
Imports AWEClientLibrary.WorldModel

Namespace Testing

''' <summary>
''' Download a news xml file and read the news list
''' </summary>
''' <remarks></remarks>
Public Class NewsTest1
    Inherits Test

    ''' <summary>
    ''' Counts Run calls; the stage blocks test it, and it is advanced only at the end of Run.
    ''' </summary>
    Private RunCount As Integer = 0

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            ' True after two calls, once stage 2 has read the news list.
            Return (RunCount > 1)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "NewsTest1"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("newstest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2
            'check the news model is as expected
            Dim news1 As NewsModel = CommandQueueClient.GetWorldServer().GetNews()
            ' The enumerator is typed, so NewsList yields MessageModel entries without a cast.
            Dim newslistenum As IEnumerator(Of MessageModel) = news1.NewsList.GetEnumerator()
            Dim msg As MessageModel
            ' Three MoveNext and Current pairs read the first three entries in order, so the test
            ' file is expected to supply at least that many.
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current
        End If
        RunCount += 1
    End Sub
End Class

''' <summary>
''' Download a news xml file and read the news list
''' </summary>
''' <remarks></remarks>
Public Class NewsTest2
    Inherits Test

    Private RunCount As Integer = 0

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            Return (RunCount > 1)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "NewsTest2"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        ' Same stages as NewsTest1, run against the second news test file.
        If (RunCount = 0) Then
            ' STAGE 1

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("newstest2.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 1) Then
            ' STAGE 2
            'check the news model is as expected
            Dim news1 As NewsModel = CommandQueueClient.GetWorldServer().GetNews()
            Dim newslistenum As IEnumerator(Of MessageModel) = news1.NewsList.GetEnumerator()
            Dim msg As MessageModel
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current
        End If
        RunCount += 1
    End Sub
End Class


' check replacement and addition
''' <summary>
''' Download news xml files one after another and read the news list
''' </summary>
''' <remarks></remarks>
Public Class NewsTest3
    Inherits Test

    Private RunCount As Integer = 0
    ''' <summary>
    ''' Kept in fields because each is read in a different Run call: news1 after the first file and
    ''' news2 after the second.
    ''' </summary>
    Private news1 As NewsModel
    Private news2 As NewsModel

    Public Overrides ReadOnly Property Done() As Boolean
        Get
            ' Four calls are needed: one for each file loaded, plus a final stage that only
            ' advances the counter.
            Return (RunCount > 3)
        End Get
    End Property

    Public Overrides Function GetName() As String
        Return "NewsTest3"
    End Function

    Public Overrides Sub Run(ByVal newMsgCount As Integer, ByVal eventCode As String, ByVal PC As PlayerCharacterModel, ByVal unknownUserHandle As Boolean)
        If (RunCount = 0) Then
            ' STAGE 1
            'load and parse file1
            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("newstest1.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If

        ' Reads the news model before switching to the second file, so news1 is taken between the
        ' two loads.
        If (RunCount = 1) Then
            ' STAGE 2

            news1 = CommandQueueClient.GetWorldServer().GetNews()

            ' load and parse file2
            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("newstest2.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        If (RunCount = 2) Then
            ' STAGE 3
            news2 = CommandQueueClient.GetWorldServer().GetNews()
            ' Steps through the first three entries of the model read after the second file, then
            ' switches to the third file.
            Dim newslistenum As IEnumerator(Of MessageModel) = news2.NewsList.GetEnumerator()
            Dim msg As MessageModel
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current
            newslistenum.MoveNext()
            msg = newslistenum.Current

            CommandQueueClient.GetConfigurationInstance().ChangeTestfile("newstest3.xml")
            CommandQueueClient.GetConfigurationInstance().AtomicPositionUpdate()

        End If
        ' Stage 4 only lets RunCount reach 4, so Done turns true after the third file has been
        ' loaded.
        If (RunCount = 3) Then
            ' STAGE 4
        End If

        RunCount += 1
    End Sub
End Class
End Namespace
