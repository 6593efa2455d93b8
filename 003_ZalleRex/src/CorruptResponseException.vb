''' <summary>
''' An exception type that adds no members, only a distinct type to catch.
''' </summary>
Public Class CorruptResponseException
    Inherits System.Exception
End Class
