' Stands in for the remote services the add-in calls over HTTP: Microsoft Graph (Planner plans, buckets and
' tasks), Azure DevOps REST (projects, work items) and Jira + Confluence REST (myself, issues,
' remote links, custom field options, spaces). One HttpListener on 127.0.0.1 serves the paths the add-in sends
' (Graph under /v1.0/, Azure DevOps under /{organization}/, Jira and Confluence under /rest/) from one
' in-memory store read from a seed file, applies what it is sent and records every request.
'
'   mono Servers.exe --port N --seed seed.json [--out state.json]
'
' The seed (see seed.example.json) holds the sections "graph" (tokens, plans, buckets, tasks; pageSize pages the lists),
' "azureDevOps" (pats, projects, workItems) and "jira" (users with email and token, projects, issues, fields,
' spaces). A wrong bearer token or Basic credential gets 401; a Planner PATCH whose If-Match differs from the
' task's current ETag gets 412. The server stops when its standard input closes, and then writes {"store":..., "requests":[...]} to the --out file.
Module Servers

    Private Delegate Function Handler(req As HttpListenerRequest, body As String, m As Match) As Reply

    Private Class Route
        Public Method As String
        Public Pattern As Regex
        ''' <summary>Store section ("graph", "azureDevOps", "jira"): picks the credential check and the error shape.</summary>
        Public Service As String
        Public Run As Handler
    End Class

    Private Class Reply
        Public Status As Integer
        Public Body As JsonNode
        Public ETag As String
    End Class

    Private _store As JsonObject
    Private ReadOnly _requests As New JsonArray()
    Private ReadOnly _routes As New List(Of Route)
    Private ReadOnly _stop As New Threading.ManualResetEvent(False)
    Private _listener As HttpListener

    Function Main(args As String()) As Integer
        Dim port = Arg(args, "--port"), seed = Arg(args, "--seed"), outPath = Arg(args, "--out")
        If port Is Nothing OrElse seed Is Nothing Then
            Console.Error.WriteLine("usage: Servers.exe --port N --seed seed.json [--out state.json]")
            Return 2
        End If
        _store = JsonNode.Parse(File.ReadAllText(seed)).AsObject()
        AddRoutes()

        _listener = New HttpListener()
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        Dim stdinWatch As New Threading.Thread(Sub()
                                                   Console.In.ReadToEnd()
                                                   _stop.Set()
                                               End Sub) With {.IsBackground = True}
        stdinWatch.Start()
        Console.WriteLine($"Servers ready on http://127.0.0.1:{port}/")
        Console.Out.Flush()

        ' Requests are served one at a time on this thread, so the store needs no lock.
        Do
            Dim pending = _listener.BeginGetContext(Nothing, Nothing)
            If Threading.WaitHandle.WaitAny({pending.AsyncWaitHandle, _stop}) = 1 Then Exit Do
            Try
                Serve(_listener.EndGetContext(pending))
            Catch ex As Exception
                ' e.g. a response the listener already answered itself (411 for a bodiless POST).
                Console.Error.WriteLine(ex.Message)
            End Try
        Loop
        _listener.Close()

        If outPath IsNot Nothing Then
            Dim state As New JsonObject From {{"store", _store}, {"requests", _requests}}
            File.WriteAllText(outPath, state.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
        End If
        Console.WriteLine("Servers stopped")
        Return 0
    End Function

    Private Function Arg(args As String(), name As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
    End Function

    Private Sub AddRoutes()
        ' Microsoft Graph (PlannerApiClient, GraphClient)
        Add("GET", "^/v1\.0/groups/([^/]+)/planner/plans$", "graph", AddressOf GetPlans)
        Add("GET", "^/v1\.0/planner/plans/([^/]+)/(buckets|tasks)$", "graph", AddressOf GetPlanItems)
        Add("GET", "^/v1\.0/planner/tasks/([^/]+)$", "graph", AddressOf GetPlannerTask)
        Add("PATCH", "^/v1\.0/planner/tasks/([^/]+)$", "graph", AddressOf PatchPlannerTask)
        ' Azure DevOps (Ribbon1.AzureDevOpsPush PushToAzureDevOpsAsync); {organization}/ is optional
        Add("GET", "^(?:/[^/]+)?/_apis/projects$", "azureDevOps", AddressOf GetProjects)
        Add("PATCH", "^(?:/[^/]+)?/([^/]+)/_apis/wit/workitems/(\d+)$", "azureDevOps", AddressOf UpdateWorkItem)
        Add("PATCH", "^(?:/[^/]+)?/([^/]+)/_apis/wit/workitems/\$([^/]+)$", "azureDevOps", AddressOf CreateWorkItem)
        ' Jira (JiraClient, SyncEngine, JiraWorkType*) and Confluence (ConfluenceClient)
        Add("GET", "^/rest/api/3/myself$", "jira", AddressOf GetMyself)
        Add("POST", "^/rest/api/3/issue$", "jira", AddressOf CreateIssue)
        Add("GET", "^/rest/api/3/issue/([^/]+)$", "jira", AddressOf GetIssue)
        Add("PUT", "^/rest/api/3/issue/([^/]+)$", "jira", AddressOf EditIssue)
        Add("POST", "^/rest/api/3/issue/([^/]+)/remotelink$", "jira", AddressOf AddRemoteLink)
        Add("GET", "^/rest/api/3/issue/([^/]+)/remotelink$", "jira", AddressOf GetRemoteLinks)
        Add("GET", "^/rest/api/3/field/([^/]+)/context$", "jira", AddressOf GetFieldValues)
        Add("GET", "^/rest/api/space$", "jira", AddressOf GetSpaces)
        Add("POST", "^/rest/api/space$", "jira", AddressOf CreateSpace)
    End Sub

    Private Sub Add(method As String, pattern As String, service As String, run As Handler)
        _routes.Add(New Route With {.Method = method, .Pattern = New Regex(pattern), .Service = service, .Run = run})
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim body As String
        Using reader As New StreamReader(req.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim path = req.RawUrl.Split("?"c)(0)
        Dim route = _routes.FirstOrDefault(Function(r) r.Method = req.HttpMethod AndAlso r.Pattern.IsMatch(path))

        Dim reply As Reply
        Try
            If route Is Nothing Then
                reply = Failure("", 404, $"No route for {req.HttpMethod} {path}")
            ElseIf Not Authorized(route.Service, req.Headers("Authorization")) Then
                reply = Failure(route.Service, 401, "Missing or wrong credentials.")
            Else
                reply = route.Run(req, body, route.Pattern.Match(path))
            End If
        Catch ex As Exception
            reply = Failure(If(route?.Service, ""), 400, ex.Message)
        End Try

        Dim headers As New JsonObject()
        For Each name In req.Headers.AllKeys
            headers(name) = req.Headers(name)
        Next
        _requests.Add(New JsonObject From {{"method", req.HttpMethod}, {"url", req.RawUrl}, {"headers", headers},
                                           {"body", body}, {"status", reply.Status}})

        Dim resp = ctx.Response
        resp.StatusCode = reply.Status
        If reply.ETag IsNot Nothing Then resp.AddHeader("ETag", reply.ETag)
        If reply.Body IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(reply.Body.ToJsonString())
            resp.ContentType = "application/json; charset=utf-8"
            resp.ContentLength64 = bytes.Length
            resp.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        resp.Close()
    End Sub

    ' ---------------------------------------------------------------- store helpers

    ''' <summary>The object <paramref name="name"/> of <paramref name="parent"/>, created empty when there is none.</summary>
    Private Function Child(parent As JsonObject, name As String) As JsonObject
        Dim obj = TryCast(parent(name), JsonObject)
        If obj Is Nothing Then
            obj = New JsonObject()
            parent(name) = obj
        End If
        Return obj
    End Function

    ''' <summary>The list <paramref name="name"/> of a store section, created empty when the seed has none.</summary>
    Private Function Items(section As String, name As String) As JsonArray
        Return ListOf(Child(_store, section), name)
    End Function

    ''' <summary>The list <paramref name="name"/> of <paramref name="parent"/>, created empty when there is none.</summary>
    Private Function ListOf(parent As JsonObject, name As String) As JsonArray
        Dim list = TryCast(parent(name), JsonArray)
        If list Is Nothing Then
            list = New JsonArray()
            parent(name) = list
        End If
        Return list
    End Function

    ''' <summary>Text of a JSON value: strings as they are, numbers as written, Nothing for null or absent.</summary>
    Private Function TextOf(node As JsonNode) As String
        If node Is Nothing Then Return Nothing
        Return If(node.GetValueKind() = JsonValueKind.String, node.GetValue(Of String)(), node.ToJsonString())
    End Function

    Private Function Find(list As JsonArray, prop As String, value As String) As JsonObject
        Return list.OfType(Of JsonObject)().FirstOrDefault(Function(o) String.Equals(TextOf(o(prop)), value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function Matching(list As JsonArray, prop As String, value As String) As JsonArray
        Return New JsonArray(list.OfType(Of JsonObject)().Where(Function(o) TextOf(o(prop)) = value).Select(Function(o) o.DeepClone()).ToArray())
    End Function

    Private Function NextNumber(values As IEnumerable(Of String), first As Long) As Long
        Dim n As Long, max = first - 1
        For Each v In values
            If Long.TryParse(v, n) AndAlso n > max Then max = n
        Next
        Return max + 1
    End Function

    Private Function Arg(m As Match, group As Integer) As String
        Return Uri.UnescapeDataString(m.Groups(group).Value)
    End Function

    Private Function Ok(body As JsonNode, Optional status As Integer = 200) As Reply
        Return New Reply With {.Status = status, .Body = body}
    End Function

    Private Function Failure(service As String, status As Integer, message As String) As Reply
        Dim body As JsonNode
        Select Case service
            Case "graph"
                body = New JsonObject From {{"error", New JsonObject From {{"code", CType(status, HttpStatusCode).ToString()}, {"message", message}}}}
            Case "azureDevOps"
                body = New JsonObject From {{"message", message}}
            Case Else
                body = New JsonObject From {{"errorMessages", New JsonArray(JsonValue.Create(message))}, {"errors", New JsonObject()}}
        End Select
        Return New Reply With {.Status = status, .Body = body}
    End Function

    Private Function BasicCredential(header As String) As String
        If header Is Nothing OrElse Not header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim()))
    End Function

    Private Function JiraUser(header As String) As JsonObject
        Dim credential = BasicCredential(header)
        Return Items("jira", "users").OfType(Of JsonObject)().FirstOrDefault(Function(u) credential = TextOf(u("email")) & ":" & TextOf(u("token")))
    End Function

    Private Function Authorized(service As String, header As String) As Boolean
        Select Case service
            Case "graph"
                If header Is Nothing OrElse Not header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return False
                ' A bearer token passes here when it equals one listed in the seed. Microsoft
                ' Graph itself validates the access token's signature, expiry and granted
                ' permissions, and none of these is checked here.
                Return Items("graph", "tokens").Any(Function(t) TextOf(t) = header.Substring(7).Trim())
            Case "azureDevOps"
                ' A PAT goes as the password of Basic credentials; the user name is not checked.
                Dim credential = BasicCredential(header)
                If credential Is Nothing OrElse Not credential.Contains(":") Then Return False
                Return Items("azureDevOps", "pats").Any(Function(t) TextOf(t) = credential.Substring(credential.IndexOf(":"c) + 1))
            Case Else ' "jira"
                Return JiraUser(header) IsNot Nothing
        End Select
    End Function

    ' ---------------------------------------------------------------- Microsoft Graph

    Private Function NewETag() As String
        Return $"W/""{Guid.NewGuid():N}"""
    End Function

    Private Function GetPlans(req As HttpListenerRequest, body As String, m As Match) As Reply
        Return Ok(New JsonObject From {{"value", Matching(Items("graph", "plans"), "owner", Arg(m, 1))}})
    End Function

    ''' <summary>A plan's buckets or tasks; with "pageSize" in the graph seed, that many at a time, the rest at "@odata.nextLink".</summary>
    Private Function GetPlanItems(req As HttpListenerRequest, body As String, m As Match) As Reply
        If Find(Items("graph", "plans"), "id", Arg(m, 1)) Is Nothing Then Return Failure("graph", 404, "The plan does not exist.")
        Dim all = Matching(Items("graph", m.Groups(2).Value), "planId", Arg(m, 1))
        Dim pageSize = Child(_store, "graph")("pageSize")
        If pageSize Is Nothing Then Return Ok(New JsonObject From {{"value", all}})
        ' The $skiptoken here is a plain item offset, parsed as a number. Graph's skip tokens are
        ' opaque values that are meant to be followed through @odata.nextLink, not parsed.
        Dim skip = CInt(If(req.QueryString("$skiptoken"), "0")), size = pageSize.GetValue(Of Integer)()
        Dim page As New JsonObject From {{"value", New JsonArray(all.Skip(skip).Take(size).Select(Function(i) i.DeepClone()).ToArray())}}
        If skip + size < all.Count Then page("@odata.nextLink") = $"{req.Url.GetLeftPart(UriPartial.Path)}?$skiptoken={skip + size}"
        Return Ok(page)
    End Function

    Private Function GetPlannerTask(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim task = Find(Items("graph", "tasks"), "id", Arg(m, 1))
        If task Is Nothing Then Return Failure("graph", 404, "The task does not exist.")
        Return New Reply With {.Status = 200, .Body = task.DeepClone(), .ETag = TextOf(task("@odata.etag"))}
    End Function

    Private Function PatchPlannerTask(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim task = Find(Items("graph", "tasks"), "id", Arg(m, 1))
        If task Is Nothing Then Return Failure("graph", 404, "The task does not exist.")
        If req.Headers("If-Match") <> TextOf(task("@odata.etag")) Then
            Return Failure("graph", 412, "The If-Match value does not match the task's current ETag.")
        End If
        Dim changes = JsonNode.Parse(body).AsObject()
        For Each change In changes
            If change.Key = "assignments" AndAlso change.Value IsNot Nothing Then
                ' Assignments merge per user: an object adds or replaces that user's assignment, null removes it.
                Dim assignments = Child(task, "assignments")
                For Each a In change.Value.AsObject()
                    If a.Value Is Nothing Then assignments.Remove(a.Key) Else assignments(a.Key) = a.Value.DeepClone()
                Next
            Else
                task(change.Key) = change.Value?.DeepClone()
            End If
        Next
        If changes.ContainsKey("percentComplete") Then
            task("completedDateTime") = If(task("percentComplete")?.GetValue(Of Integer)() = 100, JsonValue.Create(Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")), Nothing)
        End If
        Dim etag = NewETag()
        task("@odata.etag") = etag
        ' A Prefer: return=representation header is ignored here, so a PATCH always gets 204 with
        ' no body. Graph answers such a request with 200 and the updated task.
        Return New Reply With {.Status = 204, .ETag = etag}
    End Function

    ' ---------------------------------------------------------------- Azure DevOps

    Private Function GetProjects(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim projects = Items("azureDevOps", "projects")
        Return Ok(New JsonObject From {{"count", projects.Count}, {"value", projects.DeepClone()}})
    End Function

    ''' <summary>Applies JSON Patch operations on /fields/{name} (add, replace, remove) to a work item's fields.</summary>
    Private Function ApplyPatch(req As HttpListenerRequest, body As String, fields As JsonObject) As Reply
        If Not String.Equals(req.ContentType?.Split(";"c)(0).Trim(), "application/json-patch+json", StringComparison.OrdinalIgnoreCase) Then
            Return Failure("azureDevOps", 415, "Work items take application/json-patch+json.")
        End If
        Dim ops = JsonNode.Parse(body).AsArray()
        ' Operations on other paths, such as /relations/- for links, get 400 here, while Azure
        ' DevOps accepts them.
        If ops.Any(Function(op) Not TextOf(op("path")).StartsWith("/fields/")) Then
            Return Failure("azureDevOps", 400, "Only /fields/ paths are supported.")
        End If
        For Each op In ops
            Dim name = TextOf(op("path")).Substring("/fields/".Length)
            ' Every operation other than remove, test included, writes the value here. In Azure
            ' DevOps a test operation only compares the value and fails the request on a mismatch.
            If TextOf(op("op")) = "remove" Then fields.Remove(name) Else fields(name) = op("value")?.DeepClone()
        Next
        Return Nothing
    End Function

    Private Function UpdateWorkItem(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim project = Find(Items("azureDevOps", "projects"), "name", Arg(m, 1))
        If project Is Nothing Then Return Failure("azureDevOps", 404, $"The project '{Arg(m, 1)}' does not exist.")
        Dim item = Find(Items("azureDevOps", "workItems"), "id", Arg(m, 2))
        If item Is Nothing OrElse Not String.Equals(TextOf(item("fields")?("System.TeamProject")), TextOf(project("name")), StringComparison.OrdinalIgnoreCase) Then
            Return Failure("azureDevOps", 404, $"Work item {Arg(m, 2)} does not exist.")
        End If
        Dim failed = ApplyPatch(req, body, item("fields").AsObject())
        If failed IsNot Nothing Then Return failed
        item("rev") = If(item("rev")?.GetValue(Of Integer)(), 0) + 1
        Return Ok(item.DeepClone())
    End Function

    Private Function CreateWorkItem(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim project = Find(Items("azureDevOps", "projects"), "name", Arg(m, 1))
        If project Is Nothing Then Return Failure("azureDevOps", 404, $"The project '{Arg(m, 1)}' does not exist.")
        Dim workItems = Items("azureDevOps", "workItems")
        Dim fields As New JsonObject From {{"System.TeamProject", TextOf(project("name"))}, {"System.WorkItemType", Arg(m, 2)}}
        Dim failed = ApplyPatch(req, body, fields)
        If failed IsNot Nothing Then Return failed
        Dim item As New JsonObject From {{"id", NextNumber(workItems.Select(Function(i) TextOf(i("id"))), 1)}, {"rev", 1}, {"fields", fields}}
        workItems.Add(item)
        Return Ok(item.DeepClone())
    End Function

    ' ---------------------------------------------------------------- Jira and Confluence

    Private Function GetMyself(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim user = JiraUser(req.Headers("Authorization"))
        Return Ok(New JsonObject From {{"accountId", TextOf(user("accountId"))}, {"emailAddress", TextOf(user("email"))},
                                       {"displayName", TextOf(user("displayName"))}, {"active", True}})
    End Function

    Private Function FindIssue(key As String) As JsonObject
        Dim issues = Items("jira", "issues")
        Return If(Find(issues, "key", key), Find(issues, "id", key))
    End Function

    Private Function NoIssue() As Reply
        Return Failure("jira", 404, "Issue does not exist or you do not have permission to see it.")
    End Function

    Private Function CreateIssue(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim fields = TryCast(JsonNode.Parse(body)("fields"), JsonObject)
        Dim projectKey = TextOf(fields?("project")?("key"))
        If projectKey Is Nothing OrElse Not Items("jira", "projects").Any(Function(p) TextOf(p) = projectKey) Then
            Return New Reply With {.Status = 400, .Body = New JsonObject From {{"errorMessages", New JsonArray()},
                                   {"errors", New JsonObject From {{"project", "valid project is required"}}}}}
        End If
        Dim issues = Items("jira", "issues")
        Dim id = NextNumber(issues.Select(Function(i) TextOf(i("id"))), 10000).ToString()
        Dim key = projectKey & "-" & NextNumber(issues.Select(Function(i) TextOf(i("key"))).
                                                Where(Function(k) k.StartsWith(projectKey & "-")).
                                                Select(Function(k) k.Substring(projectKey.Length + 1)), 1)
        issues.Add(New JsonObject From {{"id", id}, {"key", key}, {"fields", fields.DeepClone()}})
        Return Ok(New JsonObject From {{"id", id}, {"key", key}, {"self", $"{req.Url.GetLeftPart(UriPartial.Authority)}/rest/api/3/issue/{id}"}}, 201)
    End Function

    Private Function GetIssue(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim issue = FindIssue(Arg(m, 1))
        If issue Is Nothing Then Return NoIssue()
        Dim result = issue.DeepClone().AsObject()
        result.Remove("remotelinks") ' served on their own
        Dim wanted = req.QueryString("fields")
        ' Names are matched literally here, so Jira's *all, *navigable or -name forms keep no
        ' field at all, where Jira would use them to select or exclude fields.
        If Not String.IsNullOrEmpty(wanted) AndAlso TypeOf result("fields") Is JsonObject Then
            ' ?fields=a,b returns only those fields.
            Dim names = wanted.Split(","c).Select(Function(n) n.Trim()).ToList()
            Dim fields = result("fields").AsObject()
            For Each name In fields.Select(Function(f) f.Key).Where(Function(n) Not names.Contains(n)).ToList()
                fields.Remove(name)
            Next
        End If
        Return Ok(result)
    End Function

    Private Function EditIssue(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim issue = FindIssue(Arg(m, 1))
        If issue Is Nothing Then Return NoIssue()
        ' Only the "fields" object is applied. An "update" object of set, add and remove
        ' operations, which Jira also accepts, is ignored here, yet the reply is still 204.
        Dim changes = TryCast(JsonNode.Parse(body)("fields"), JsonObject)
        If changes IsNot Nothing Then
            Dim fields = Child(issue, "fields")
            For Each change In changes
                fields(change.Key) = change.Value?.DeepClone()
            Next
        End If
        Return New Reply With {.Status = 204}
    End Function

    Private Function AddRemoteLink(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim issue = FindIssue(Arg(m, 1))
        If issue Is Nothing Then Return NoIssue()
        ' Remote links are kept, as sent and with an id, in a list of the issue's own, apart from its issue links.
        Dim links = ListOf(issue, "remotelinks")
        Dim link = JsonNode.Parse(body).AsObject()
        Dim id = NextNumber(links.Select(Function(l) TextOf(l("id"))), 10000)
        link("id") = id
        links.Add(link)
        Return Ok(New JsonObject From {{"id", id}, {"self", $"{req.Url.GetLeftPart(UriPartial.Authority)}/rest/api/3/issue/{Arg(m, 1)}/remotelink/{id}"}}, 201)
    End Function

    Private Function GetRemoteLinks(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim issue = FindIssue(Arg(m, 1))
        If issue Is Nothing Then Return NoIssue()
        Return Ok(If(issue("remotelinks")?.DeepClone(), New JsonArray()))
    End Function

    Private Function GetFieldValues(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim field = Find(Items("jira", "fields"), "id", Arg(m, 1))
        If field Is Nothing Then Return Failure("jira", 404, $"The custom field was not found: {Arg(m, 1)}")
        Dim values = If(field("values")?.DeepClone(), New JsonArray())
        ' Only the seed's "values" and their count are returned. The startAt and maxResults
        ' parameters are ignored, and the reply lacks Jira's startAt, maxResults and isLast
        ' fields.
        Return Ok(New JsonObject From {{"values", values}, {"total", values.AsArray().Count}})
    End Function

    Private Function GetSpaces(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim limit As Integer
        ' The start parameter is ignored, so every call lists from the first space. The reply also
        ' has no start field or next link, unlike Confluence's.
        If Not Integer.TryParse(req.QueryString("limit"), limit) Then limit = 25
        Dim spaces = Items("jira", "spaces").Take(limit).Select(Function(s) s.DeepClone()).ToArray()
        Return Ok(New JsonObject From {{"results", New JsonArray(spaces)}, {"limit", limit}, {"size", spaces.Length}})
    End Function

    Private Function CreateSpace(req As HttpListenerRequest, body As String, m As Match) As Reply
        Dim sent = JsonNode.Parse(body).AsObject()
        Dim spaces = Items("jira", "spaces")
        Dim key = TextOf(sent("key"))
        If String.IsNullOrEmpty(key) OrElse Find(spaces, "key", key) IsNot Nothing Then
            Return Failure("jira", 400, $"A space with key '{key}' already exists or the key is empty.")
        End If
        Dim space As New JsonObject From {{"id", NextNumber(spaces.Select(Function(s) TextOf(s("id"))), 1)}, {"key", key},
                                          {"name", TextOf(sent("name"))}, {"description", sent("description")?.DeepClone()}}
        spaces.Add(space)
        Return Ok(space.DeepClone())
    End Function

End Module
