''' <summary>
''' Supplies an empty access token, both synchronously and as an already completed task.
''' </summary>
Public Class SmartsheetTokenProvider
    Implements ITokenProvider


    Public Function GetAccessToken() As String Implements ITokenProvider.GetAccessToken
        Return String.Empty
    End Function

    Public Function GetAccessTokenAsync() As Task(Of String) Implements ITokenProvider.GetAccessTokenAsync
        Return Task.FromResult(GetAccessToken())
    End Function

End Class
