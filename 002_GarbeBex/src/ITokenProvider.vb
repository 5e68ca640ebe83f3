''' <summary>
''' Supplies the bearer token for a provider's requests.
''' </summary>
Public Interface ITokenProvider
    Function GetAccessToken() As String
    Function GetAccessTokenAsync() As System.Threading.Tasks.Task(Of String)
End Interface
