' Wraps one HttpClient, whose base address comes from the GraphBaseUrl setting, and puts a fresh
' bearer token from the token provider on every request it builds. CreateRequest makes each
' message, adding If-Match when an ETag is given and serializing any body to UTF-8 JSON. GetAsync
' throws on a non-success status and parses the reply. PatchAsync never checks the status and
' returns the status, the ETag and the raw body so the caller can judge the outcome.
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Public Class GraphClient

    Private ReadOnly _http As HttpClient
    Private ReadOnly _tokenProvider As ITokenProvider

    Public Sub New(tokenProvider As ITokenProvider)
        _tokenProvider = tokenProvider
        _http = New HttpClient() With {
        .BaseAddress = New Uri(My.Settings.GraphBaseUrl)
    }
    End Sub

    Private Shared ReadOnly Property HttpPatch As HttpMethod
        Get
            Return New HttpMethod("PATCH")
        End Get
    End Property

    ' --------------------------------------------------
    ' Create request with auth + optional ETag and JSON body
    ' --------------------------------------------------
    <DebuggerStepThrough>
    Private Async Function CreateRequest(
        method As HttpMethod,
        url As String,
        Optional body As Object = Nothing,
        Optional etag As String = Nothing
    ) As Task(Of HttpRequestMessage)

        Dim req As New HttpRequestMessage(method, url)

        ' The token is fetched for each request, so a token the provider renews is used on the
        ' next call.
        Dim token As String = Await _tokenProvider.GetAccessTokenAsync()
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)

        If etag IsNot Nothing Then
            ' Added without validation, so the ETag string goes out exactly as given, quotes
            ' included.
            req.Headers.TryAddWithoutValidation("If-Match", etag)
        End If

        If body IsNot Nothing Then
            Dim json As String = JsonSerializer.Serialize(body)
            req.Content = New StringContent(json, Encoding.UTF8, "application/json")
        End If

        Return req

    End Function

    ' --------------------------------------------------
    ' GET
    ' --------------------------------------------------
    <DebuggerStepThrough>
    Public Async Function GetAsync(url As String) As Task(Of JsonDocument)

        Dim req = Await CreateRequest(HttpMethod.Get, url)
        Dim resp = Await _http.SendAsync(req)

        ' Throws on a non-2xx status, so callers never get a document for a failed GET.
        resp.EnsureSuccessStatusCode()

        Dim json As String = Await resp.Content.ReadAsStringAsync()
        ' The returned JsonDocument is disposable and the caller owns it.
        Return JsonDocument.Parse(json)

    End Function

    ' --------------------------------------------------
    ' PATCH (JSON Merge style) returns GraphResponse envelope
    ' --------------------------------------------------
    <DebuggerStepThrough>
    Public Async Function PatchAsync(
        url As String,
        body As Object,
        Optional etag As String = Nothing
    ) As Task(Of GraphResponse)

        Dim req = Await CreateRequest(HttpPatch, url, body, etag)
        Dim resp = Await _http.SendAsync(req)

        Dim result As New GraphResponse With {
            .StatusCode = resp.StatusCode,
            .ETag = resp.Headers.ETag?.Tag
        }

        result.RawBody = Await resp.Content.ReadAsStringAsync()

        Return result

    End Function

    ' --------------------------------------------------
    ' Helpers
    ' --------------------------------------------------

    Public Async Function GetUserByUPN(upn As String) As Task(Of JsonDocument)
        Return Await GetAsync("users/" & Uri.EscapeDataString(upn))
    End Function

End Class
