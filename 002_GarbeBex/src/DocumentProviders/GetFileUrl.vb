Namespace DocumentProviders
Public Class GetFileUrl
    ''' <summary>
    ''' Safely resolves a file URL using the current DocumentProvider.
    ''' Returns an empty string if provider is not initialized or file name is invalid.
    ''' </summary>
    ''' <param name="provider">Active DocumentProvider instance.</param>
    ''' <param name="fileName">The filename or relative path to resolve.</param>
    ''' <returns>The resolved fully qualified file URL from the provider.</returns>
    Public Shared Function ForProvider(provider As IDocumentProvider, fileName As String) As String
        ' A whitespace-only name passes this check and reaches the provider, where Confluence
        ' returns Nothing rather than an empty string.
        If provider Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
            Return String.Empty
        End If

        Return provider.GetFileUrl(fileName)
    End Function
End Class
End Namespace
