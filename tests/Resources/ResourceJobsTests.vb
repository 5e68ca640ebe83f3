''' <summary>
''' The Resource Changes and Project to Project jobs (Change Manager, Change Resource, AI Managed, Transfer Task),
''' each run from the code its ribbon handler calls once the subscription check passes.
''' </summary>
Public Class ResourceJobsTests
    ''' <summary>
    ''' Every test drives the jobs through this one shared instance, so each job acts on whatever
    ''' project the host holds as active when it is called, normally the one the test created last.
    ''' </summary>
    Private Shared Function Context() As GarbeBex.ProjectAppContext
        Return GarbeBex.ProjectAppContext.Instance
    End Function

    ''' <summary>Assigns the resource to the task with this much work (minutes).</summary>
    Private Shared Function Assign(pj As MSProject.Project, taskId As Integer, res As MSProject.Resource, work As Double) As MSProject.Assignment
        ' Project's Assignments.Add takes the task ID and then the resource ID, and Work is set
        ' afterwards in minutes, so 600 means ten hours.
        Dim a = pj.Tasks(taskId).Assignments.Add(taskId, res.ID)
        a.Work = work
        Return a
    End Function

    ''' <summary>
    ''' Takes the first assignment on the task whose resource name matches exactly and returns its
    ''' remaining work in minutes.
    ''' </summary>
    Private Shared Function RemainingOf(pj As MSProject.Project, taskId As Integer, resourceName As String) As Double
        For Each a As MSProject.Assignment In pj.Tasks(taskId).Assignments
            If a.ResourceName = resourceName Then Return CDbl(a.RemainingWork)
        Next
        ' -1 means the resource has no assignment on the task, which a later test uses to prove
        ' that no assignment was created.
        Return -1
    End Function

    ''' <summary>Writes the shared ResourceProfiles.xml into the repository: name, skill sets, rating, ...</summary>
    Private Shared Function ShareProfiles(ParamArray values As Object()) As String
        ' Values come in triples of name, skill sets and rating, so the argument count must be a
        ' multiple of three or the loop indexes past the end. Each call replaces the whole file.
        Dim file = Path.Combine(AddinSession.Repository, "ResourceProfiles.xml")
        Dim xml = "<ResourceProfiles xmlns=""http://www.example.com/ResourceProfiles.xsd"">"
        For i = 0 To values.Length - 1 Step 3
            xml &= $"<ResourceProfile><ResourceName>{values(i)}</ResourceName><SkillSets>{values(i + 1)}</SkillSets><PerformanceRating>{values(i + 2)}</PerformanceRating></ResourceProfile>"
        Next
        IO.File.WriteAllText(file, xml & "</ResourceProfiles>")
        Return file
    End Function

    ''' <summary>
    ''' The first half expects every task's manager to become the host user after one OK.
    ''' </summary>
    <Fact>
    Public Sub ChangeManager_MakesTheUserEveryTasksManager_AndStopsAtATaskWithoutOne()
        Dim pj = TestProjects.NewProject("Design", "Build")
        For Each t As MSProject.Task In pj.Tasks
            t.StatusManagerName = "Old PM"
        Next
        Dialogs.Expect(Dialogs.Press("Changing Of the manager", "OK"))
        Context.ChangeManager()
        Assert.All(pj.Tasks.Cast(Of MSProject.Task)(), Sub(t) Assert.Equal(AddinSession.App.UserName, t.StatusManagerName))

        ' In the second project, task 2 has no manager, so the job is expected to warn about the
        ' project server after task 1 and stop. Task 1 changes, task 2 stays empty and task 3
        ' keeps its old manager.
        pj = TestProjects.NewProject("Design", "Build", "Test")
        pj.Tasks(1).StatusManagerName = "Old PM"
        pj.Tasks(3).StatusManagerName = "Old PM"
        Dialogs.Expect(Dialogs.Press("connected To a project server", "OK"), Dialogs.Press("Changing Of the manager", "OK"))
        Context.ChangeManager()
        Assert.Empty(Dialogs.Unexpected)
        Assert.Equal(AddinSession.App.UserName, pj.Tasks(1).StatusManagerName)
        Assert.Equal("", pj.Tasks(2).StatusManagerName)
        Assert.Equal("Old PM", pj.Tasks(3).StatusManagerName)
    End Sub

    ''' <summary>
    ''' Ann has rating 2 in the repository. Bob has no profile, so his skills and rating are asked
    ''' first, and then "ann" in lower case is matched to Ann. Bob's rating of 3 over Ann's 2 gives
    ''' the 1.5 multiplier, which the dialog reports.
    ''' </summary>
    <Fact>
    Public Sub ChangeResource_UsesRepositoryProfiles_AsksMissingOnes_AndMovesRemainingWorkByRatingRatio()
        Dim pj = TestProjects.NewProject("Wire panel", "Test panel", "Write manual")
        Dim ann = pj.Resources.Add("Ann"), bob = pj.Resources.Add("Bob")
        Assign(pj, 1, ann, 600)
        pj.Tasks(1).Text3 = "Electrical"
        Assign(pj, 2, ann, 480).ActualWork = 120
        Assign(pj, 2, bob, 60)
        Assign(pj, 3, bob, 240)
        Dim repositoryFile = ShareProfiles("Ann", "Electrical", 2)

        Dialogs.Expect(Dialogs.TypeText("skill sets for resource 'Bob'", "Writing"),
                       Dialogs.TypeText("rating for resource 'Bob'", "3"),
                       Dialogs.TypeText("resource name to replace", "ann"),
                       Dialogs.TypeText("replacement resource name", "Bob"),
                       Dialogs.Press("Skill Mismatch", "Yes"),
                       Dialogs.Press("Effort multiplier applied: 1.5", "OK"))
        Context.ChangeResource()
        Dialogs.AssertAllAnswered()
        ' Ann's skill sets, read from the repository profile, are expected in the resource's
        ' Text2.
        Assert.Equal("Electrical", ann.Text2)
        ' Task 1: Ann's 600 remaining minutes times 1.5 gives Bob 900, and Ann is left with 0.
        Assert.Equal(0.0, RemainingOf(pj, 1, "Ann"))
        Assert.Equal(900.0, RemainingOf(pj, 1, "Bob"))
        ' Task 2: Ann had 480 - 120 = 360 remaining. 360 times 1.5 = 540, added to Bob's existing
        ' 60, gives 600. Ann's 120 actual minutes stay on the task.
        Assert.Equal(0.0, RemainingOf(pj, 2, "Ann"))
        Assert.Equal(120.0, CDbl(pj.Tasks(2).ActualWork))
        Assert.Equal(600.0, RemainingOf(pj, 2, "Bob"))
        ' Task 3 never had Ann, so Bob's 240 minutes are untouched.
        Assert.Equal(240.0, RemainingOf(pj, 3, "Bob"))
        ' Bob's answers are expected to be written back into the shared repository file as a new
        ' profile.
        Dim saved = File.ReadAllText(repositoryFile)
        Assert.Contains("<ResourceName>Bob</ResourceName>", saved)
        Assert.Contains("<SkillSets>Writing</SkillSets>", saved)
        Assert.Contains("<PerformanceRating>3</PerformanceRating>", saved)
    End Sub

    ''' <summary>
    ''' Three separate runs, each ending early: an unknown name, a replacement that matches the
    ''' original without regard to case, and a declined skill mismatch (Bob's Writing against the
    ''' task's Electrical). Both profiles exist, so no profile questions are asked.
    ''' </summary>
    <Fact>
    Public Sub ChangeResource_StopsOnAnUnknownName_TheSameResourceTwice_AndADeclinedSkillMismatch()
        Dim pj = TestProjects.NewProject("Wire panel")
        Dim ann = pj.Resources.Add("Ann"), bob = pj.Resources.Add("Bob")
        ShareProfiles("Ann", "Electrical", 2, "Bob", "Writing", 1)
        Assign(pj, 1, ann, 600)
        pj.Tasks(1).Text3 = "Electrical"

        Dialogs.Expect(Dialogs.TypeText("resource name to replace", "Carl"),
                       Dialogs.Press("Resource to replace was not found", "OK"),
                       Dialogs.TypeText("resource name to replace", "Ann"),
                       Dialogs.TypeText("replacement resource name", "ANN"),
                       Dialogs.Press("must be different", "OK"),
                       Dialogs.TypeText("resource name to replace", "Ann"),
                       Dialogs.TypeText("replacement resource name", "Bob"),
                       Dialogs.Press("Skill Mismatch", "No"))
        Context.ChangeResource()
        Context.ChangeResource()
        Context.ChangeResource()
        Dialogs.AssertAllAnswered()
        ' Because every run stopped, Ann keeps all 600 minutes and Bob gets no assignment.
        Assert.Equal(600.0, RemainingOf(pj, 1, "Ann"))
        Assert.Equal(-1.0, RemainingOf(pj, 1, "Bob"))
    End Sub

    ''' <summary>
    ''' Bot is a material resource. Both e-mail addresses are in mixed case, and the dialog is
    ''' expected to show them lower-cased.
    ''' </summary>
    <Fact>
    Public Sub AiSplit_MovesTheSelectedTasksWorkToAnAiExecutionTask_AndKeepsTheQaShare()
        Dim pj = TestProjects.NewProject("Design", "Build")
        Dim ann = pj.Resources.Add("Ann"), bot = pj.Resources.Add("Code Agent")
        ann.Text30 = "Ann@Example.com"
        bot.Text30 = "Agent@Example.com"
        bot.Type = MSProject.PjResourceTypes.pjResourceTypeMaterial
        Assign(pj, 2, ann, 600)
        ' Selecting task 2 lets the job use the selection instead of asking for a task ID.
        AddinSession.App.EditGoTo(2)

        Dialogs.Expect(Dialogs.Use("Current Human Resource Email", Sub(f)
                                                                        Assert.Equal("ann@example.com", Dialogs.Find(Of ComboBox)(f)(0).Text)
                                                                        Assert.Equal("agent@example.com", Dialogs.Find(Of ComboBox)(f)(1).Text)
                                                                        ' A value of 25 leaves 25% of the work on the
                                                                        ' human's task. Worked through: 600 × 0.75 = 450
                                                                        ' moves to the new task and 150 stays with Ann.
                                                                        Dialogs.Find(Of NumericUpDown)(f)(0).Value = 25
                                                                        Dialogs.Click(f, "OK")
                                                                    End Sub),
                       Dialogs.Press("AI execution task created", "OK"))
        Context.SwapSelectedTaskToAiExecution()
        Dialogs.AssertAllAnswered()
        ' The new task is appended as task 3.
        Dim execution = pj.Tasks(3)
        Assert.Equal("Build - AI Execution", execution.Name)
        Assert.Equal(450.0, CDbl(execution.RemainingWork))
        Assert.Equal("Code Agent", execution.Assignments(1).ResourceName)
        Assert.Equal(150.0, RemainingOf(pj, 2, "Ann"))
        ' The original task is expected to become a successor of the execution task, while task 1
        ' gains no link.
        Assert.Equal("3", pj.Tasks(2).Predecessors)
        Assert.Equal("", pj.Tasks(1).Predecessors)
        ' The agent's stored address is expected to be lower-cased after the run.
        Assert.Equal("agent@example.com", bot.Text30)
    End Sub

    ''' <summary>
    ''' Nothing is selected, so each run asks for an ID. The runs stop on a non-numeric ID, on an ID
    ''' with no task, and on cancelling the e-mail dialog for a valid ID. None of them may add a
    ''' task or move Ann's work.
    ''' </summary>
    <Fact>
    Public Sub AiSplit_WithoutSelection_AsksForAnId_AndStopsOnABadOrUnknownIdOrACancelledDialog()
        Dim pj = TestProjects.NewProject("Design", "Build")
        Dim ann = pj.Resources.Add("Ann")
        ann.Text30 = "ann@example.com"
        Assign(pj, 1, ann, 600)

        Dialogs.Expect(Dialogs.TypeText("Enter target Task ID", "abc"),
                       Dialogs.Press("valid non-summary task selection or task ID is required", "OK"),
                       Dialogs.TypeText("Enter target Task ID", "99"),
                       Dialogs.Press("Task not found", "OK"),
                       Dialogs.TypeText("Enter target Task ID", "1"),
                       Dialogs.Press("Current Human Resource Email", "Cancel"))
        Context.SwapSelectedTaskToAiExecution()
        Context.SwapSelectedTaskToAiExecution()
        Context.SwapSelectedTaskToAiExecution()
        Dialogs.AssertAllAnswered()
        Assert.Equal(2, pj.Tasks.Count)
        Assert.Equal(600.0, RemainingOf(pj, 1, "Ann"))
    End Sub

    <Fact>
    Public Sub TransferTask_CopiesTheCheckedTasksWithFieldsAndAssignments_IntoTheActiveProject()
        Dim source = TestProjects.NewProject("Wire panel", "Test panel", "Write manual")
        Dim ann = source.Resources.Add("Ann"), bob = source.Resources.Add("Bob")
        Assign(source, 1, ann, 600).ActualWork = 120
        Assign(source, 2, ann, 240)
        Assign(source, 2, bob, 120)
        source.Tasks(1).Text3 = "Electrical"
        ' The target is created last, so it is the active project the tasks are transferred into.
        ' Text3 is renamed to SkillSet there before the transfer.
        Dim target = TestProjects.NewProject("Plan")
        AddinSession.App.CustomFieldRename(MSProject.PjCustomField.pjCustomTaskText3, "SkillSet")
        ' The target already has "bob" in lower case. The test expects the source's Bob to be
        ' matched to it without regard to case, not added again (see the count check below).
        target.Resources.Add("bob")

        Dialogs.Expect(Dialogs.Use("From Project", Sub(f)
                                                       Dim combo = Dialogs.Find(Of ComboBox)(f)(0)
                                                       combo.SelectedItem = source.Name
                                                       Dim list = Dialogs.Find(Of CheckedListBox)(f)(0)
                                                       ' The list shows each source task as "ID - Name", in
                                                       ' ID order.
                                                       Assert.Equal({"1 - Wire panel", "2 - Test panel", "3 - Write manual"}, list.Items.Cast(Of Object)().Select(Function(i) i.ToString()))
                                                       list.SetItemChecked(0, True)
                                                       list.SetItemChecked(1, True)
                                                       Dialogs.Click(f, "Transfer")
                                                   End Sub),
                       Dialogs.Press("2 task(s) were transferred", "OK"))
        Context.TransferTask()
        Dialogs.AssertAllAnswered()
        ' Checked tasks are appended after the target's existing task, in source order.
        Assert.Equal({"Plan", "Wire panel", "Test panel"}, target.Tasks.Cast(Of MSProject.Task)().Select(Function(t) t.Name))
        Assert.Equal("Electrical", target.Tasks(2).Text3)
        ' Work 600 and actual work 120 are carried over together, with the skill value in Text3.
        Assert.Equal(600.0, CDbl(target.Tasks(2).Work))
        Assert.Equal(120.0, CDbl(target.Tasks(2).ActualWork))
        ' Ann is added to the target, and Bob's work of 120 lands on the existing "bob".
        Assert.Equal("Ann,bob", target.Tasks(3).ResourceNames)
        Assert.Equal(120.0, RemainingOf(target, 3, "bob"))
        Assert.Equal(1, target.Resources.Cast(Of MSProject.Resource)().Count(Function(r) r.Name.Equals("bob", StringComparison.OrdinalIgnoreCase)))
        ' The source project is left unchanged.
        Assert.Equal(3, source.Tasks.Count)
    End Sub

    <Fact>
    Public Sub TransferTask_WarnsWhenNoTaskIsChecked_AndCancelTransfersNothing()
        Dim source = TestProjects.NewProject("Wire panel")
        Dim target = TestProjects.NewProject("Plan")
        Dialogs.Expect(Dialogs.Use("From Project", Sub(f)
                                                       Dialogs.Find(Of ComboBox)(f)(0).SelectedItem = source.Name
                                                       ' Transfer with nothing checked raises the warning
                                                       ' inside this handler, so the next expectation
                                                       ' answers it before Cancel closes the form.
                                                       Dialogs.Click(f, "Transfer")
                                                       Dialogs.Click(f, "Cancel")
                                                   End Sub),
                       Dialogs.Press("Select at least one task to transfer", "OK"))
        Context.TransferTask()
        Dialogs.AssertAllAnswered()
        Assert.Equal(1, target.Tasks.Count)
    End Sub
End Class
