Imports System.Text.Json.Nodes
Imports System.Threading
Imports GarbeBex.Core.Connections

''' <summary>
''' Push to Provider and the push when a changed project is closed with save, against the
''' replacement server. Each test maps its project to a profile made with the program's own profile code, whose
''' one planning provider is primary; the profiles file and the Graph address are put back afterwards.
''' </summary>
Public Class ProviderPushTests
    Implements IDisposable

    ''' <summary>
    ''' The profiles file text is saved when each test instance is built and written back in
    ''' Dispose, which undoes every UseProfile call.
    ''' </summary>
    Private ReadOnly _profiles As String
    Private ReadOnly _graphBaseUrl As String

    Public Sub New()
        ' The session must exist before Manager is read, because Manager is reached through
        ' AddinSession.AddIn.
        AddinSession.Ensure()
        _profiles = File.ReadAllText(Manager.ProfilesFilePath)
        ' The Graph address is saved here, because the Planner test points it at the replacement
        ' server, and Dispose restores it.
        _graphBaseUrl = Settings().GraphBaseUrl
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(Manager.ProfilesFilePath, _profiles)
        Settings().GraphBaseUrl = _graphBaseUrl
    End Sub

    <Fact>
    Public Sub Planner_LoadsThePlanThenPushesAssignmentsPercentAndOrder_RetryingAStaleETag()
        ' The server accepts only graph-token and returns two items per page, so loading the three
        ' tasks needs more than one page.
        Using server As New ReplacementServer("{'graph':{'tokens':['graph-token'],'pageSize':2,
            'plans':[{'id':'plan-1','title':'Website','owner':'group-1'}],
            'buckets':[{'id':'bucket-1','name':'To do','planId':'plan-1','orderHint':'8585 !'}],
            'tasks':[" & String.Join(",", {1, 2, 3}.Select(Function(n) $"{{'id':'task-{n}','planId':'plan-1','bucketId':'bucket-1','title':'T{n}',
                'percentComplete':0,'orderHint':'8585 !','@odata.etag':'etag-{n}','assignments':{{}}}}")) & "]}}")
            Dim pj = TestProjects.NewProject("Design", "Build", "Test")
            ' Both addresses end up as assignment keys (see the assertions below), so both
            ' resource fields are read.
            pj.Resources.Add("Ann").Text1 = "ann@example.test"
            pj.Resources.Add("Bob").Text30 = "bob@example.test" ' where the add-in keeps the UPN; Ann's is older data
            ' Linked with 6 of 8 hours done (360 of 480 minutes), this task is pushed as 75
            ' percent.
            Link(pj.Tasks(1), "Ann", "task-1", "etag-1", 6)
            ' The server holds etag-2 for task-2, so a write sent with etag-0 is refused with
            ' status 412.
            Link(pj.Tasks(2), "Bob", "task-2", "etag-0", 0) ' Planner has changed the task since
            Link(pj.Tasks(3), "Ann", "task-3", "etag-3", 8) ' finished
            UseProfile(PlanningProviderType.Planner, True, "TenantId", "contoso", "GroupId", "group-1")
            ' The Graph base URL is pointed at the replacement server and restored in Dispose.
            Settings().GraphBaseUrl = server.Url & "/v1.0/"
            ' No token is stored: the user declines the first prompt, types the token, and the
            ' push then reports that it was requested.
            Dialogs.Expect(Dialogs.Press("No Planner access token", "No"),
                           Dialogs.TypeText("Planner Access Token", "graph-token"),
                           Dialogs.Press("Push to Planner requested", "OK"))
            ClickPush()
            Dim state = server.Finish()
            Assert.Empty(Dialogs.Unexpected)
            ' A stale ETag: each refused write was sent again, after the task was reloaded, and accepted.
            Dim patches = state("requests").AsArray().Where(Function(r) r("method").GetValue(Of String)() = "PATCH").ToList()
            ' A request is summarised as its URL followed by the comma-joined property names of
            ' its JSON body, so a retry is recognised by sending the same fields to the same task.
            Dim sent = Function(r As JsonNode) r("url").GetValue(Of String)() & " " & String.Join(",", JsonNode.Parse(r("body").GetValue(Of String)()).AsObject().Select(Function(p) p.Key))
            Dim refused = patches.Where(Function(r) r("status").GetValue(Of Integer)() = 412).ToList()
            For Each r In refused
                ' Every 412 must be followed, later in the request log, by a 204 PATCH with the
                ' same summary.
                Assert.Contains(patches.Skip(patches.IndexOf(r) + 1), Function(p) p("status").GetValue(Of Integer)() = 204 AndAlso sent(p) = sent(r))
            Next
            Dim refusedWrites = refused.Select(sent).ToList()
            Assert.Contains("/v1.0/planner/tasks/task-2 assignments,percentComplete", refusedWrites)
            Dim tasks = state("store")("graph")("tasks").AsArray()
            ' The tasks appear in the store's order: 6/8 hours gives 75, none gives 0, and all 8
            ' gives 100.
            Assert.Equal({75, 0, 100}, tasks.Select(Function(t) t("percentComplete").GetValue(Of Integer)()))
            ' FirstOrDefault on an empty assignments object yields a default pair whose Key is
            ' Nothing, which is the value expected for task-3.
            Assert.Equal({"ann@example.test", "bob@example.test", Nothing}, tasks.Select(Function(t) t("assignments").AsObject().FirstOrDefault().Key))
            ' Every task's order hint is rewritten, in the project's task order.
            Assert.Equal({" !", " !!", " !!!"}, tasks.Select(Function(t) t("orderHint").GetValue(Of String)()))
        End Using
    End Sub

    <Fact>
    Public Sub AzureDevOps_UpdatesOrCreatesWorkItemsAndKeepsTheirIdsInText28_AfterRenewingARejectedPat()
        ' The server accepts only the PAT ado-pat and already holds work item 1.
        Using server As New ReplacementServer("{'azureDevOps':{'pats':['ado-pat'],'projects':[{'id':'1','name':'Website'}],
            'workItems':[{'id':1,'rev':1,'fields':{'System.TeamProject':'Website','System.WorkItemType':'Task','System.Title':'Draft'}}]}}")
            Dim pj = TestProjects.NewProject("Design", "Build")
            ' Text28 links Design to the existing item 1, which is counted as Updated. Build has
            ' no id, so it is created as item 2.
            pj.Tasks(1).Text28 = "1"
            UseProfile(PlanningProviderType.AzureDevOps, True)
            ' The organization and project are typed in and no PAT is stored. old-pat then fails
            ' with 401, the user chooses to re-enter without opening the PAT page, and ado-pat
            ' succeeds.
            Dialogs.Expect(Dialogs.TypeText("Organization URL", server.Url & "/org"),
                           Dialogs.TypeText("Azure DevOps Project", "Website"),
                           Dialogs.Press("No Azure DevOps PAT is stored", "No"),
                           Dialogs.TypeText("Enter your Azure DevOps PAT", "old-pat"),
                           Dialogs.Press("authentication failed (401)", "Yes"),
                           Dialogs.Press("Open the Azure DevOps PAT page", "No"),
                           Dialogs.TypeText("Enter your Azure DevOps PAT", "ado-pat"),
                           Dialogs.Press("Created: 1, Updated: 1, Failed: 0", "OK"))
            ClickPush()
            Dim state = server.Finish()
            Assert.Empty(Dialogs.Unexpected)
            Dim items = state("store")("azureDevOps")("workItems").AsArray()
            Assert.Equal({"1 Design", "2 Build"}, items.Select(Function(i) i("id").ToJsonString() & " " & i("fields")("System.Title").GetValue(Of String)()))
            Assert.Equal({"1", "2"}, {pj.Tasks(1).Text28, pj.Tasks(2).Text28})
            ' Exactly two project-list calls are made: the 401 for old-pat and the 200 after
            ' ado-pat.
            Assert.Equal({401, 200}, state("requests").AsArray().Where(Function(r) r("url").GetValue(Of String)().Contains("/_apis/projects")).Select(Function(r) r("status").GetValue(Of Integer)()))
            ' The organization and project asked for are kept in the profile for the next push.
            Dim profile = Manager.ResolveProfile(pj.FullName)
            Assert.Equal(server.Url & "/org", Manager.GetProviderSetting(profile, PlanningProviderType.AzureDevOps, "OrganizationUrl"))
            Assert.Equal("Website", Manager.GetProviderSetting(profile, PlanningProviderType.AzureDevOps, "ProjectName"))
        End Using
    End Sub

    <Fact>
    Public Sub Jira_CreatesTheRootIssueAndASpace_WritesWorkTypes_AndLinksTheSpace()
        ' The seed has one user and token, two existing issues, a work-type field offering Build
        ' and Test, and one space, WEB.
        Using server As New ReplacementServer("{'jira':{'users':[{'email':'pm@example.test','token':'jira-token','accountId':'acc-1'}],
            'projects':['PROJ'],'issues':[{'id':'10000','key':'PROJ-1','fields':{'summary':'Design'}},{'id':'10001','key':'PROJ-2','fields':{'summary':'Test'}}],
            'fields':[{'id':'customfield_12345','values':[{'id':'1','value':'Build'},{'id':'2','value':'Test'}]}],
            'spaces':[{'id':1,'key':'WEB','name':'Website'}]}}")
            AddinSession.SeedDefault("WorkTypes.xml") ' the default list, as Edit WorkTypes copies it
            Dim pj = TestProjects.NewProject("Design", "Test", "Notes")
            pj.Tasks(1).Text27 = "PROJ-1"
            ' The invalid Design value gets its own message, which is appended to the standard
            ' prompts.
            pj.Tasks(1).Text1 = "Design" ' a work type that Jira's field does not offer
            pj.Tasks(2).Text27 = "PROJ-2"
            pj.Tasks(2).Text1 = "Test"
            UseProfile(PlanningProviderType.Jira, True)
            Dialogs.Expect(JiraSignInAndNewSpace(server).Append(Dialogs.Press("WorkType 'Design' is invalid", "OK")).ToArray())
            ClickPush()
            Dim jira = server.Finish()("store")("jira")
            Assert.Empty(Dialogs.Unexpected)
            ' The root issue is created as PROJ-3, after the two seeded issues, and its key goes
            ' into the summary task's Text27.
            Assert.Equal("PROJ-3", pj.ProjectSummaryTask.Text27)
            Dim issues = jira("issues").AsArray()
            Assert.Equal(pj.ProjectSummaryTask.Name, issues(2)("fields")("summary").GetValue(Of String)())
            ' The new issue's description is sent as a document whose type is "doc".
            Assert.Equal("doc", issues(2)("fields")("description")("type").GetValue(Of String)())
            ' The first two issues hold Build and Test in the work-type field.
            Assert.Equal({"Build", "Test"}, issues.Take(2).Select(Function(i) i("fields")("customfield_12345").GetValue(Of String)()))
            ' ROAD is added after the seeded space WEB.
            Assert.Equal({"WEB", "ROAD"}, jira("spaces").AsArray().Select(Function(s) s("key").GetValue(Of String)()))
            ' The root issue's first remote link points to the Initiative page in the new ROAD
            ' space.
            Assert.Equal("https://confluence.example.com/display/ROAD/Initiative", issues(2)("remotelinks")(0)("object")("url").GetValue(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub Jira_WithoutAWorkTypesFile_KeepsAWorkTypeJiraOffers()
        Dim workTypes = Path.Combine(AddinSession.WorkingFolder, "WorkTypes.xml")
        ' The file is seeded and then moved aside, so the push runs with no WorkTypes.xml present.
        AddinSession.SeedDefault("WorkTypes.xml")
        Using server As New ReplacementServer("{'jira':{'users':[{'email':'pm@example.test','token':'jira-token','accountId':'acc-1'}],
            'projects':['PROJ'],'issues':[{'id':'10000','key':'PROJ-1','fields':{'summary':'Test'}}],
            'fields':[{'id':'customfield_12345','values':[{'id':'1','value':'Build'},{'id':'2','value':'Test'}]}]}}")
            File.Move(workTypes, workTypes & ".aside")
            ' The Finally block moves the file back even when an assertion fails, before the
            ' server is disposed.
            Try
                Dim pj = TestProjects.NewProject("Test")
                pj.Tasks(1).Text27 = "PROJ-1"
                pj.Tasks(1).Text1 = "Test"
                UseProfile(PlanningProviderType.Jira, True)
                Dialogs.Expect(JiraSignInAndNewSpace(server))
                ClickPush()
                Dim issues = server.Finish()("store")("jira")("issues").AsArray()
                Dialogs.AssertAllAnswered()
                ' The work type Test, which the field offers, is written unchanged.
                Assert.Equal("Test", issues(0)("fields")("customfield_12345").GetValue(Of String)())
            Finally
                File.Move(workTypes & ".aside", workTypes)
            End Try
        End Using
    End Sub

    ''' <summary>The Jira sign-in prompts, answered for the seeded user, and the Confluence space prompt, creating ROAD.</summary>
    Private Shared Function JiraSignInAndNewSpace(server As ReplacementServer) As Dialogs.Answer()
        ' The four sign-in prompts come first, answered for the seeded user. The space form then
        ' creates ROAD.
        Return {Dialogs.TypeText("Jira Provider URL", server.Url),
                Dialogs.TypeText("Jira Account Email", "pm@example.test"),
                Dialogs.TypeText("Jira Account ID", "acc-1"),
                Dialogs.TypeText("Jira Password/API Token", "jira-token"),
                Dialogs.Use("Confluence Space", Sub(form)
                                                    Dialogs.Click(form, "Create New Space")
                                                    ' In the form's TextBox order, the first box takes
                                                    ' the space key and the second its name.
                                                    Dim boxes = Dialogs.Find(Of TextBox)(form)
                                                    boxes(0).Text = "ROAD"
                                                    boxes(1).Text = "Roadmap"
                                                    Dialogs.Click(form, "OK")
                                                End Sub)}
    End Function

    <Fact>
    Public Sub IBPM_CreatesTheRepositoryAndItsTimesheetFolder()
        TestProjects.NewProject("Design")
        ' The expected folder is derived from the repository location of the profile just mapped.
        Dim timesheet = Path.Combine(UseProfile(PlanningProviderType.IBPM, True).Repository.CanonicalLocation, "timesheet")
        Dialogs.Expect(Dialogs.Press("Timesheet folder: " & timesheet, "OK"))
        ClickPush()
        Assert.Empty(Dialogs.Unexpected)
        Assert.True(Directory.Exists(timesheet))
    End Sub

    <Fact>
    Public Sub WithoutAProfileOrAnEnabledProvider_ThePushOnlySaysSo()
        TestProjects.NewProject("Design")
        Dim store As New ConnectionProfileStore(Manager.ProfilesFilePath)
        ' Saving an empty collection leaves no profile to resolve for the project.
        store.Save(New ConnectionProfileCollection())
        Dialogs.Expect(Dialogs.Press("No active connection profile was found", "OK"))
        ClickPush()
        Assert.True(Dialogs.AllUsed)
        Assert.Empty(Dialogs.Unexpected)

        ' UseProfile ties IsPrimary to enabled, so this profile has neither an enabled nor a
        ' primary provider.
        UseProfile(PlanningProviderType.Planner, False) ' its one provider switched off
        Dialogs.Expect(Dialogs.Press("No enabled planning provider", "OK"))
        ClickPush()
        Assert.True(Dialogs.AllUsed)
        Assert.Empty(Dialogs.Unexpected)
    End Sub

    <Fact>
    Public Sub ClosingAChangedProjectWithSave_WaitsOnTheUiThreadForARemotePush_ThenSaves()
        Using server As New ReplacementServer("{'azureDevOps':{'pats':['ado-pat'],'projects':[{'id':'1','name':'Website'}]}}")
            Dim pj = TestProjects.NewProject("Design")
            Dim file = Path.Combine(AddinSession.Root, "close-" & Guid.NewGuid().ToString("N") & ".mpp")
            ' The project is saved first, so it has a file path. Adding Build afterwards makes it
            ' a changed project.
            AddinSession.App.FileSaveAs(file)
            pj.Tasks.Add("Build").Duration = 480
            ' The organization and project are preset in the profile, so only the PAT is asked
            ' for.
            UseProfile(PlanningProviderType.AzureDevOps, True, "OrganizationUrl", server.Url & "/org", "ProjectName", "Website")
            Dialogs.Expect(Dialogs.Press("save your changes", "Yes"),
                           Dialogs.Press("No Azure DevOps PAT is stored", "No"),
                           Dialogs.TypeText("Enter your Azure DevOps PAT", "ado-pat"),
                           Dialogs.Press("Created: 2, Updated: 0, Failed: 0", "OK"))
            Dim closed As Boolean
            ' The close runs inside OnHostThread, so the push it starts can post its continuations
            ' back and finish before the save completes.
            OnHostThread(Sub() closed = AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjPromptSave))
            Assert.True(closed)
            Assert.Empty(Dialogs.Unexpected)
            ' Both tasks were created as new work items, which matches the "Created: 2" message.
            Assert.Equal(2, server.Finish()("store")("azureDevOps")("workItems").AsArray().Count)
            ' The ids written by the push are in the saved file.
            AddinSession.App.FileOpen(file)
            ' Reopening the file shows the ids written by the push, so the save happened after the
            ' push ended.
            Assert.Equal({"1", "2"}, {AddinSession.App.ActiveProject.Tasks(1).Text28, AddinSession.App.ActiveProject.Tasks(2).Text28})
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        End Using
    End Sub

    ' ---------------------------------------------------------------- helpers

    Private Shared ReadOnly Property Manager As ConnectionManager
        Get
            Return AddinSession.AddIn.PlatformConnectionManager
        End Get
    End Property

    ''' <summary>The add-in's My.Settings (a Friend class), used late-bound.</summary>
    Private Shared Function Settings() As Object
        ' Default is a Shared property, so it is read with a Nothing target. A wrong type name
        ' makes GetType return Nothing, and the call then fails.
        Return GetType(GarbeBex.ThisAddIn).Assembly.GetType("GarbeBex.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Function

    ''' <summary>
    ''' A new profile whose one planning provider (with these setting name/value pairs) is primary when enabled,
    ''' with a repository in a new folder, mapped to the active project.
    ''' </summary>
    Private Shared Function UseProfile(type As PlanningProviderType, enabled As Boolean, ParamArray settings As String()) As ConnectionProfile
        ' IsPrimary follows enabled, so a disabled provider is never primary.
        Dim provider As New PlanningProviderConfiguration With {.ProviderType = type, .Name = type.ToString(), .IsEnabled = enabled, .IsPrimary = enabled}
        ' The settings are read as name/value pairs. Four items set two settings (i = 0, 2); an
        ' odd last name is ignored.
        For i = 0 To settings.Length - 2 Step 2
            provider.Settings(settings(i)) = settings(i + 1)
        Next
        Dim profile As New ConnectionProfile With {.ProfileName = type.ToString() & " push"}
        profile.PlanningProviders.Add(provider)
        ' Every profile gets a new repository folder under the session root.
        profile.Repository.CanonicalLocation = Path.Combine(AddinSession.Root, "repo-" & Guid.NewGuid().ToString("N"))
        Dim store As New ConnectionProfileStore(Manager.ProfilesFilePath)
        Dim collection = store.Load()
        ' The load, upsert and save sequence keeps every profile already in the file. Dispose puts
        ' the original text back.
        collection.Upsert(profile)
        store.Save(collection)
        ' The mapping uses the active project's FullName, so the project must be created before
        ' UseProfile is called.
        Manager.SetProjectProfileMapping(AddinSession.App.ActiveProject.FullName, profile.ProfileId)
        Return profile
    End Function

    ''' <summary>A task linked to a Planner task as last seen (its ETag), with one resource and 8 hours of work.</summary>
    Private Shared Sub Link(task As MSProject.Task, resource As String, plannerTask As String, etag As String, doneHours As Integer)
        task.ResourceNames = resource
        task.Work = 480
        ' ActualWork is in minutes, so doneHours of 6 gives 360 out of 480.
        task.ActualWork = doneHours * 60
        task.Text10 = plannerTask
        ' Text10 holds the Planner task id and Text14 the ETag that was last seen.
        task.Text14 = etag
    End Sub

    ''' <summary>Clicks Push to Provider as on the host's UI thread and waits until its Async Sub handler has ended.</summary>
    Private Shared Sub ClickPush()
        OnHostThread(Sub() RibbonControls.Click("BtnSyncToJira"))
    End Sub

    ''' <summary>
    ''' Runs act on the test's thread made like the host's UI thread: a synchronization context whose posts come
    ''' back to this thread as window messages, handled while it waits. It counts the async void work begun on
    ''' it, so the wait ends when that work has. Mono's own WinForms context (installed by every new control
    ''' unless AutoInstall is off) would post to the thread that first made one, so it is kept out meanwhile.
    ''' </summary>
    Private Shared Sub OnHostThread(act As Action)
        Dim previous = SynchronizationContext.Current
        Dim autoInstall = WindowsFormsSynchronizationContext.AutoInstall
        ' The host context is created before AutoInstall is switched off and is installed
        ' afterwards, so any context a new control installed is replaced.
        Dim host As New HostThread()
        SynchronizationContext.SetSynchronizationContext(host)
        ' With AutoInstall off, controls created during act cannot replace the host context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Try
            act()
            ' Pumping window messages lets the posted continuations run on this thread until every
            ' started async void operation has completed. It gives up after one minute.
            Assert.True(Dialogs.PumpUntil(Function() host.Running = 0, TimeSpan.FromMinutes(1)), "the work begun did not end")
        Finally
            ' Both values are restored even when act or the wait throws.
            WindowsFormsSynchronizationContext.AutoInstall = autoInstall
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

    Private NotInheritable Class HostThread
        Inherits SynchronizationContext
        ''' <summary>
        ''' The control only serves as a message target. CreateControl gives it a handle on this
        ''' thread, which BeginInvoke needs.
        ''' </summary>
        Private ReadOnly _window As New System.Windows.Forms.Control()
        ''' <summary>
        ''' Running is changed through Interlocked and read by the pump's stop condition.
        ''' </summary>
        Public Running As Integer

        Public Sub New()
            _window.CreateControl()
        End Sub

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' The posted callback is queued to this thread's message loop, with state as its
            ' single argument.
            _window.BeginInvoke(d, New Object() {state})
        End Sub

        Public Overrides Sub OperationStarted()
            ' An async void method calls OperationStarted on the context it captured when it
            ' begins, and OperationCompleted when it ends.
            Interlocked.Increment(Running)
        End Sub

        Public Overrides Sub OperationCompleted()
            Interlocked.Decrement(Running)
        End Sub
    End Class
End Class
