' Wraps HttpClient in blocking calls that carry a bearer token and ask for JSON. Each instance
' owns its own client with a 100 s timeout. Get, Post and Put return the raw response for callers
' to check. GetString, GetJson and GetBytes call EnsureSuccessStatusCode and throw
' HttpRequestException on an error status.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Namespace DocumentProviders
Public Class HttpCore
    Private ReadOnly client As HttpClient
    Private ReadOnly token As String
    Public Sub New(token As String)
        Me.token = token
        client = New HttpClient() With {
            .Timeout = TimeSpan.FromSeconds(100)
        }
        ' Set as a default header so every request from this client carries the token.
        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub
    Public Function Post(url As String, Optional body As String = "") As HttpResponseMessage
        ' A whitespace-only body becomes an empty string, so both branches send application/json
        ' content.
        Dim content As HttpContent = If(String.IsNullOrWhiteSpace(body),
                                        New StringContent("", Encoding.UTF8, "application/json"),
                                        New StringContent(body, Encoding.UTF8, "application/json"))
        Return client.PostAsync(url, content).Result
    End Function
    Public Function Post(url As String, content As HttpContent) As HttpResponseMessage
        Return client.PostAsync(url, content).Result
    End Function
    Public Function Put(url As String, bytes As Byte()) As HttpResponseMessage
        Dim content = New ByteArrayContent(bytes)
        Return client.PutAsync(url, content).Result
    End Function
    Public Function [Get](url As String) As HttpResponseMessage
        Return client.GetAsync(url).Result
    End Function
    Public Function GetString(url As String) As String
        Dim resp = client.GetAsync(url).Result
        resp.EnsureSuccessStatusCode()
        Return resp.Content.ReadAsStringAsync().Result
    End Function
    Public Function GetJson(url As String) As JsonDocument
        Dim json As String = GetString(url)
        ' An empty body gives an empty object, so callers get a document with no properties
        ' instead of a parse exception.
        If String.IsNullOrWhiteSpace(json) Then
            Return JsonDocument.Parse("{}")
        End If
        Return JsonDocument.Parse(json)
    End Function
    ''' <summary>
    ''' Does not check the status code, so an error body is parsed like any other.
    ''' </summary>
    Public Function ParseJson(resp As HttpResponseMessage) As JsonDocument
        Dim json = resp.Content.ReadAsStringAsync().Result
        If String.IsNullOrWhiteSpace(json) Then Return JsonDocument.Parse("{}")
        Return JsonDocument.Parse(json)
    End Function
    Public Function GetBytes(url As String) As Byte()
        Dim resp = client.GetAsync(url).Result
        resp.EnsureSuccessStatusCode()
        Return resp.Content.ReadAsByteArrayAsync().Result
    End Function
End Class
End Namespace
