Imports System.Reflection
Imports GarbeBex

''' <summary>
''' Create, Edit and Save Custom Solution (PM ERP tab), from the code the ribbon handlers run once the
''' subscription check passes. The handlers dispose the two template forms afterwards; the forms these
''' tests fill in are disposed likewise.
''' </summary>
Public Class CustomSolutionTemplateTests
    ''' <summary>
    ''' Working-folder copy of the Custom Solutions file. The tests read saved templates back from
    ''' it, and the first test compares its text with the site copy.
    ''' </summary>
    Private Shared ReadOnly LocalSolutions As String = Path.Combine(AddinSession.WorkingFolder, "CustomSolutions.xml")
    ''' <summary>
    ''' Holds each form that a Fill answer touched, so DisposeForms can dispose it after the routine
    ''' under test returns.
    ''' </summary>
    Private ReadOnly _shown As New List(Of Form)()

    ''' <summary>No template routine in progress, and the work type and skill lists in the working folder.</summary>
    Private Shared Sub Prepare()
        AddinSession.Ensure()
        ' The third test shows that a routine started while LastMethod still names another one
        ' first asks "Cancel: CreateTemplate"; clearing it here keeps that question out of the
        ' queued answers.
        ProjectAppContext.Instance.LastMethod = ""
        For Each name In {"WorkTypes.xml", "Skills.xml"}
            ' The answer is queued before CopyResource runs, because a dialog is answered from the
            ' queue when it appears. The prompt whose text contains the file name gets No.
            Dialogs.Expect(Dialogs.Press(name, "No"))
            AddinSession.AddIn.CopyResource(name)
        Next
    End Sub

    ''' <summary>
    ''' The form is added to _shown before act runs, so DisposeForms still disposes it if act throws
    ''' partway.
    ''' </summary>
    Private Function Fill(match As String, act As Action(Of Form)) As Dialogs.Answer
        Return Dialogs.Use(match, Sub(f)
                                      _shown.Add(f)
                                      act(f)
                                  End Sub)
    End Function

    Private Function PickTemplate(idPrefix As String) As Dialogs.Answer
        Return Fill("Please Select Custom Item", Sub(f)
                                                     Dim combo = Dialogs.Find(Of ComboBox)(f)(0)
                                                     ' FindString matches the start of an item without
                                                     ' regard to case and returns -1 when nothing
                                                     ' matches, which leaves no selection. Callers pass
                                                     ' "1, " rather than "1" so that id 1 cannot also
                                                     ' match an item that begins "10".
                                                     combo.SelectedIndex = combo.FindString(idPrefix)
                                                     Dialogs.Click(f, "Create")
                                                 End Sub)
    End Function

    Private Function EntryForm(name As String, button As String, Optional description As String = Nothing) As Dialogs.Answer
        Return Fill("Edit: " & name, Sub(f)
                                         ' With description Nothing, TxtCSDesc keeps the text the
                                         ' form loaded. First throws if the form has no text box
                                         ' of that name, which fails the test at this point.
                                         If description IsNot Nothing Then Dialogs.Find(Of TextBox)(f).First(Function(t) t.Name = "TxtCSDesc").Text = description
                                         Dialogs.Click(f, button)
                                     End Sub)
    End Function

    Private Sub DisposeForms()
        _shown.ForEach(Sub(f) f.Dispose())
        ' Clearing the list keeps the first test's Finally from disposing a second time the forms
        ' already disposed in its body.
        _shown.Clear()
    End Sub

    Private Shared Function NoProjectOnline() As Dialogs.Answer
        ' The notice a routine shows when it reaches the server check with no Project Online
        ' session; it is queued in the tests that set no server variables.
        Return Dialogs.Press("No Project Online connection available", "OK")
    End Function

    <Fact>
    Public Sub CreateAndSave_InProjectOnlineSession_KeepSiteFileInStep()
        Prepare()
        ' GARBEBEX_SHAREPOINT_ROOT points the add-in at this folder, and its sites/pwa/Shared
        ' Documents subfolder holds the site's copy of the Custom Solutions file.
        Dim root = Path.Combine(AddinSession.Root, "sharepoint")
        Dim library = Path.Combine(root, "sites", "pwa", "Shared Documents")
        Dim siteFile = Path.Combine(library, "CustomSolutions.xml")
        Directory.CreateDirectory(library)
        ' The site copy is the working file plus component 7, "Site Panel", so the check after
        ' InitializeProject can tell that the site copy was brought down.
        File.WriteAllText(siteFile, File.ReadAllText(LocalSolutions).Replace("</CustomSolutions>",
            "<CustomSolution><CS_ComponentID>7</CS_ComponentID><ComponentName>Site Panel</ComponentName><ComponentCost>10</ComponentCost>" &
            "<ComponentDescription>On the site only</ComponentDescription><ComponentOption>false</ComponentOption><ComponentType>Hardware</ComponentType>" &
            "<LeadTime>1</LeadTime><ModelID>7</ModelID><OptionGroupName></OptionGroupName><PartNumber>SP-7</PartNumber></CustomSolution></CustomSolutions>"))
        ' Both variables are reset in Finally, together with the site URL the add-in keeps, so
        ' later tests run without a server.
        Environment.SetEnvironmentVariable("GARBEBEX_SHAREPOINT_ROOT", root)
        Environment.SetEnvironmentVariable("GARBEBEX_PROJECT_SERVER", "https://pwa.example.com/sites/pwa")
        Dim plan As MSProject.Project = Nothing
        Try
            ' Credentials as the login stores them; a Project Online project with the WorkType field is active.
            Dim password As New Security.SecureString()
            For Each c In "secret"
                password.AppendChar(c)
            Next
            ' The account stored here is the one the check-out marker and the history line are
            ' later expected to contain.
            TemplateFileManager.StoreCredentials("pm@example.com", password)
            plan = TestProjects.NewProject("Kickoff")
            AddinSession.App.CustomFieldRename(MSProject.PjCustomField.pjCustomTaskText1, "WorkType")
            ' In Project, a path that begins "<>\" saves to the connected server rather than to
            ' disk.
            AddinSession.App.FileSaveAs("<>\Plant Upgrade")
            ' Counted before InitializeProject, so the check after it shows exactly one new backup
            ' of the working copy, made when the site copy replaced it.
            Dim backups = Directory.GetFiles(AddinSession.WorkingFolder, "Backup_*CustomSolutions.xml").Length

            ' The "Server URL has changed" notice comes before the site copy is synced down.
            Dialogs.Expect(Dialogs.Press("Server URL has changed", "OK"))
            ProjectAppContext.Instance.InitializeProject()
            Assert.Contains("Site Panel", File.ReadAllText(LocalSolutions))
            Assert.Equal(backups + 1, Directory.GetFiles(AddinSession.WorkingFolder, "Backup_*CustomSolutions.xml").Length)

            ' The answers are queued in the order CreateTemplate raises them: the name, OK on the
            ' entry form, Yes to copying an existing template's tasks, template 1 picked, and then
            ' the reminder to update the tasks.
            Dialogs.Expect(Dialogs.TypeText("component name", "Pump Skid"), EntryForm("Pump Skid", "OK"),
                           Dialogs.Press("copy a  templates tasks", "Yes"), PickTemplate("1, "),
                           Dialogs.Press("Please update the tasks for Pump Skid", "OK"))
            ProjectAppContext.Instance.CreateTemplate()
            DisposeForms()
            ' The id CreateTemplate gave the new template. It appears again in the check-in
            ' comment and selects the saved entry below.
            Dim id = AddinSession.AddIn.CustomSolutionValues.CS_ComponentID
            Dim template = AddinSession.App.ActiveProject
            Assert.Equal("Pump Skid", template.ProjectSummaryTask.Name)
            Assert.Equal({"Design control panel", "Build control panel", "Test control panel"},
                         template.Tasks.Cast(Of MSProject.Task)().Select(Function(t) t.Name))
            ' Project's task collection is 1-based, so Tasks(3) is "Test control panel", which
            ' follows task 2. Text3 carries the skill set copied from template 1.
            Assert.Equal("2", template.Tasks(3).Predecessors)
            Assert.Equal("Technician", template.Tasks(2).Text3)

            ' A new work type goes into WorkTypes.xml; a task whose skill set was cleared stops the save, checked out.
            Dim commission = template.Tasks.Add("Commission panel")
            ' Text1 is the field renamed WorkType above, and Text3 holds the skill set.
            ' "Commissioning" is not yet a work type, and the skill set is left blank.
            commission.Text1 = "Commissioning"
            commission.Text3 = ""
            commission.Predecessors = "3"
            ' The first save asks for the new work type's description and is then refused for the
            ' blank skill set. The site file stays checked out to the stored account and does not
            ' change.
            Dialogs.Expect(Dialogs.TypeText("new work type Commissioning", "Site commissioning"),
                           Dialogs.Press("must have a skill set", "OK"))
            ProjectAppContext.Instance.SaveTemplate()
            Assert.Equal("pm@example.com", File.ReadAllText(siteFile & ".checkout"))
            Assert.DoesNotContain("Pump Skid", File.ReadAllText(siteFile))

            commission.Text3 = "Field Engineer"
            ' With a skill set given, only the new skill's description is asked for. The check-in
            ' then removes the .checkout marker, appends a MajorCheckIn history line and leaves
            ' the site copy equal to the working copy.
            Dialogs.Expect(Dialogs.TypeText("new skill set Field Engineer", "Commissioning engineer"))
            ProjectAppContext.Instance.SaveTemplate()
            Assert.Empty(Dialogs.Unexpected)
            Assert.False(File.Exists(siteFile & ".checkout"))
            Assert.Contains("pm@example.com" & vbTab & "MajorCheckIn" & vbTab & "Checked in by application with change to Pump Skid having ID: " & id,
                            File.ReadAllText(siteFile & ".history"))
            Assert.Equal(File.ReadAllText(LocalSolutions), File.ReadAllText(siteFile))
            ' LoadCustomSolutions returns a list for the id, and (0) is its first entry. CSTasks
            ' is indexed from 0, so CSTasks(3) is the fourth task, "Commission panel", whose
            ' predecessor is still "3".
            Dim saved = New CustomSolutionsManager().LoadCustomSolutions(id)(0)
            Assert.Equal({"Design control panel", "Build control panel", "Test control panel", "Commission panel"}, saved.CSTasks.Select(Function(t) t.TaskName))
            Assert.Equal({"Engineer", "Technician", "Technician", "Field Engineer"}, saved.CSTasks.Select(Function(t) t.SkillSet))
            Assert.Equal("3", saved.CSTasks(3).TaskPredessors)
            ' Both new names were written into the working folder's lists.
            Assert.Contains("<WorkTypeName>Commissioning</WorkTypeName>", File.ReadAllText(Path.Combine(AddinSession.WorkingFolder, "WorkTypes.xml")))
            Assert.Contains("<SkillName>Field Engineer</SkillName>", File.ReadAllText(Path.Combine(AddinSession.WorkingFolder, "Skills.xml")))

            ' The working copy, just edited, held open by another program: the check-out names who holds the
            ' file, and a check-in whose upload fails leaves it checked out, with no version published.
            File.SetLastWriteTimeUtc(LocalSolutions, Date.UtcNow)
            ' History lines are counted first, to show that the failed check-in adds none.
            Dim checkIns = File.ReadAllLines(siteFile & ".history").Length
            ' FileShare.None makes any other attempt to open the working copy fail until the Using
            ' block ends. The write time set just before marks the copy as freshly edited.
            Using holder As New FileStream(LocalSolutions, FileMode.Open, FileAccess.Read, FileShare.None)
                Dialogs.Expect(Dialogs.Press("It may be checked out to: pm@example.com", "OK"),
                               Dialogs.Press("Operation UploadFile failed", "OK"))
                TemplateFileManager.CheckOutFile()
                TemplateFileManager.CheckInFile("Pump Skid", id)
            End Using
            ' Checked after the Using block ends, so both queued answers are known to have been
            ' used.
            Dialogs.AssertAllAnswered()
            Assert.Equal("pm@example.com", File.ReadAllText(siteFile & ".checkout"))
            Assert.Equal(checkIns, File.ReadAllLines(siteFile & ".history").Length)
        Finally
            DisposeForms()
            ' The site URL is kept for the whole Project session; this session goes back to local projects.
            GetType(TemplateFileManager).GetField("SharePointSiteUrl", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
            Environment.SetEnvironmentVariable("GARBEBEX_PROJECT_SERVER", Nothing)
            Environment.SetEnvironmentVariable("GARBEBEX_SHAREPOINT_ROOT", Nothing)
            ' Closed without saving, and only if the project this test created is still the active
            ' one.
            If plan IsNot Nothing AndAlso AddinSession.App.ActiveProject Is plan Then AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        End Try
    End Sub

    <Fact>
    Public Sub Edit_WithoutProjectOnline_RewritesChosenTemplateLocally()
        Prepare()
        ' Counted so the test can show that editing a template leaves no extra project open.
        Dim openProjects = AddinSession.App.Projects.Count
        ' The answers in order are: two server notices before the picker, template 2 chosen, the
        ' reminder to update its tasks, the entry form with a new description, and a last server
        ' notice after the form.
        Dialogs.Expect(NoProjectOnline(), NoProjectOnline(), PickTemplate("2, "),
                       Dialogs.Press("Please update the tasks For Data Logger Software", "OK"),
                       EntryForm("Data Logger Software", "OK", "Logging application v2"),
                       NoProjectOnline())
        ProjectAppContext.Instance.EditTemplate()
        DisposeForms()

        Dialogs.AssertAllAnswered()
        Assert.Equal(openProjects, AddinSession.App.Projects.Count)
        ' Reread from the working-folder file. The description changed, while both tasks kept
        ' their names, work types, skill sets and work. CSTasks(1), the second task, still links
        ' to the first task and keeps its resource.
        Dim edited = New CustomSolutionsManager().LoadCustomSolutions(2)(0)
        Assert.Equal("Logging application v2", edited.ComponentDescription)
        Assert.Equal({"Configure data logger", "Test data logger"}, edited.CSTasks.Select(Function(t) t.TaskName))
        Assert.Equal({"Design", "Test"}, edited.CSTasks.Select(Function(t) t.WorkType))
        Assert.Equal({"Engineer", "Technician"}, edited.CSTasks.Select(Function(t) t.SkillSet))
        Assert.Equal({480, 480}, edited.CSTasks.Select(Function(t) t.TaskWork))
        Assert.Equal("1", edited.CSTasks(1).TaskPredessors)
        Assert.Equal("Engineer 1", edited.CSTasks(1).TaskResource)
    End Sub

    <Fact>
    Public Sub Create_StopsOnBadOrEmptyNameAndCancelledForm_ThenGoesOnAfterOk()
        Prepare()
        Dim openProjects = AddinSession.App.Projects.Count
        Dim solutions = File.ReadAllText(LocalSolutions)
        ' "Plan A&B" is refused for invalid characters and the name is asked for again. An empty
        ' name then ends the routine, yet one new project is left open.
        Dialogs.Expect(NoProjectOnline(), Dialogs.TypeText("component name", "Plan A&B"),
                       Dialogs.Press("invalid characters", "OK"), Dialogs.TypeText("component name", ""))
        ProjectAppContext.Instance.CreateTemplate()
        Assert.True(Dialogs.AllUsed)
        Assert.Equal(openProjects + 1, AddinSession.App.Projects.Count)

        ' The blank template is dropped when the next routine cancels this one.
        Dialogs.Expect(Dialogs.Press("Cancel: CreateTemplate", "Yes"), NoProjectOnline(), Dialogs.TypeText("component name", "Spare Skid"),
                       NoProjectOnline(), EntryForm("Spare Skid", "Cancel"))
        ' LastMethod still names CreateTemplate from the first run, so the Cancel question comes
        ' first and is answered Yes. Cancelling the entry form ends this run.
        ProjectAppContext.Instance.CreateTemplate()
        DisposeForms()
        Assert.True(Dialogs.AllUsed)
        ' Seen records the text of each dialog shown, so this proves that the cancelled form led
        ' to no template-loading prompt.
        Assert.DoesNotContain(Dialogs.Seen, Function(s) s.Contains("Load Template"))

        ' In the third run the entry form is accepted and copying is declined, so the template
        ' starts with no tasks.
        Dialogs.Expect(Dialogs.Press("Cancel: CreateTemplate", "Yes"), NoProjectOnline(), Dialogs.TypeText("component name", "Spare Skid"),
                       NoProjectOnline(), EntryForm("Spare Skid", "OK"), Dialogs.Press("copy a  templates tasks", "No"),
                       Dialogs.Press("Please update the tasks for Spare Skid", "OK"))
        ProjectAppContext.Instance.CreateTemplate()
        DisposeForms()
        Dialogs.AssertAllAnswered()
        ' After three runs there is still only one project more than at the start, so each earlier
        ' blank template was closed when the next run cancelled it.
        Assert.Equal(openProjects + 1, AddinSession.App.Projects.Count)
        Assert.Equal("Spare Skid", AddinSession.App.ActiveProject.ProjectSummaryTask.Name)
        Assert.Equal(0, AddinSession.App.ActiveProject.Tasks.Count)
        ' Nothing was saved, so the working Custom Solutions file is unchanged.
        Assert.Equal(solutions, File.ReadAllText(LocalSolutions))
        AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        ' Reset so the next test does not face the Cancel question for this routine.
        ProjectAppContext.Instance.LastMethod = ""
    End Sub
End Class
