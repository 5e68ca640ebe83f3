' Builds Authorization header values: Basic encodes user and secret as UTF-8 Base64, while Bearer
' prefixes the token unchanged.
Namespace Jira
Public Module JiraAuth
    Public Function CreateBasicHeader(username As String, passwordOrToken As String) As String
        Dim raw As String = $"{username}:{passwordOrToken}"
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(raw)
        Dim b64 As String = Convert.ToBase64String(bytes)
        Return $"Basic {b64}"
    End Function

    Public Function CreateBearerHeader(accessToken As String) As String
        ' A null token interpolates as empty, giving "Bearer " with nothing after it.
        Return $"Bearer {accessToken}"
    End Function
End Module
End Namespace
