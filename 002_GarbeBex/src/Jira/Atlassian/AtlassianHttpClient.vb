' Sends authenticated JSON requests to one Atlassian base URL and returns each response body as a
' string. A single HttpClient is set up once with the base address, Basic credentials built from
' the email and API token, and a JSON Accept header, and every verb method reuses it. POST and PUT
' serialize the body with System.Text.Json and send it as UTF-8 JSON. Any non-success status
' throws instead of returning a body. Dispose releases the shared client.
Imports System.Convert
Imports System.Net.Http.Headers

Namespace Jira.Atlassian
Public Class AtlassianHttpClient
    Implements IDisposable

    Private ReadOnly _client As Net.Http.HttpClient

    Public Sub New(baseUrl As String,
                   email As String,
                   apiToken As String)
        _client = New Net.Http.HttpClient With {
            .BaseAddress = New Uri(baseUrl.TrimEnd("/"c) & "/")
        }
        ' ASCII encoding turns any non-ASCII character in the email or token into "?".
        Dim b = System.Text.Encoding.ASCII.GetBytes($"{email}:{apiToken}")
        _client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", ToBase64String(b))
        _client.DefaultRequestHeaders.Accept.Add(
            New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _client.Dispose()
    End Sub

    Public Async Function GetAsync(ByVal relativeUrl As String) As Task(Of String)
        Dim resp = Await _client.GetAsync(relativeUrl)
        ' Throws HttpRequestException for any non-2xx status, so callers never receive an error
        ' body.
        resp.EnsureSuccessStatusCode()
        Return Await resp.Content.ReadAsStringAsync()
    End Function

    Public Async Function PostAsync(ByVal relativeUrl As String, ByVal body As Object) As Task(Of String)
        Dim jsonString = System.Text.Json.JsonSerializer.Serialize(body)
        Dim content = New Net.Http.StringContent(jsonString, System.Text.Encoding.UTF8, "application/json")
        Dim resp = Await _client.PostAsync(relativeUrl, content)
        resp.EnsureSuccessStatusCode()
        Return Await resp.Content.ReadAsStringAsync()
    End Function

    Public Async Function PutAsync(
          relativeUrl As String,
          body As Object
      ) As Task(Of String)
        Dim jsonString = System.Text.Json.JsonSerializer.Serialize(body)
        Dim content = New Net.Http.StringContent(jsonString, System.Text.Encoding.UTF8, "application/json")
        Dim resp = Await _client.PutAsync(relativeUrl, content)
        resp.EnsureSuccessStatusCode()
        Return Await resp.Content.ReadAsStringAsync()
    End Function

    Public Async Function DeleteAsync(
          relativeUrl As String
      ) As Task(Of String)
        Dim resp = Await _client.DeleteAsync(relativeUrl)
        resp.EnsureSuccessStatusCode()
        Return Await resp.Content.ReadAsStringAsync()
    End Function

End Class
End Namespace
