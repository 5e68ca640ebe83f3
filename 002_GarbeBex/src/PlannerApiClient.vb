' Reads Microsoft Planner plans, buckets and tasks through Microsoft Graph and writes task changes
' back with ETag-guarded PATCH requests. The listing methods go through the GraphClient and parse
' its JSON document. RefreshTask and the PATCH writers use the raw HttpClient, so that client
' needs a base address for the relative "planner/..." paths to resolve. Each writer sends If-Match
' with the caller's ETag. On 412 it reloads the task with RefreshTask, which blocks on the HTTP
' call, then calls itself again with the reloaded ETag. LoadPlanContext chains the listing calls
' into one context for a group.
Imports System.Net.Http
Imports System.Text.Json

Public Class PlannerApiClient

    Private ReadOnly _http As HttpClient
    ''' <summary>
    ''' Used only by the listing methods, which read RootElement inside their Using blocks because
    ''' the returned document is disposed on leaving them.
    ''' </summary>
    Private ReadOnly _graph As GraphClient

    Public Sub New(http As HttpClient, graph As GraphClient)
        _http = http
        _graph = graph
    End Sub



    Public Function RefreshTask(taskId As String) As PlannerTask

        Dim resp = HttpGet("planner/tasks/" & taskId)

        Dim dict = Deserialize(resp.Body)

        Return New PlannerTask() With {
            .Id = dict("id")?.ToString(),
            .PlanId = dict("planId")?.ToString(),
            .BucketId = dict("bucketId")?.ToString(),
            .Title = dict("title")?.ToString(),
            .PercentComplete = CInt(dict("percentComplete")?.ToString()),
            .OrderHint = dict("orderHint")?.ToString(),
            .ETag = resp.Headers("ETag"),
            .Assignments = If(TypeOf dict("assignments") Is JsonElement, ExtractAssignments(DirectCast(dict("assignments"), JsonElement)), Nothing)
        }
    End Function


    ''' <summary>
    ''' Builds one entry per input entry, in the same order. It keeps the caller's
    ''' RemainingWorkHours and takes ActualWorkHours from the reloaded task by UPN, or 0 when that
    ''' UPN isn't assigned there. Lookup ignores case because ExtractAssignments builds the
    ''' dictionary with OrdinalIgnoreCase. freshTask.Assignments must not be Nothing, which
    ''' RefreshTask allows.
    ''' </summary>
    Private Function MergeActualsFromPlanner(freshTask As PlannerTask, dist As List(Of AssignmentDistribution)) As List(Of AssignmentDistribution)
        Dim merged As New List(Of AssignmentDistribution)

        For Each d In dist
            Dim upn = d.UPN
            Dim actual As Double = 0

            If freshTask.Assignments.ContainsKey(upn) Then
                actual = freshTask.Assignments(upn).ActualWorkHours
            End If

            merged.Add(New AssignmentDistribution() With {
              .UPN = upn,
              .ActualWorkHours = actual,
              .RemainingWorkHours = d.RemainingWorkHours
            })
        Next

        Return merged
    End Function


    Private Function Serialize(obj As Object) As String
        Return JsonSerializer.Serialize(obj)
    End Function

    ''' <summary>
    ''' Values typed as Object come back as JsonElement rather than strings or numbers, which is why
    ''' RefreshTask converts through ToString; the input "null" returns Nothing.
    ''' </summary>
    Private Function Deserialize(json As String) As Dictionary(Of String, Object)
        Return JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(json)
    End Function

    ''' <summary>
    ''' Waits synchronously on both the response and the body read. Only response headers are
    ''' copied, not content headers. A header with several values becomes one comma-joined string.
    ''' </summary>
    Private Function HttpGet(url As String) As HttpResponse
        Using resp = _http.GetAsync(url).Result
            Dim body = resp.Content.ReadAsStringAsync().Result

            Return New HttpResponse() With {
                .StatusCode = CInt(resp.StatusCode),
                .Body = body,
                .Headers = resp.Headers.ToDictionary(
                    Function(h) h.Key,
                    Function(h) String.Join(",", h.Value))
            }
        End Using
    End Function


    Private Function ExtractAssignments(assignJson As JsonElement) As Dictionary(Of String, PlannerAssignment)

        ' Keys compare case-insensitively, so two UPNs that differ only in case collapse to one
        ' entry, and the indexer assignment below lets the later one win. Input that isn't a JSON
        ' object gives an empty dictionary.
        Dim result As New Dictionary(Of String, PlannerAssignment)(StringComparer.OrdinalIgnoreCase)

        If assignJson.ValueKind <> JsonValueKind.Object Then
            Return result
        End If

        For Each prop In assignJson.EnumerateObject()
            Dim upn As String = prop.Name ' key is the UPN
            Dim pAssign As New PlannerAssignment()
            Dim assignValue = prop.Value

            ' Only orderHint is copied, and only when it is a string; other assignment fields keep
            ' their PlannerAssignment defaults.
            If assignValue.TryGetProperty("orderHint", Nothing) AndAlso
               assignValue.GetProperty("orderHint").ValueKind = JsonValueKind.String Then
                pAssign.OrderHint = assignValue.GetProperty("orderHint").GetString()
            End If

            result(upn) = pAssign
        Next

        Return result
    End Function

    ''' <summary>
    ''' Does nothing unless the add-in's Gdebug flag is on. The detail is appended through its
    ''' ToString.
    ''' </summary>
    Private Sub LogError(message As String, Optional detail As Object = Nothing)
        If Globals.ThisAddIn.Gdebug Then
            Dim msg = message
            If detail IsNot Nothing Then msg &= " | Details: " & detail.ToString()
            Add_dev_item.AppendLog(msg)
        End If
    End Sub

    Private Async Function HttpPatchAsync(url As String, headers As Dictionary(Of String, String), body As String) As Task(Of HttpResponse)
        Using req As New HttpRequestMessage(New HttpMethod("PATCH"), url)
            req.Content = New StringContent(body, System.Text.Encoding.UTF8, "application/json")
            For Each h In headers
                ' Content-Type can't go into request headers, so it replaces the content's type,
                ' matched in any letter case. The value must be a bare media type, since
                ' MediaTypeHeaderValue rejects parameters, and the replacement drops the charset
                ' that StringContent set.
                If h.Key.ToLower() = "content-type" Then
                    req.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(h.Value)
                Else
                    ' TryAddWithoutValidation skips format checks, so the ETag in If-Match is sent
                    ' as given; a header the collection refuses is dropped without error.
                    req.Headers.TryAddWithoutValidation(h.Key, h.Value)
                End If
            Next
            Using resp = Await _http.SendAsync(req)
                Dim respBody = Await resp.Content.ReadAsStringAsync()
                Return New HttpResponse() With {
                    .StatusCode = CInt(resp.StatusCode),
                    .Body = respBody,
                    .Headers = resp.Headers.ToDictionary(Function(h) h.Key, Function(h) String.Join(",", h.Value))
                }
            End Using
        End Using
    End Function

    Public Async Function GetPlans(groupId As String) As Task(Of List(Of Microsoft.Graph.Models.PlannerPlan))
        Dim url As String = $"groups/{groupId}/planner/plans"
        Using doc = Await _graph.GetAsync(url)
            Dim out As New List(Of Microsoft.Graph.Models.PlannerPlan)
            ' GetProperty throws KeyNotFoundException when "value" or a listed field is absent.
            ' Only the first page is read, unlike GetTasks.
            For Each el In doc.RootElement.GetProperty("value").EnumerateArray()
                Dim p As New Microsoft.Graph.Models.PlannerPlan With {
                    .Id = el.GetProperty("id").GetString(),
                    .Title = el.GetProperty("title").GetString(),
                    .Owner = el.GetProperty("owner").GetString()
                }
                out.Add(p)
            Next
            Return out
        End Using
    End Function

    Public Async Function GetBuckets(planId As String) As Task(Of List(Of Microsoft.Graph.Models.PlannerBucket))
        Dim url As String = $"planner/plans/{planId}/buckets"
        Using doc = Await _graph.GetAsync(url)
            Dim out As New List(Of Microsoft.Graph.Models.PlannerBucket)
            ' Same parsing as GetPlans: every field is required, and there is no paging.
            For Each el In doc.RootElement.GetProperty("value").EnumerateArray()
                Dim b As New Microsoft.Graph.Models.PlannerBucket With {
                    .Id = el.GetProperty("id").GetString(),
                    .Name = el.GetProperty("name").GetString(),
                    .PlanId = el.GetProperty("planId").GetString(),
                    .OrderHint = el.GetProperty("orderHint").GetString()
                }
                out.Add(b)
            Next
            Return out
        End Using
    End Function

    Public Async Function GetTasks(planId As String) As Task(Of List(Of PlannerTask))
        Dim url As String = $"planner/plans/{planId}/tasks"
        Dim result As New List(Of PlannerTask)

        Do
            Using doc = Await _graph.GetAsync(url)
                For Each el In doc.RootElement.GetProperty("value").EnumerateArray()

                    Dim t As New PlannerTask()
                    t.Id = el.GetProperty("id").GetString()
                    t.Title = el.GetProperty("title").GetString()
                    t.PlanId = el.GetProperty("planId").GetString()
                    t.BucketId = el.GetProperty("bucketId").GetString()
                    ' GetInt32 throws unless the value is a JSON number that fits Int32.
                    t.PercentComplete = el.GetProperty("percentComplete").GetInt32()
                    t.OrderHint = el.GetProperty("orderHint").GetString()
                    ' The ETag is taken from the body here, while RefreshTask takes it from the
                    ' response header.
                    t.ETag = el.GetProperty("@odata.etag").GetString()

                    If el.TryGetProperty("completedDateTime", Nothing) AndAlso
                       el.GetProperty("completedDateTime").ValueKind <> JsonValueKind.Null Then

                        ' DateTime.Parse uses the current culture and converts a Z or offset
                        ' suffix to local time.
                        t.CompletedDateTime = DateTime.Parse(el.GetProperty("completedDateTime").GetString())
                    End If

                    ' A task without assignments gets an empty case-insensitive dictionary, so
                    ' Assignments is never Nothing for tasks read here.
                    If el.TryGetProperty("assignments", Nothing) Then
                        t.Assignments = ExtractAssignments(el.GetProperty("assignments"))
                    Else
                        t.Assignments = New Dictionary(Of String, PlannerAssignment)(StringComparer.OrdinalIgnoreCase)
                    End If

                    result.Add(t)
                Next
                ' A longer list comes a page at a time, and Graph gives the full address of the next one.
                Dim nextLink As JsonElement
                url = If(doc.RootElement.TryGetProperty("@odata.nextLink", nextLink), nextLink.GetString(), Nothing)
            End Using
        Loop While url IsNot Nothing

        Return result
    End Function


    ''' <summary>
    ''' Buckets and Tasks start empty, so a group with no plans gives empty lists. Plans are handled
    ''' one after another, and each plan's buckets and tasks are appended to shared flat lists, told
    ''' apart by their PlanId.
    ''' </summary>
    Public Async Function LoadPlanContext(groupId As String) As Task(Of PlannerContext)
        Dim ctx As New PlannerContext() With {.Buckets = New List(Of Microsoft.Graph.Models.PlannerBucket), .Tasks = New List(Of PlannerTask)}
        ctx.Plans = Await GetPlans(groupId)

        For Each p In ctx.Plans
            Dim buckets = Await GetBuckets(p.Id)
            ctx.Buckets.AddRange(buckets)

            Dim tasks = Await GetTasks(p.Id)
            ctx.Tasks.AddRange(tasks)
        Next

        Return ctx
    End Function


    ''' <summary>
    ''' As an Async Sub, this returns to the caller at the first Await, so the caller can't wait for
    ''' the write or catch its exceptions. On 412 the task is reloaded synchronously and the call
    ''' repeats with the new ETag, and each further 412 repeats this again. Any status other than
    ''' 200 or 204 is logged.
    ''' </summary>
    Public Async Sub MarkTaskComplete(plannerTask As PlannerTask, etag As String)
        Dim body As New Dictionary(Of String, Object)
        body.Add("percentComplete", 100)
        Dim bodyStr = Serialize(body)
        Dim url = "planner/tasks/" & plannerTask.Id
        Dim headers As New Dictionary(Of String, String)
        headers.Add("If-Match", etag)
        headers.Add("Content-Type", "application/json")
        Dim resp As HttpResponse = Await HttpPatchAsync(url, headers, bodyStr)
        If resp.StatusCode = 412 Then
            Dim freshTask = RefreshTask(plannerTask.Id)
            MarkTaskComplete(freshTask, freshTask.ETag)
        ElseIf Not (resp.StatusCode = 200 Or resp.StatusCode = 204) Then
            LogError("Planner MarkTaskComplete failed", resp)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as MarkTaskComplete, with the caller's percent, but statuses other than 412 are
    ''' not logged.
    ''' </summary>
    Public Async Sub UpdatePercentComplete(plannerTask As PlannerTask, pct As Integer, etag As String)
        Dim body As New Dictionary(Of String, Object)
        body.Add("percentComplete", pct)
        Dim bodyStr = Serialize(body)
        Dim url = "planner/tasks/" & plannerTask.Id
        Dim headers As New Dictionary(Of String, String)
        headers.Add("If-Match", etag)
        headers.Add("Content-Type", "application/json")
        Dim resp As HttpResponse = Await HttpPatchAsync(url, headers, bodyStr)
        If resp.StatusCode = 412 Then
            Dim freshTask = RefreshTask(plannerTask.Id)
            UpdatePercentComplete(freshTask, pct, freshTask.ETag)
        End If
    End Sub


    Public Async Sub UpdateAssignments(plannerTask As PlannerTask,
                                   dist As List(Of AssignmentDistribution),
                                   percentComplete As Integer,
                                   etag As String)

        ' Build assignment payload
        Dim assignPayload As New Dictionary(Of String, Object)
        ' Only each entry's UPN goes into the payload. This dictionary compares keys with case, so
        ' an exact duplicate UPN in dist yields one entry.
        For Each d In dist
            Dim upn = d.UPN

            Dim entry As New Dictionary(Of String, Object)
            entry.Add("@odata.type", "#microsoft.graph.plannerAssignment")
            ' Every assignment gets the same fixed orderHint. assignedBy and assignedDateTime
            ' serialize as JSON null.
            entry.Add("orderHint", " !")
            entry.Add("assignedBy", Nothing)
            entry.Add("assignedDateTime", Nothing)

            assignPayload(upn) = entry
        Next

        ' Build JSON body
        Dim body As New Dictionary(Of String, Object)
        body.Add("assignments", assignPayload)
        ' Assignments and percentComplete go in one PATCH, so both pass or fail the same If-Match
        ' check.
        body.Add("percentComplete", percentComplete)

        Dim bodyStr = Serialize(body)
        Dim url = "planner/tasks/" & plannerTask.Id

        Dim headers As New Dictionary(Of String, String)
        headers.Add("If-Match", etag)
        headers.Add("Content-Type", "application/json")

        Dim resp = Await HttpPatchAsync(url, headers, bodyStr)

        ' 412 means the ETag is stale. The task is reloaded and the write is retried with the new
        ' ETag and the caller's percent, since the reloaded task reports no actual hours.
        If resp.StatusCode = 412 Then
            Dim freshTask = RefreshTask(plannerTask.Id)
            ' The merged list keeps the caller's UPNs in order, so the retry sends the same
            ' assignment keys.
            Dim mergedDist = MergeActualsFromPlanner(freshTask, dist)
            UpdateAssignments(freshTask, mergedDist, percentComplete, freshTask.ETag)

        ElseIf Not (resp.StatusCode = 200 Or resp.StatusCode = 204) Then
            LogError("Planner UpdateAssignments failed", resp)
        End If
    End Sub

    ''' <summary>
    ''' Follows the write-and-retry flow of UpdatePercentComplete for the task's orderHint; statuses
    ''' other than 412 are not logged.
    ''' </summary>
    Public Async Sub UpdateOrderHint(plannerTask As PlannerTask, newHint As String, etag As String)
        Dim body As New Dictionary(Of String, Object)
        body.Add("orderHint", newHint)

        Dim bodyStr = Serialize(body)
        Dim url = "planner/tasks/" & plannerTask.Id

        Dim headers As New Dictionary(Of String, String)
        headers.Add("If-Match", etag)
        headers.Add("Content-Type", "application/json")
        Dim resp As HttpResponse = Await HttpPatchAsync(url, headers, bodyStr)
        If resp.StatusCode = 412 Then
            Dim freshTask = RefreshTask(plannerTask.Id)
            UpdateOrderHint(freshTask, newHint, freshTask.ETag)
        End If
    End Sub

End Class
