Option Strict On
Imports System.Xml
Imports AWEClientLibrary.Protocol

Namespace WorldModel

    ''' <summary> Collection of WorldObject with hash retrievement and filter options </summary>
    Public Class WorldObjectSet
        Implements IEnumerable, IEnumerator

        ''' <summary>
        ''' The list keeps insertion order and is what enumeration and Sort work on. The hashtable
        ''' holds the same objects keyed by id, for GetWO.
        ''' </summary>
        Private WOArray As New ArrayList
        Private WOHash As New Hashtable
        ''' <summary>
        ''' A set has only one live enumerator, and GetEnumerator replaces it. Nested loops over the
        ''' same set therefore need PushLoopContext and PopLoopContext.
        ''' </summary>
        Private EEnum As IEnumerator
        Private EnumeratorStack As New Stack
        Private Filter As WorldObjectFilter

#Region "Adding objects"

        ''' <summary>Adds a new WO to the collection</summary>
        Public Sub Add(ByVal wo As WorldObject)
            WOArray.Add(wo)
            ' Hashtable.Add throws on a duplicate or null id, and by then the object has already
            ' been appended to the list.
            WOHash.Add(wo.GetId, wo)
        End Sub

#End Region

        ''' <summary>Resets the enumerator</summary>
        Public Sub Reset() Implements IEnumerator.Reset
            ' Requires GetEnumerator to have been called first.
            EEnum.Reset()
        End Sub

        ''' <summary>Sorts the WorldObjectSet with a certain IComparer</summary>
        Public Sub Sort(ByVal WOSorter As IComparer)
            ' Changing the list invalidates a running ArrayList enumerator, so its next MoveNext
            ' throws. Do not sort inside a loop over this set.
            WOArray.Sort(WOSorter)
        End Sub

#Region "Filter"

        ''' <summary>Enables filtering for this enumerator</summary>
        Public Sub SetFilter(ByVal WOFilter As WorldObjectFilter)
            ' The filter is shared state. It applies to whichever loop next calls MoveNext,
            ' including loops already running.
            Filter = WOFilter
        End Sub

        ''' <summary>Disables filtering for this enumerator</summary>
        Public Sub ClearFilter()
            Filter = Nothing
        End Sub

#End Region

#Region "Iterator"

        ''' <summary>Advances the enumerator to the next element based on the filter</summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim nextElement As Boolean = True
            ' An empty list skips the filter loop, and the plain MoveNext then returns False.
            If WOArray.Count > 0 And Not Filter Is Nothing Then
                Dim filterMatch As Boolean = False
                ' Skips non-matching objects until one matches or the list ends. While MoveNext
                ' returns True, Current is always a match.
                Do
                    nextElement = EEnum.MoveNext
                    If nextElement Then
                        filterMatch = Filter.Match(CType(EEnum.Current, WorldObject))
                    End If
                Loop Until (filterMatch Or Not nextElement)
            Else
                nextElement = EEnum.MoveNext
            End If
            Return nextElement
        End Function

        ''' <summary>Current WO</summary>
        ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                ' Only valid after MoveNext returned True. Before the first MoveNext or past the
                ' end, the ArrayList enumerator throws.
                Return CType(EEnum.Current, WorldObject)
            End Get
        End Property

        ''' <summary>Current WO</summary>
        ReadOnly Property CurrentWO() As WorldObject
            Get
                Return CType(EEnum.Current, WorldObject)
            End Get
        End Property

        ''' <summary>Retrieves a wo from the set without going through the iterator</summary>
        Default Public ReadOnly Property GetWO(ByVal id As String) As WorldObject
            Get
                ' Hashtable returns Nothing for an unknown id, so an unknown id yields Nothing
                ' instead of throwing. A null id throws.
                Dim wo As Object = WOHash.Item(id)
                If (Not wo Is Nothing) Then
                    Return CType(WOHash.Item(id), WorldObject)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>Used to repeteadly iterate over the collection</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Returns the set itself, so For Each starts fresh from the first element and ends any
            ' loop already running on this set.
            EEnum = WOArray.GetEnumerator()
            Return Me
        End Function

#End Region

