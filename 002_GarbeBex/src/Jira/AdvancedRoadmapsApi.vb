Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports GarbeBex.Jira.Domain

Namespace Jira
    ''' <summary>
    ''' Wrapper for Jira Advanced Roadmaps REST API endpoints
    ''' </summary>
    Public Class AdvancedRoadmapsApi
        Private ReadOnly _client As JiraClient

        ''' <summary>
        ''' Initializes a new instance of the AdvancedRoadmapsApi
        ''' </summary>
        ''' <param name="client">JiraClient instance</param>
        Public Sub New(client As JiraClient)
            ' There is no null check here, so a Nothing client only fails on the first request.
            _client = client
        End Sub

        ''' <summary>
        ''' Represents a worklog entry
        ''' </summary>
        Public Class JiraWorklog
            ''' <summary>
            ''' This is a plain data holder filled by GetWorklogsAsync. Author holds the display
            ''' name, not an account ID.
            ''' </summary>
            Public Property Author As String
            Public Property TimeSpentSeconds As Integer
            Public Property Started As DateTime
            Public Property Comment As String
        End Class

        ''' <summary>
        ''' Gets worklogs for an issue
        ''' </summary>
        ''' <param name="issueKey">Jira issue key (e.g. PROJ-123)</param>
        ''' <returns>List of worklogs</returns>
        Public Async Function GetWorklogsAsync(issueKey As String) As Task(Of List(Of JiraWorklog))
            Dim endpoint = $"rest/api/2/issue/{issueKey}/worklog"
            Dim response = Await _client.GetAsync(endpoint)
            Using json = JsonDocument.Parse(response)
            ' GetProperty throws KeyNotFoundException when the response has no "worklogs"
            ' property. An empty array gives an empty list.
            Dim worklogsJson = json.RootElement.GetProperty("worklogs")

            Dim worklogs = New List(Of JiraWorklog)()
            For Each worklogElem In worklogsJson.EnumerateArray()
                ' Author, timeSpentSeconds and started are required on every entry. If any is
                ' missing the whole call throws and no partial list is returned, and
                ' timeSpentSeconds must fit in an Int32.
                Dim worklog = New JiraWorklog With {
                    .Author = worklogElem.GetProperty("author").GetProperty("displayName").GetString(),
                    .TimeSpentSeconds = worklogElem.GetProperty("timeSpentSeconds").GetInt32(),
                    .Started = worklogElem.GetProperty("started").GetDateTime(),
                    .Comment = If(worklogElem.TryGetProperty("comment", Nothing), worklogElem.GetProperty("comment").GetString(), "")
                }
                worklogs.Add(worklog)
            Next

            Return worklogs
            End Using
        End Function

        ''' <summary>
        ''' Gets all plans.
        ''' </summary>
        ''' <returns>List of roadmap plans.</returns>
        Public Async Function GetPlansAsync() As Task(Of List(Of RoadmapPlan))
            Dim response = Await _client.GetAsync("rest/portfolio/1.0/plan")
            ' Case-insensitive matching lets camelCase JSON names bind to the Pascal-case
            ' properties. A body of JSON null returns Nothing rather than an empty list.
            Return Json.JsonSerializer.Deserialize(Of List(Of RoadmapPlan))(response,
                                                                            New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        End Function

        ''' <summary>
        ''' Gets details for a specific plan.
        ''' </summary>
        ''' <param name="planId">The plan ID.</param>
        ''' <returns>Details of the roadmap plan.</returns>
        Public Async Function GetPlanDetailsAsync(planId As Long) As Task(Of RoadmapPlanDetails)
            Dim response = Await _client.GetAsync($"rest/portfolio/1.0/plan/{planId}")
            ' A body of JSON null returns Nothing rather than throwing.
            Return Json.JsonSerializer.Deserialize(Of RoadmapPlanDetails)(response,
                                                                           New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        End Function

        ''' <summary>
        ''' Gets the scope (issues) for a specific plan.
        ''' </summary>
        ''' <param name="planId">The plan ID.</param>
        ''' <returns>List of roadmap issues.</returns>
        Public Async Function GetPlanScopeAsync(planId As Long) As Task(Of List(Of RoadmapIssue))
            Dim response = Await _client.GetAsync($"rest/portfolio/1.0/plan/{planId}/scope")
            ' Uses the same case-insensitive binding as the plan calls. A body of JSON null
            ' returns Nothing rather than an empty list.
            Return Json.JsonSerializer.Deserialize(Of List(Of RoadmapIssue))(response,
                                                                              New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        End Function

        ''' <summary>
        ''' Gets all teams.
        ''' </summary>
        ''' <returns>List of roadmap teams.</returns>
        Public Async Function GetTeamsAsync() As Task(Of List(Of RoadmapTeam))
            Dim response = Await _client.GetAsync("rest/portfolio/1.0/team")
            Return Json.JsonSerializer.Deserialize(Of List(Of RoadmapTeam))(response,
                                                                             New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        End Function

        ''' <summary>
        ''' Create a new subtask under a given parent issue
        ''' </summary>
        ''' <param name="parentKey">The key of the parent issue</param>
        ''' <param name="projectKey">The project key for the new subtask</param>
        ''' <param name="summary">Summary (title) of the new subtask</param>
        ''' <param name="assigneeAccountId">Optional: assignee account ID for the new subtask</param>
        ''' <param name="originalEstimateSeconds">Optional: original estimate in seconds for the new subtask</param>
        ''' <returns>The key of the newly created subtask</returns>
        Public Async Function CreateSubTaskAsync(parentKey As String,
                                                 projectKey As String,
                                                 summary As String,
                                                 assigneeAccountId As String,
                                                 originalEstimateSeconds As Integer?) As Task(Of String)

            Dim endpoint As String = "rest/api/2/issue"

            ' Build the "fields" object
            Dim fields As New Dictionary(Of String, Object) From {
                {"project", New Dictionary(Of String, Object) From {
                    {"key", projectKey}
                }},
                {"parent", New Dictionary(Of String, Object) From {
                    {"key", parentKey}
                }},
                {"summary", summary},
                {"issuetype", New Dictionary(Of String, Object) From {
                    {"name", "Sub-task"}
                }}
            }

            ' Nothing or an empty string leaves the assignee field out of the request rather than
            ' sending an empty account ID.
            If Not String.IsNullOrEmpty(assigneeAccountId) Then
                fields("assignee") = New Dictionary(Of String, Object) From {
                    {"accountId", assigneeAccountId}
                }
            End If

            ' The estimate goes out as raw seconds, so 9000 means 2h 30m. Zero is still sent; only
            ' Nothing leaves the field out.
            If originalEstimateSeconds.HasValue Then
                ' The value is boxed as Integer, so it serializes as a JSON number, not a string.
                fields("timeoriginalestimate") = originalEstimateSeconds.Value
            End If

            Dim payload As New Dictionary(Of String, Object) From {
                {"fields", fields}
            }

            ' Serialize
            Dim jsonString As String = JsonSerializer.Serialize(payload)
            ' The body is sent as UTF-8 with an application/json content type.
            Dim content As New StringContent(jsonString, Encoding.UTF8, "application/json")

            ' Send POST
            Dim responseJson As String = Await _client.PostAsync(endpoint, content)
            Dim newIssueKey As String = Nothing

            ' An empty or Nothing body skips the error checks entirely.
            If Not String.IsNullOrEmpty(responseJson) Then
                Try
                    Using doc As JsonDocument = JsonDocument.Parse(responseJson)
                        Dim root = doc.RootElement
                        ' Check for errorMessages
                        If root.TryGetProperty("errorMessages", Nothing) Then
                            Dim errorMessages = root.GetProperty("errorMessages")
                            ' Messages are joined with ", ", so ["A","B"] becomes "Jira error: A,
                            ' B".
                            Dim errorText = String.Join(", ", errorMessages.EnumerateArray().Select(Function(e) e.GetString()))
                            Throw New ApplicationException("Jira error: " & errorText)
                        End If

                        ' Check for "errors" object
                        If root.TryGetProperty("errors", Nothing) Then
                            Dim errorsObj = root.GetProperty("errors")
                            ' An empty "errors" object such as {} counts as no error.
                            If errorsObj.EnumerateObject().Any() Then
                                ' e.g.  {"issuetype":"something wrong"}
                                Dim errorsText = String.Join(", ",
                                                             errorsObj.EnumerateObject().
                                                             Select(Function(e)
                                                                        ' GetString throws when a value is not a JSON
                                                                        ' string, so this only formats errors whose values
                                                                        ' are all strings.
                                                                        Return $"{e.Name}: {e.Value.GetString()}"
                                                                    End Function))
                                Throw New ApplicationException("Jira error: " & errorsText)
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Not fatal
                End Try
            End If

            ' If no error, parse out the key
            Using doc2 As JsonDocument = JsonDocument.Parse(responseJson)
                ' The body is parsed a second time whether or not the checks above ran. An empty
                ' body makes Parse throw, and a body without "key" throws KeyNotFoundException
                ' instead of returning Nothing.
                newIssueKey = doc2.RootElement.GetProperty("key").GetString()
            End Using

            Return newIssueKey
        End Function

        ''' <summary>
        ''' Update the time tracking for an existing issue/subtask
        ''' </summary>
        ''' <param name="issueKey">Issue/subtask key</param>
        ''' <param name="originalEstimate">New original estimate (e.g. "2h 30m"). Can be Nothing to skip.</param>
        ''' <param name="remainingEstimate">New remaining estimate (e.g. "1h"). Can be Nothing to skip.</param>
        Public Async Function UpdateTimeTrackingAsync(issueKey As String,
                                                      originalEstimate As String,
                                                      remainingEstimate As String) As Task

            Dim endpoint As String = $"rest/api/2/issue/{issueKey}"

            ' Build time tracking object
            Dim timeTrackingDict As New Dictionary(Of String, Object) From {
                {"originalEstimate", originalEstimate},
                {"remainingEstimate", remainingEstimate}
            }

            ' Both keys are always sent. With default serializer options, a Nothing estimate is
            ' written as JSON null rather than left out of the object.
            Dim fields As New Dictionary(Of String, Object) From {
                {"timetracking", timeTrackingDict}
            }

            Dim payload As New Dictionary(Of String, Object) From {
                {"fields", fields}
            }

            Dim jsonString As String = JsonSerializer.Serialize(payload)
            Dim content As New StringContent(jsonString, Encoding.UTF8, "application/json")

            ' Use HTTP PUT to update
            Dim responseJson As String = Await _client.PutAsync(endpoint, content)

            ' An empty or Nothing body skips the error checks entirely, so a bodiless success
            ' response passes straight through.
            If Not String.IsNullOrEmpty(responseJson) Then
                Try
                    Using doc As JsonDocument = JsonDocument.Parse(responseJson)
                        Dim root = doc.RootElement
                        ' Check for errorMessages
                        If root.TryGetProperty("errorMessages", Nothing) Then
                            Dim errorMessages = root.GetProperty("errorMessages")
                            Dim errorText = String.Join(", ", errorMessages.EnumerateArray().Select(Function(e) e.GetString()))
                            Throw New ApplicationException("Jira error: " & errorText)
                        End If

                        ' Check for "errors" object
                        If root.TryGetProperty("errors", Nothing) Then
                            Dim errorsObj = root.GetProperty("errors")
                            If errorsObj.EnumerateObject().Any() Then
                                ' e.g.  {"issuetype":"something wrong"}
                                Dim errorsText = String.Join(", ",
                                                             errorsObj.EnumerateObject().
                                                             Select(Function(e)
                                                                        Return $"{e.Name}: {e.Value.GetString()}"
                                                                    End Function))
                                Throw New ApplicationException("Jira error: " & errorsText)
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Not fatal
                End Try
            End If
        End Function

        ''' <summary>
        ''' Update the original estimate for an existing issue/subtask
        ''' </summary>
        ''' <param name="issueKey">Issue/subtask key</param>
        ''' <param name="seconds">New original estimate in seconds</param>
        Public Async Function UpdateOriginalEstimateAsync(issueKey As String,
                                                         seconds As Integer) As Task

            ' The estimate is sent as raw seconds under "timeoriginalestimate", so 5400 means 1h
            ' 30m.
            Dim endpoint As String = $"rest/api/2/issue/{issueKey}"

            ' Build fields object
            Dim fields As New Dictionary(Of String, Object) From {
                {"timeoriginalestimate", seconds}
            }

            Dim payload As New Dictionary(Of String, Object) From {
                {"fields", fields}
            }

            Dim jsonString As String = JsonSerializer.Serialize(payload)
            Dim content As New StringContent(jsonString, Encoding.UTF8, "application/json")

            ' Use HTTP PUT to update
            Dim responseJson As String = Await _client.PutAsync(endpoint, content)

            If Not String.IsNullOrEmpty(responseJson) Then
                Try
                    Using doc As JsonDocument = JsonDocument.Parse(responseJson)
                        Dim root = doc.RootElement
                        ' Check for errorMessages
                        If root.TryGetProperty("errorMessages", Nothing) Then
                            Dim errorMessages = root.GetProperty("errorMessages")
                            Dim errorText = String.Join(", ", errorMessages.EnumerateArray().Select(Function(e) e.GetString()))
                            Throw New ApplicationException("Jira error: " & errorText)
                        End If

                        ' Check for "errors" object
                        If root.TryGetProperty("errors", Nothing) Then
                            Dim errorsObj = root.GetProperty("errors")
                            If errorsObj.EnumerateObject().Any() Then
                                ' e.g.  {"issuetype":"something wrong"}
                                Dim errorsText = String.Join(", ",
                                                             errorsObj.EnumerateObject().
                                                             Select(Function(e)
                                                                        Return $"{e.Name}: {e.Value.GetString()}"
                                                                    End Function))
                                Throw New ApplicationException("Jira error: " & errorsText)
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Not fatal
                End Try
            End If
        End Function

        ''' <summary>
        ''' This is a pass-through to the client. Unlike the estimate methods, timeSpent is passed
        ''' as a string rather than as seconds.
        ''' </summary>
        Public Async Function AddWorklogAsync(issueKey As String, timeSpent As String, started As DateTime, comment As String) As Task(Of String)
            Return Await _client.AddWorklogAsync(issueKey, timeSpent, started, comment)
        End Function
    End Class
End Namespace
