' Wraps an Atlassian HTTP client to call the Jira REST API for worklogs, issue reads, remote
' links, custom fields and issue creation. Each method builds a relative path and a payload, hands
' them to the shared client, and reads back only the JSON value it needs. Worklog calls use API
' version 2, while issue calls use version 3. The client is created in the constructor and
' released by Dispose, so no method should be called after disposal.
Imports GarbeBex.Jira.Atlassian
Imports System.Net.Http
Imports System.Text.Json

Namespace Jira
Public Class JiraClient
    Implements IDisposable

    Private ReadOnly _http As AtlassianHttpClient

    ''' <summary>
    ''' Builds the single underlying client from the site address and the email and token
    ''' credentials, and every method shares it.
    ''' </summary>
    Sub New(baseUrl As String, email As String, apiToken As String)
        _http = New AtlassianHttpClient(baseUrl, email, apiToken)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
    End Sub

    ''' <summary>
    ''' Passes the call through to the wrapped client and returns the raw response body.
    ''' </summary>
    Public Async Function PostAsync(url As String, content As HttpContent) As Task(Of String)
        Return Await _http.PostAsync(url, content)
    End Function

    Public Async Function PutAsync(url As String, content As HttpContent) As Task(Of String)
        Return Await _http.PutAsync(url, content)
    End Function


    Public Async Function GetAsync(relativeUrl As String) As Task(Of String)
        Return Await _http.GetAsync(relativeUrl)
    End Function


    Public Async Function AddWorklogAsync(
    issueKey As String,
    timeSpent As String,
    started As Date,
    comment As String
) As Task(Of String)

        Dim url = $"/rest/api/2/issue/{issueKey}/worklog"

        ' The started value is written as local time to the millisecond, followed by the offset
        ' with its colon removed, so an offset of +02:00 becomes +0200.
        Dim payload = New Dictionary(Of String, Object) From {
        {"timeSpent", timeSpent},
        {"started", started.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & started.ToString("zzz", Globalization.CultureInfo.InvariantCulture).Replace(":", "")},
        {"comment", comment}
    }

        Dim json = JsonSerializer.Serialize(payload)


        Dim response = Await _http.PostAsync(url, json)

        'Response contains JSON 'worklog' object
        Using doc = JsonDocument.Parse(response)

            ' Returns the new worklog's id so it can later be passed to DeleteWorklogAsync.
            ' GetProperty throws if the response has no id.
            Return doc.RootElement.GetProperty("id").GetString()
        End Using

    End Function


    Public Async Function DeleteWorklogAsync(
        issueKey As String,
        worklogId As String
    ) As Task

        ' A blank id means there is nothing to delete, so the call does nothing rather than send a
        ' request to the worklog collection path.
        If String.IsNullOrWhiteSpace(worklogId) Then
            Return
        End If

        Dim url As String = $"/rest/api/2/issue/{issueKey}/worklog/{worklogId}"

        Try
            Await _http.DeleteAsync(url)
        Catch ex As Exception
            Throw

        End Try

    End Function


    ' GET ISSUE
    Public Async Function GetIssueAsync(issueKey As String) As Task(Of JsonDocument)

        ' Requests only the issuelinks and webLinks fields. The returned JsonDocument must be
        ' disposed by the caller.
        Dim response = Await _http.GetAsync($"/rest/api/3/issue/{issueKey}?fields=issuelinks,webLinks")
        Return JsonDocument.Parse(response)

    End Function

    Public Async Function AddRemoteLinkAsync(
    issueKey As String,
    url As String,
    title As String
) As Task

        ' The remote link body nests url and title inside an "object" member, and the brackets
        ' escape the keyword.
        Dim payload = New With {
        .[object] = New With {.url = url, .title = title}
    }

        Await _http.PostAsync($"/rest/api/3/issue/{issueKey}/remotelink", payload)

    End Function


    Public Async Function SetCustomFieldAsync(
    issueKey As String,
    customFieldId As String,
    value As String
) As Task

        ' The field id is used as a dictionary key because it is only known at run time and cannot
        ' be an anonymous-type member name.
        Dim fields As New Dictionary(Of String, Object) From {
        {customFieldId, value}
    }

        Dim payload = New With {.fields = fields}

        Await _http.PutAsync($"/rest/api/3/issue/{issueKey}", payload)

    End Function


    Public Async Function CreateInitiativeAsync(
    projectKey As String,
    summary As String,
    description As String,
    initiativeIssueTypeId As String
) As Task(Of String)

        ' The description is sent in Atlassian Document Format as a doc holding one paragraph. A
        ' null or empty description leaves that paragraph with no text nodes.
        Dim payload = New With {
        .fields = New With {
            .project = New With {.key = projectKey},
            .summary = summary,
            .description = New With {
                .[type] = "doc",
                .version = 1,
                .content = New Object() {
                    New With {
                        .[type] = "paragraph",
                        .content = If(String.IsNullOrEmpty(description),
                                      New Object() {},
                                      New Object() {New With {.[type] = "text", .[text] = description}})
                    }
                }
            },
            .issuetype = New With {.id = initiativeIssueTypeId}
        }
    }

        Dim response = Await _http.PostAsync("/rest/api/3/issue", payload)

        Using doc = JsonDocument.Parse(response)

            ' Returns the created issue's key rather than its numeric id.
            Return doc.RootElement.GetProperty("key").GetString()
        End Using

    End Function


End Class

End Namespace
