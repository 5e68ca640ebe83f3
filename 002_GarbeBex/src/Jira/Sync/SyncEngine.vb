' Keeps a Microsoft Project plan and Jira Advanced Roadmaps in step, with Confluence as a linked
' side target. Pulls replace project content with a plan's issue scope, or set each matched task's
' actual work from the sum of its Jira worklogs. A push first ensures a root Jira issue exists for
' the project summary task and stores its key in Text27 and HyperlinkHREF. It then asks the user
' to pick or create a Confluence space, checks and writes each changed task's WorkType, and
' finally links the root issue to a Confluence page. Resources carry their Jira account id in
' HyperlinkAddress, which the sub-task and account-id helpers read back.
Imports Microsoft.Office.Interop.MSProject
Imports GarbeBex.Jira.Atlassian
Imports GarbeBex.Jira.Domain
Imports System.Linq
Imports System.IO
Imports System.Text.Json
Imports System.Xml.Linq
Imports System.Windows.Forms
Namespace Jira.Sync
    Public Class SyncEngine
        Implements ISyncEngine

        ''' <summary>
        ''' Only the constructor assigns these dependencies; several public methods check for a
        ''' Nothing dependency before using it.
        ''' </summary>
        Public ReadOnly _roadmaps As AdvancedRoadmapsApi

        Public ReadOnly _project As IMsProjectAdapter

        Public ReadOnly _jiraClient As JiraClient
        Public ReadOnly _confluenceClient As GarbeBex.Jira.Atlassian.ConfluenceClient

        ''' <summary>
        ''' Stores the id as the resource's hyperlink address, which GetJiraAccountIdFromResource
        ''' reads back; a Nothing resource is ignored.
        ''' </summary>
        Public Sub SetJiraAccountIdForResource(resource As Resource, jiraAccountId As String) Implements ISyncEngine.SetJiraAccountIdForResource
            If resource IsNot Nothing Then
                resource.HyperlinkAddress = jiraAccountId
            End If
        End Sub

        Public Function GetJiraAccountIdFromResource(resource As Resource) As String Implements ISyncEngine.GetJiraAccountIdFromResource
            If resource IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(resource.HyperlinkAddress) Then
                Dim link = resource.HyperlinkAddress
                If link.Contains("/") Then
                    Return ExtractAccountIdFromUrl(link)
                End If
                Return link
            End If
            Return Nothing
        End Function
        Public Sub New(roadmaps As AdvancedRoadmapsApi, projectAdapter As IMsProjectAdapter, jiraClient As JiraClient, confluenceClient As GarbeBex.Jira.Atlassian.ConfluenceClient)
            _roadmaps = roadmaps
            _project = projectAdapter
            _jiraClient = jiraClient
            _confluenceClient = confluenceClient
        End Sub

        ''' <summary>
        ''' Trailing slashes are trimmed before splitting so that "…/abc123/" yields "abc123" rather
        ''' than an empty last segment; Split always returns at least one element.
        ''' </summary>
        Private Function ExtractAccountIdFromUrl(href As String) As String
            If String.IsNullOrWhiteSpace(href) Then Return Nothing
            Dim parts = href.TrimEnd("/"c).Split("/"c)
            If parts.Length > 0 Then Return parts(parts.Length - 1)
            Return Nothing
        End Function

        ''' <summary>
        ''' Prefers the ProjectSummaryTask property; if reading it throws or gives Nothing, the
        ''' empty Catch lets the scan for the task with ID 0 run instead.
        ''' </summary>
        Private Function GetProjectSummaryTask(proj As Microsoft.Office.Interop.MSProject.Project) As Task
            If proj Is Nothing Then Return Nothing

            Try
                Dim projectSummary = proj.ProjectSummaryTask
                If projectSummary IsNot Nothing Then Return projectSummary
            Catch
            End Try

            ' Blank rows in an MS Project task collection come back as Nothing, hence the check
            ' before reading ID.
            For Each t As Task In proj.Tasks
                If t IsNot Nothing AndAlso t.ID = 0 Then Return t
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Adds a remote link only when the URL is not already on the issue, looking in both
        ''' issuelinks[].object.url and webLinks[].url; if the issue cannot be fetched, the link is
        ''' added anyway.
        ''' </summary>
        Public Async Function EnsureConfluenceLinkAsync(issueKey As String, confluenceUrl As String, confluenceTitle As String) As System.Threading.Tasks.Task
            ' First, check if the link already exists
            Dim issue = Await _jiraClient.GetIssueAsync(issueKey)
            Dim alreadyLinked As Boolean = False
            If issue IsNot Nothing Then
                Dim root = issue.RootElement
                Dim fields As JsonElement
                If root.TryGetProperty("fields", fields) Then
                    Dim issueLinks As JsonElement
                    If fields.TryGetProperty("issuelinks", issueLinks) Then
                        For Each link In issueLinks.EnumerateArray()
                            Dim obj As JsonElement
                            If link.TryGetProperty("object", obj) Then
                                Dim urlProp As JsonElement
                                ' The match is exact and case-sensitive, so a URL that differs
                                ' only in case or a trailing slash counts as a different link.
                                If obj.TryGetProperty("url", urlProp) AndAlso urlProp.GetString() = confluenceUrl Then
                                    alreadyLinked = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    Dim webLinks As JsonElement
                    If fields.TryGetProperty("webLinks", webLinks) Then
                        For Each remote In webLinks.EnumerateArray()
                            Dim urlProp As JsonElement
                            If remote.TryGetProperty("url", urlProp) AndAlso urlProp.GetString() = confluenceUrl Then
                                alreadyLinked = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' JsonElement values are views into the document, so every read finishes before it
                ' is disposed.
                issue.Dispose()
            End If
            If Not alreadyLinked Then
                Await _jiraClient.AddRemoteLinkAsync(issueKey, confluenceUrl, confluenceTitle)
            End If
        End Function

        ''' <summary>
        ''' Throws when either dependency is missing; the whole plan scope goes to the adapter in
        ''' one call, and matching tasks to issues is left to ApplyPlanToProject.
        ''' </summary>
        Public Async Function SyncJiraPlanToProject(planId As Long) As System.Threading.Tasks.Task Implements ISyncEngine.SyncJiraPlanToProject
            If _roadmaps Is Nothing OrElse _project Is Nothing Then
                Throw New InvalidOperationException("Sync engine is not initialized with project and Jira roadmap dependencies.")
            End If

            Dim planScope = Await _roadmaps.GetPlanScopeAsync(planId)
            _project.ApplyPlanToProject(planScope)
        End Function

        ''' <summary>
        ''' Returns a space key, or Nothing when a dependency or the active project is missing or
        ''' the dialog is not confirmed with OK. The project summary task's name, falling back to
        ''' the project name, seeds defaults for a new space.
        ''' </summary>
        Public Async Function SelectOrCreateConfluenceSpaceAsync() As System.Threading.Tasks.Task(Of String)
            If _project Is Nothing OrElse _confluenceClient Is Nothing Then Return Nothing
            Dim proj = _project.GetActiveProject()
            If proj Is Nothing Then Return Nothing

            ' Fetch summary and initial name from the project summary task (WBS 0 / ID 0)
            Dim projName = proj.Name
            Dim summary = projName
            Dim projectSummaryTask = GetProjectSummaryTask(proj)
            If projectSummaryTask IsNot Nothing Then summary = projectSummaryTask.Name

            ' Get all spaces from Confluence
            Dim spacesDoc = Await _confluenceClient.GetSpacesAsync(200)
            Dim spaceList = New List(Of String)
            Dim spaceKeys = New List(Of String)
            For Each space As JsonElement In spacesDoc.RootElement.GetProperty("results").EnumerateArray()
                Dim key = space.GetProperty("key").GetString()
                Dim name = space.GetProperty("name").GetString()
                spaceList.Add(String.Format("{0} - {1}", key, name))
                spaceKeys.Add(key)
            Next
            spacesDoc.Dispose()

            ' Use a form to select or create
            Dim dlg = New ConfluenceSpaceSelectorForm(spaceList)
            If dlg.ShowDialog() <> DialogResult.OK Then Return Nothing
            Dim selectedSpace = dlg.SelectedSpaceKey
            ' For a new space, a blank name falls back to the summary, and a blank key falls back
            ' to the summary with spaces removed, e.g. "Road Map 2" becomes "RoadMap2".
            If dlg.IsCreatingNewSpace() Then
                Dim name = If(String.IsNullOrWhiteSpace(dlg.GetNewSpaceName()), summary, dlg.GetNewSpaceName())
                Dim key = If(String.IsNullOrWhiteSpace(selectedSpace), summary.Replace(" ", ""), selectedSpace)
                Dim desc = dlg.GetNewSpaceDescription()
                Dim createdDoc = Await _confluenceClient.CreateSpaceAsync(key, name, desc)
                ' The key is taken from the server's response rather than the requested one.
                Dim createdKey = createdDoc.RootElement.GetProperty("key").GetString()
                createdDoc.Dispose()
                Return createdKey
            Else
                Return selectedSpace
            End If
        End Function

        ' Push MS Project changes to the Jira plan
        Public Async Function SyncProjectToJiraPlan(planId As Long) As System.Threading.Tasks.Task Implements ISyncEngine.SyncProjectToJiraPlan
            If _project Is Nothing Then
                Throw New InvalidOperationException("MS Project adapter is not initialized.")
            End If
            If _jiraClient Is Nothing Then
                Throw New InvalidOperationException("Jira client is not initialized.")
            End If
            Dim activeProject = _project.GetActiveProject()
            If activeProject Is Nothing Then
                Throw New InvalidOperationException("No active Microsoft Project is available for sync.")
            End If

            ' Check for the root Jira initiative link and create it if missing
            Dim projName = activeProject.Name
            Dim projectSummaryTask = GetProjectSummaryTask(activeProject)
            Dim initiativeSummary As String = If(projectSummaryTask IsNot Nothing, projectSummaryTask.Name, projName)
            Dim initiativeDescription As String = If(projectSummaryTask IsNot Nothing, projectSummaryTask.Notes, "")
            Dim rootIssueKey As String = Nothing
            ' The key is read from Text27 first, with HyperlinkHREF as a fallback.
            If projectSummaryTask IsNot Nothing Then
                rootIssueKey = projectSummaryTask.Text27
                If String.IsNullOrWhiteSpace(rootIssueKey) Then rootIssueKey = projectSummaryTask.HyperlinkHREF
            End If

            ' A new root issue is created only when neither field holds a key; it is written to
            ' both fields so a later run finds it, but only when a summary task exists.
            If String.IsNullOrWhiteSpace(rootIssueKey) Then
                Dim issueTypeId = "10001" ' Project root issue type id
                Dim projectKey = "PROJ"
                rootIssueKey = Await _jiraClient.CreateInitiativeAsync(projectKey, initiativeSummary, initiativeDescription, issueTypeId)
                ' Store Jira key in project
                If projectSummaryTask IsNot Nothing Then
                    projectSummaryTask.Text27 = rootIssueKey
                    projectSummaryTask.HyperlinkHREF = rootIssueKey
                End If
            End If

            ' Select or create Confluence space
            Dim confluenceSpaceKey As String = Nothing
            ' When no Confluence client is configured, this step and the final link are both
            ' skipped and the sync continues.
            If _confluenceClient IsNot Nothing Then
                confluenceSpaceKey = Await SelectOrCreateConfluenceSpaceAsync()
                If String.IsNullOrWhiteSpace(confluenceSpaceKey) Then
                    MessageBox.Show("No Confluence space selected or created.", "Sync Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            End If

            ' Get all project tasks that need syncing
            Dim changedTasks = _project.GetChangedTasksSinceSync()

            ' Write WorkType for each task in Jira, with validation and default enforcement before any Jira updates
            Dim jiraWorkTypeWriter As New JiraWorkTypeWriter(_jiraClient)
            Dim validator As New JiraWorkTypeValidator(_jiraClient)

            ' Read WorkTypes.xml once
            Dim validWorkTypeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim workTypesPath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")
            Dim hasWorkTypesFile = File.Exists(workTypesPath)
            ' Without the file, the XML check is skipped. Each WorkType element must be in the
            ' given namespace and have a WorkTypeName child, since Value is read without a check.
            If hasWorkTypesFile Then
                Dim xml = XDocument.Load(workTypesPath)
                Dim ns = "http://www.example.com/WorkTypes.xsd"
                For Each el In xml.Descendants(XName.Get("WorkType", ns))
                    validWorkTypeNames.Add(el.Element(XName.Get("WorkTypeName", ns)).Value)
                Next
            End If

            ' Fetch allowed WorkTypes from the Jira custom field context
            Dim contextJson = Await _jiraClient.GetAsync("/rest/api/3/field/customfield_12345/context")
            Dim contextDoc = JsonDocument.Parse(contextJson)
            Dim allowedWorkTypes As New List(Of String)
            For Each ctx In contextDoc.RootElement.GetProperty("values").EnumerateArray()
                Dim workType = ctx.GetProperty("value").GetString()
                allowedWorkTypes.Add(workType)
            Next
            contextDoc.Dispose()

            ' Determine default WorkType
            Dim defaultWorkType As String = If(allowedWorkTypes.Count > 0, allowedWorkTypes(0), "Build")

            ' Loop through tasks and validate WorkType before any Jira update
            For Each task In changedTasks
                Dim jiraKey = task.JiraKey
                ' Tasks without a Jira key are skipped.
                If String.IsNullOrWhiteSpace(jiraKey) Then Continue For
                Dim msWorkType = task.WorkType
                ' Both checks ignore case. If WorkTypes.xml is absent, only Jira's list is checked.
                Dim isValidInWorkTypesXml = Not hasWorkTypesFile OrElse validWorkTypeNames.Contains(msWorkType)
                Dim isAllowedInJira = allowedWorkTypes.Contains(msWorkType, StringComparer.OrdinalIgnoreCase)
                ' For example, with XML names {"Design"} and Jira values {"design", "Build"},
                ' "DESIGN" passes both checks and is written as is. "Test" fails the XML check, so
                ' it is replaced by "design", the first Jira value. Each invalid task shows its
                ' own blocking dialog.
                If Not isValidInWorkTypesXml OrElse Not isAllowedInJira Then
                    ' Force default if invalid in either
                    MessageBox.Show($"WorkType '{msWorkType}' is invalid in MS Project or Jira. Using default value '{defaultWorkType}'.", "WorkType Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    msWorkType = defaultWorkType
                End If
                ' Writes are awaited one at a time, in the order the adapter returned the tasks.
                Await jiraWorkTypeWriter.WriteWorkTypeAsync(jiraKey, msWorkType)
            Next

            ' After space selection, link root Jira issue to Confluence space
            If Not String.IsNullOrWhiteSpace(confluenceSpaceKey) Then
                ' The page URL is built from the chosen space key; the title is fixed.
                Dim confluenceUrl = $"https://confluence.example.com/display/{confluenceSpaceKey}/Initiative"
                Dim confluenceTitle = "Initiative Root"
                ' The root issue key was either read from the summary task or returned by
                ' CreateInitiativeAsync.
                Await EnsureConfluenceLinkAsync(rootIssueKey, confluenceUrl, confluenceTitle)
            End If

            Await System.Threading.Tasks.Task.CompletedTask
        End Function

        ' Create Jira sub-tasks for tasks with more than one assignment
        Public Async Function CreateSubTasksForAssignmentsAsync(parentKey As String, projectKey As String, msTask As Task) As System.Threading.Tasks.Task Implements ISyncEngine.CreateSubTasksForAssignmentsAsync
            Dim assignments = _project.GetAssignmentsForTask(msTask)
            If assignments.Count > 1 Then
                For Each assignment In assignments
                    Dim subTaskSummary As String = $"{msTask.Name} - {assignment.ResourceName}"
                    Dim resource = assignment.Resource
                    Dim jiraAccountId As String = Nothing
                    If resource IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(resource.HyperlinkAddress) Then
                        ' A profile URL is reduced to its last segment, the account id.
                        jiraAccountId = GetJiraAccountIdFromResource(resource)
                    End If
                    Await _roadmaps.CreateSubTaskAsync(parentKey, projectKey, subTaskSummary, jiraAccountId, Nothing)
                Next
            End If
        End Function

        ' Sync worklog hours from Jira back to MS Project tasks
        Public Async Function SyncJiraWorklogsToProject(planId As Long) As System.Threading.Tasks.Task Implements ISyncEngine.SyncJiraWorklogsToProject
            Dim planScope = Await _roadmaps.GetPlanScopeAsync(planId)
            For Each issue In planScope
                Dim worklogs = Await _roadmaps.GetWorklogsAsync(issue.Key)
                Dim projectTask = _project.FindTaskByJiraKey(issue.Key)
                If projectTask Is Nothing Then Continue For
                ' Seconds are summed first and then integer-divided, so only the total is
                ' truncated: 5400 + 1830 = 7230 seconds gives 120 minutes, not 120.5.
                Dim totalMinutes = worklogs.Sum(Function(w) w.TimeSpentSeconds) \ 60
                _project.SetTaskActualWork(projectTask, totalMinutes)
            Next
        End Function
    End Class
End Namespace
