''' <summary>
''' Builds one media resource from an id, base URL, server directory and local flag.
''' </summary>
Public Interface ManagedMediaFactory
    Function GetMediaResource(ByVal mediaId As String, ByVal URL As String, ByVal ServerDirectory As String, ByVal local As Boolean) As ManagedMediaResource
End Interface