#Region "Nested loops"

        ''' <summary>Holds the information needed for running nested loops</summary>
        Private Class LoopContext
            Public EEnum As IEnumerator
            Public Filter As WorldObjectFilter
        End Class

        ''' <summary>Tells if a loop is pending.</summary>
        Public Function IsLoopContextPushed() As Boolean
            Return EnumeratorStack.Count > 0
        End Function

        ''' <summary>Push the context of the current loop (in case we need to use a second loop inside the first one)</summary>
        Public Sub PushLoopContext()
            Dim lc As New WorldObjectSet.LoopContext
            lc.Filter = Filter
            lc.EEnum = EEnum
            EnumeratorStack.Push(lc)
        End Sub

        ''' <summary>Pops the loop context when a nested foreach loop terminates to go back to the first one</summary>
        Public Sub PopLoopContext()
            ' Must be paired with an earlier PushLoopContext, because Stack.Pop throws when
            ' nothing is pushed.
            Dim lc As LoopContext = CType(EnumeratorStack.Pop, LoopContext)
            Filter = lc.Filter
            EEnum = lc.EEnum
        End Sub

#End Region

        ''' <summary> Creates a (smaller) world object set which contains only objects of a certain type </summary>
        Public Function GetObjectsWithType(ByVal type As Types.WorldObjectType) As WorldObjectSet
            Dim returnList As New WorldObjectSet
            Dim wof As New WOTypeFilter(type)
            ' The For Each below replaces the enumerator and SetFilter replaces the filter. Both
            ' are saved first and restored afterwards, which leaves the caller's loop intact.
            PushLoopContext()
            SetFilter(wof)
            For Each obj As WorldObject In Me
                returnList.Add(obj)
            Next
            PopLoopContext()
            Return returnList
        End Function

    End Class

    ''' <summary> Simple loader for WorldObjectSet. See WorldModelFactory for refactoring. </summary>
    Public Class WorldObjectSetFactory

        ' Might need the server interface if some object tries to access the server
        Public Shared Function condCreateWOSet(ByRef pPreparedReader As XmlReader, ByVal parentNode As Object, ByVal sep As ServerEventParserSettings) As WorldObjectSet

            ' Stays Nothing when the reader is not on parentNode, and in that case the reader is
            ' not moved.
            Dim pWOSSet As WorldObjectSet = Nothing
            ' opening tag == parent tag
            If pPreparedReader.LocalName Is parentNode Then
                pPreparedReader.Read()
                pPreparedReader.MoveToContent()

                pWOSSet = condCreateWOSet(pPreparedReader, sep)

                If Not pWOSSet Is Nothing Then
                    ' Steps past the node that follows the last parsed object.
                    pPreparedReader.Read()
                    pPreparedReader.MoveToContent()
                Else
                    ' With nothing parsed, the reader may still be on the parent's end tag, as
                    ' with an empty parent written with open and close tags.
                    If pPreparedReader.LocalName Is parentNode Then
                        pPreparedReader.Read()
                        pPreparedReader.MoveToContent()
                    End If
                End If
                ' A parent that is present but empty yields an empty set, not Nothing.
                If (pWOSSet Is Nothing) Then
                    pWOSSet = New WorldObjectSet
                End If
            End If
            Return pWOSSet
        End Function

        Public Shared Function condCreateWOSet(ByRef pPreparedReader As XmlReader, ByVal sep As ServerEventParserSettings) As WorldObjectSet
            Dim pWOSSet As WorldObjectSet = Nothing
            Dim woBuf As WorldObject = Nothing
            ' Reads objects one after another until the factory returns Nothing at the current
            ' node. Returns Nothing if not even the first node is an object.
            Do
                woBuf = WorldObjectFactory.condCreateWorldObject(pPreparedReader, sep)
                If Not woBuf Is Nothing Then
                    If pWOSSet Is Nothing Then
                        pWOSSet = New WorldObjectSet
                    End If
                    pWOSSet.Add(woBuf)
                    ' Moves on to the next node so the next factory call does not see the same
                    ' object again.
                    pPreparedReader.Read()
                    pPreparedReader.MoveToContent()
                End If
            Loop Until (woBuf Is Nothing)
            Return pWOSSet
        End Function

    End Class

End Namespace
