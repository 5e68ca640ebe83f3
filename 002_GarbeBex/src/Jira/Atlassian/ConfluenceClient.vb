Imports System.Threading.Tasks
Imports System.Text.Json

Imports GarbeBex.Jira.Atlassian

Namespace Jira.Atlassian
Public Class ConfluenceClient
    Implements IDisposable

    ''' <summary>
    ''' Created once per instance and shared by every request method; this class owns it and
    ''' releases it in Dispose.
    ''' </summary>
    Private ReadOnly _http As AtlassianHttpClient

    Public Sub New(baseUrl As String, email As String, apiToken As String)
        _http = New AtlassianHttpClient(baseUrl, email, apiToken)
    End Sub

    ''' <summary>
    ''' The limit goes into the query string unchanged, so zero or negative values reach the server
    ''' without any check here.
    ''' </summary>
    Public Async Function GetSpacesAsync(Optional limit As Integer = 200) As Task(Of JsonDocument)
        Dim json = Await _http.GetAsync($"/rest/api/space?limit={limit}")
        ' Parsing the raw response text throws a JsonException if the server returns something
        ' that is not JSON.
        Return JsonDocument.Parse(json)
    End Function

    ''' <summary>
    ''' The caller owns the returned JsonDocument and must dispose it.
    ''' </summary>
    Public Async Function CreateSpaceAsync(spaceKey As String, name As String, description As String) As Task(Of JsonDocument)
        ' With no naming policy, the anonymous property names serialize exactly as written.
        Dim body = New With {
            .key = spaceKey,
            .name = name,
            .description = New With {.plain = New With {.value = description, .representation = "plain"}}
        }
        ' The nested description object carries the value together with its representation.
        Dim json = Await _http.PostAsync("/rest/api/space", body)
        Return JsonDocument.Parse(json)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the only HTTP client this instance created.
        _http.Dispose()
    End Sub
End Class
End Namespace
