Namespace Services.Internet

Public Interface IEndpointResolver

    Function ResolveHttpEndpoint(id As String, Optional subId As String = Nothing) As Uri

    ''' <summary>
    ''' Takes the same id and optional subId (default Nothing) as ResolveHttpEndpoint, and also
    ''' returns a Uri.
    ''' </summary>
    Function ResolveHttpEndpointNoThrow(id As String, Optional subId As String = Nothing) As Uri

End Interface

End Namespace
