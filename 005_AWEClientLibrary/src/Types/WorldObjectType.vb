' Builds a tree of world-object types and keeps every type in a shared registry keyed by type id.
' DeclareType creates and registers a type, and AddChild links a child to its parent. HasType,
' GetTypeAncestry and GetParentAtDepth then follow the ParentType links up to the root. Ancestry
' strings are cached on first use, so the tree should be fully linked before any string is
' requested.
Namespace Types

    Public Class WorldObjectType
        ''' <summary>
        ''' Shared by all instances. Hashtable.Add throws on a duplicate key, so each id can be
        ''' declared only once.
        ''' </summary>
        Private Shared TypeRepository As New Hashtable ' ... of WorldObjectType
        Private ChildTypes As Collection ' ... of WorldObjectType
        Private ParentType As WorldObjectType
        Private id As String
        Private AncestryString As String = ""

        Public Shared Function DeclareType(ByVal TypeId As String) As WorldObjectType
            Dim newWOT As New WorldObjectType(TypeId)
            TypeRepository.Add(TypeId, newWOT)
            Return newWOT
        End Function

        Public Shared Function GetWOType(ByVal TypeId As String) As WorldObjectType
            ' Returns Nothing for an undeclared id, because the Hashtable indexer yields Nothing
            ' for a missing key.
            Return CType(TypeRepository.Item(TypeId), WorldObjectType)
        End Function

        Private Sub New(ByVal TypeId As String)
            id = TypeId
            ParentType = Nothing
            ChildTypes = New Collection
        End Sub

        Public Function GetId() As String
            Return id
        End Function

        Public Function HasChildren() As Integer
            Return ChildTypes.Count
        End Function

        Public Sub AddChild(ByVal child As WorldObjectType)
            child.LukeIAmYourFather(Me)
            ChildTypes.Add(child)
        End Sub

        ''' <summary>
        ''' The ancestry collection is 1-based with the root first. For root/a/b, depth 2 gives a,
        ''' and depth 3 or more returns Me.
        ''' </summary>
        Public Function GetParentAtDepth(ByVal depth As Integer) As WorldObjectType
            Dim parent As WorldObjectType = Me
            Dim ancestry As Collection = GetTypeAncestry()
            If ancestry.Count > depth Then
                parent = CType(ancestry.Item(depth), WorldObjectType)
            End If
            Return parent
        End Function

        Public Function HasType(ByVal CheckType As WorldObjectType) As Boolean
            ' Compares by reference and walks the parent links, so a type matches itself and each
            ' of its ancestors.
            Dim typeMatch As Boolean = CheckType Is Me
            If Not typeMatch AndAlso Not ParentType Is Nothing Then
                typeMatch = ParentType.HasType(CheckType)
            End If
            Return typeMatch
        End Function

        Public Function GetTypeAncestry() As Collection
            Dim path As New Collection
            RecurseTypeAncestry(path)
            Return path
        End Function

        ''' <summary>
        ''' Recurses to the root before adding Me, so the collection ends up ordered from the root
        ''' down to this type.
        ''' </summary>
        Private Sub RecurseTypeAncestry(ByVal path As Collection)
            If Not ParentType Is Nothing Then
                ParentType.RecurseTypeAncestry(path)
            End If
            path.Add(Me)
        End Sub

        Private Sub LukeIAmYourFather(ByVal parent As WorldObjectType)
            ParentType = parent
        End Sub

        Public Overrides Function ToString() As String
            Dim s As String = "__TYPE TREE__ " & vbNewLine
            Return s & RecurseToString()
        End Function

        Private Function RecurseToString() As String
            Dim s As String = ""
            s &= TypeAncestryToString(GetTypeAncestry())
            Dim c As WorldObjectType
            For Each c In ChildTypes
                s &= vbNewLine & c.RecurseToString()
            Next
            Return s
        End Function

        Public Function TypeAncestryToString(Optional ByVal ancestry As Collection = Nothing) As String

            ' Once cached, the argument is ignored. A type a under root yields "root/a/".
            If AncestryString = "" Then
                If ancestry Is Nothing Then
                    ancestry = GetTypeAncestry()
                End If
                For Each p As WorldObjectType In ancestry
                    AncestryString &= p.id & "/"
                Next
            End If
            Return AncestryString
        End Function

    End Class

End Namespace
