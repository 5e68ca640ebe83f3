' Scheduling and resource commands for the active Microsoft Project plan, each public command
' calling InitializeProject before touching Project. LevelMe copies work resources and unfinished
' tasks into ACSResource and ACSTask lists, lets the ACS model optimize them, then writes the
' results back as leveling delays or reschedule updates. UpdateStatus rolls the plan forward to
' the Monday of the current week and collapses finished or inactive summary tasks. ChangeResource
' and SwapSelectedTaskToAiExecution move remaining work between resources, using the private
' helpers at the end to list work resources and read each resource's email.
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.MSProject
Imports System.Threading
Imports Google.OrTools
Imports GarbeBex.Control
Imports Microsoft.Office.Interop
Imports Application = Microsoft.Office.Interop.MSProject.Application
Imports System.IO
Imports System.Text.Json

Partial Public NotInheritable Class ProjectAppContext

    ''' <summary> Resource Level The current ACS Project </summary>
    Public Sub LevelMe()
        Try
            ' Initialize the project and application
            InitializeProject() ' calls the project properties just to make sure they are populated
            Project.Activate() '' ensure project is active in this state

            ' Define the ACSproject model

            Dim ACStasks As New List(Of ACSTask)
            Dim ACSresources As New List(Of ACSResource)
            ' Now includes the time of day, so a fallback status date and the Monday derived from
            ' it keep that time.
            Dim Nowdate As Date = Now   ' set the NowDate
            ' When the status date holds no date, the current moment is stored as the status date
            ' so the week calculation below always has a value.
            If Not IsDate(Project.StatusDate) Then Project.StatusDate = Nowdate
            Dim newstatusdate As Date = Project.StatusDate
            ' DayOfWeek counts Sunday as 0, so subtracting 1 makes Monday 0; Sunday becomes -1 and
            ' is wrapped to 6 on the next line. A Wednesday status date gives 2, so endoflastweek
            ' lands on the Monday two days earlier; a Sunday gives 6 and lands on the preceding
            ' Monday.
            Dim dayofweek As Integer = newstatusdate.DayOfWeek - 1
            If dayofweek < 0 Then dayofweek = dayofweek + 7
            Dim endoflastweek As Date = newstatusdate.AddDays(-dayofweek)

            ' Start by loading the Project with resources that have capacities
            Try
                ' Each work resource becomes one ACSResource keyed by UniqueID, which the tasks
                ' below point to through RID; a resource with MaxUnits 0.5 gets a capacity of 4,
                ' and material or cost resources are not given to the model.
                For Each resource As Microsoft.Office.Interop.MSProject.Resource In Project.Resources
                    ' just add the work resources and set the capacity to the max Units 1.0 = 8
                    If resource.Type = PjResourceTypes.pjResourceTypeWork Then
                        ACSresources.Add(New ACSResource With {
                                .RID = resource.UniqueID,
                                .Capacity = resource.MaxUnits * 8
                            })
                    End If
                Next
            Catch ex As Exception
                ' A failure here only shows a message; the method goes on with whatever resources
                ' were added before the error.
                MessageBox.Show("An error occurred while adding resources: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' now process the Tasks
            Try
                ' Blank task rows come back as Nothing, and only active, non-summary tasks that
                ' still have remaining work and are under 100 percent complete are sent to the
                ' model.
                For Each task As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                    If task IsNot Nothing AndAlso Not task.Summary AndAlso task.RemainingWork <> 0 AndAlso task.PercentComplete < 100 AndAlso task.Active Then
                        ' only get one resource assignemnt 
                        If task.Assignments.Count > 0 Then
                            Dim sourceAssignment As Microsoft.Office.Interop.MSProject.Assignment = Nothing
                            ' Starting at zero means an assignment with no remaining work is never
                            ' picked; if none qualifies, the task is left out of the model
                            ' entirely.
                            Dim maxRemainingWork As Double = 0
                            ' possible duplicate selection we want the largest one since that represents the physical resource
                            For Each assignment As Microsoft.Office.Interop.MSProject.Assignment In task.Assignments
                                ' The strict greater-than keeps the first of several equally large
                                ' work assignments.
                                If assignment.ResourceType = PjResourceTypes.pjResourceTypeWork AndAlso assignment.RemainingWork > maxRemainingWork Then
                                    maxRemainingWork = assignment.RemainingWork
                                    sourceAssignment = assignment
                                End If
                            Next
                            If sourceAssignment IsNot Nothing Then
                                Dim projectStart As Date = Project.Start
                                ' DateDiff returns projectStart minus task.Start in days, so a
                                ' task starting three days before the project start gives 3 and
                                ' one starting ten days after gives -10, which the next line
                                ' clamps to 0. dayend uses the same direction with the finish
                                ' date, so it is negative whenever the task finishes after the
                                ' project start.
                                Dim dayShift As Integer = DateDiff(DateInterval.Day, task.Start, projectStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                Dim dayend As Integer = DateDiff(DateInterval.Day, task.Finish, projectStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                If dayShift < 0 Then dayShift = 0 ' ACS can not deal with start week before project start ?
                                ' Duration and Demand are taken from the object model in its own
                                ' units, and Lag starts from the task's current leveling delay so
                                ' the model can keep or change it.
                                ACStasks.Add(New ACSTask With {
                                             .Name = task.Name,
                                             .ID = task.ID,
                                             .Duration = task.Duration,
                                             .Demand = sourceAssignment.RemainingWork,
                                             .Lag = task.LevelingDelay,
                                             .StartDate = dayShift,
                                             .EndDate = dayend,
                                             .RID = sourceAssignment.Resource.UniqueID
                                         })
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                ' As with resources, an error stops collecting tasks, but the model is still built
                ' and optimized with the tasks gathered so far.
                MessageBox.Show("An error occurred while adding tasks: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' Create the ACS Project Model
            Dim acsModel As New ACS(ACStasks, ACSresources)

            ' Perform the level and optimization
            acsModel.OptimizeSchedule()

            '' update the project with the leveling delays
            For Each task As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                If task Is Nothing Then Continue For
                ' select task by ID
                For Each aCStask In acsModel.ACStasks
                    If aCStask.ID = task.ID Then
                        ' special case for tasks already started pctcomplete > 0
                        ' Force the delay of a NA(no available resources) to be the start date of the task (aka the default) 
                        If task.PercentComplete = 0 AndAlso aCStask.Lag > 0 Then
                            task.LevelingDelay = aCStask.Lag
                        Else
                            ' UpdateProject below is called with All set to False, so it acts only
                            ' on the selected task; going to the task by its ID selects it first.
                            Project.Application.EditGoTo(task.ID)
                            Dim newstartdate As Date
                            If aCStask.StartDate > 0 Then
                                ' The day count is passed as a duration string such as "3d", so
                                ' Project adds working days on the project calendar rather than
                                ' calendar days.
                                newstartdate = Project.Application.DateAdd(task.Start, Math.Abs(aCStask.StartDate).ToString & "d")
                            Else
                                ' A StartDate of zero subtracts nothing, so the new date equals
                                ' the current start before the lower bound on the next lines is
                                ' applied.
                                newstartdate = Project.Application.DateSubtract(task.Start, Math.Abs(aCStask.StartDate).ToString & "d")
                                ' When No available resource we can not push the task before the current status date
                                If newstartdate < endoflastweek Then newstartdate = endoflastweek
                            End If
                            ' pjReschedule moves the uncompleted work of the selected task to
                            ' start after newstartdate.
                            Project.Application.UpdateProject(False, newstartdate, Microsoft.Office.Interop.MSProject.PjProjectUpdate.pjReschedule)
                        End If
                        Exit For
                    End If
                Next
            Next
            ' The completion message appears even when the resource or task loops reported an
            ' error, because those errors are caught locally.
            MessageBox.Show("Project leveling and optimization complete. Please review the updated schedule.", "LevelMe", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Errors anywhere else end the command silently unless Gdebug is set.
            If Globals.ThisAddIn.Gdebug Then MessageBox.Show("An error occurred in LevelMe: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub ' LevelMe

    ''' <summary>Roll the project forward weekly </summary>
    Public Sub UpdateStatus()
        ' we do not process status date until the user manually chooses to update the project
        ' this is complex logic since the user updates actuals to the status date 
        ' then updates status date to the current date
        ' then we update the project to the current date
        Try
            InitializeProject() ' calls the project properties just to make sure they are populated
            ' The name check only warns; the next line points Project at the active project either
            ' way, so the rest of the update works on whatever project is active.
            If Project.Name <> App.ActiveProject.Name Then
                ' if we switch projects we really should reset the initialization
                MsgBox("We have switched To this project")
            End If

            Project = App.ActiveProject
            Project.Activate() '' ensure project is active in this state


            ' make sure we start with showing all tasks
            Try
                ' Expanding every outline level first means the collapsing done at the end starts
                ' from a fully visible outline; a failure here is reported without stopping the
                ' update.
                Project.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' Normalize to the start of the current week to rollup status date
            ' to roll the project forward week by week we adjust the update date to work with weekly ebs, timesheet, and labor hour logic
            ' alot of this logic depends on task rollups (summary task) lower level tasks will start to count wheh rollups change, etc...
            Dim nowdate As Date = Now
            ' Same Monday calculation as in LevelMe, but based on the current moment rather than
            ' the status date; run on a Thursday, endoflastweek is the Monday three days earlier,
            ' at the current time of day.
            Dim dayofweek As Integer = nowdate.DayOfWeek - 1
            If dayofweek < 0 Then dayofweek = dayofweek + 7
            Dim endoflastweek As Date = nowdate.AddDays(-dayofweek)
            ' we need 2 different updates
            Try
                ' UpdateProc runs before the status date changes, so it still sees the previous
                ' status date.
                UpdateProc()
                ' Created a backdated schedule so the schedule update work
                Project.StatusDate = endoflastweek
                Project.Application.UpdateProject(True, endoflastweek, Microsoft.Office.Interop.MSProject.PjProjectUpdate.pjReschedule)
                Project.StatusDate = nowdate
                ' Update the only visible task to those that have work to do
                For Each t As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                    If t Is Nothing Then Continue For
                    ' Summary tasks that are inactive or fully complete are collapsed, leaving
                    ' only branches with open work expanded.
                    If t.Summary AndAlso (Not t.Active OrElse t.PercentComplete = 100) Then
                        t.OutlineHideSubTasks()
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("An Error occurred While updating the project   " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ' Shown only when the update step above completed without error.
            MsgBox("The project has been updated To the current week!")
        Catch ex As Exception
            ' Same debug-only reporting as in LevelMe.
            If Globals.ThisAddIn.Gdebug Then MessageBox.Show("An Error occurred In update status " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub '' UpdateStatus

    ''' <summary>Swap one resource assignment for another while preserving unfinished work effort.</summary>
    Public Sub ChangeResource()
        InitializeProject()

        ' Checked before Project is replaced with the active project, so a missing project stops
        ' the command before any prompt appears.
        If Project Is Nothing Then
            MessageBox.Show("No active project found.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Project = App.ActiveProject
        Project.Activate()

        Dim templateManager As New TemplateFileManager()
        ' Sync failures are ignored so the command continues with whatever profiles are already
        ' available.
        Try
            templateManager.SyncFileFromRepository("ResourceProfiles.xml")
        Catch
        End Try

        ' Profile handling runs in a fixed order: metadata fields are created, stored profiles are
        ' copied onto project resources, every work resource is checked, and the resulting
        ' profiles are saved and pushed to the repository before any work is moved.
        EnsureResourceMetadataFields()
        ApplyGlobalResourceProfilesToProjectResources()
        Dim workResources As List(Of Microsoft.Office.Interop.MSProject.Resource) = GetWorkResources()
        If workResources.Count < 2 Then
            MessageBox.Show("At least two work resources are required to change assignments.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        For Each resource In workResources
            ' A False result for any one resource stops the whole command, so no profiles are
            ' saved and no assignments change.
            If Not EnsureResourceProfile(resource) Then
                Return
            End If
        Next
        SaveGlobalResourceProfilesFromProjectResources()
        Try
            templateManager.SyncFileToRepository("ResourceProfiles.xml")
        Catch
        End Try

        Dim resourcePrompt As String = String.Join(", ", workResources.Select(Function(r) r.Name))
        Dim fromName As String = InputBox("Enter the resource name to replace:" & vbCrLf & resourcePrompt, "Change Resource", "")
        ' A cancelled or blank InputBox ends the command without a message.
        If String.IsNullOrWhiteSpace(fromName) Then Return

        ' Names match without regard to case; if two work resources share a name, the first in
        ' project order is used.
        Dim fromResource As Microsoft.Office.Interop.MSProject.Resource =
                    workResources.FirstOrDefault(Function(r) r.Name.Equals(fromName, StringComparison.OrdinalIgnoreCase))

        If fromResource Is Nothing Then
            MessageBox.Show("Resource to replace was not found.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim toName As String = InputBox("Enter the replacement resource name:" & vbCrLf & resourcePrompt, "Change Resource", "")
        If String.IsNullOrWhiteSpace(toName) Then Return

        Dim toResource As Microsoft.Office.Interop.MSProject.Resource =
                    workResources.FirstOrDefault(Function(r) r.Name.Equals(toName, StringComparison.OrdinalIgnoreCase))

        If toResource Is Nothing Then
            MessageBox.Show("Replacement resource was not found.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Comparing IDs catches the same resource entered twice with different letter case.
        If fromResource.ID = toResource.ID Then
            MessageBox.Show("The replacement resource must be different from the current resource.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim fromEfficiency As Integer = GetResourcePerformanceRating(fromResource)
        Dim toEfficiency As Integer = GetResourcePerformanceRating(toResource)

        ' A rating of 0 is treated as missing and stops the command before any work moves.
        If fromEfficiency = 0 OrElse toEfficiency = 0 Then
            MessageBox.Show("Both resources must have a valid performance rating from 1 to 3.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The / operator divides as Double, so moving work from a rating 2 resource to a rating 3
        ' resource gives a multiplier of 1.5, not 1.
        Dim effortMultiplier As Double = toEfficiency / fromEfficiency

        ' Mismatches are counted before anything changes, so answering No leaves every assignment
        ' as it was.
        Dim mismatchCount As Integer = CountSkillMismatchesForSwap(fromResource, toResource)
        If mismatchCount > 0 Then
            Dim ignoreSkillMatchAnswer = MessageBox.Show(
                "The replacement resource does not match required task skill sets for " & mismatchCount & " task(s)." & vbCrLf &
                "Do you want to continue and override skill matching?",
                "Skill Mismatch",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning)
            If ignoreSkillMatchAnswer = DialogResult.No Then Return
        End If

        Dim updatedCount As Integer = 0
        For Each t As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
            If t Is Nothing OrElse t.Assignments Is Nothing OrElse t.Assignments.Count = 0 Then Continue For

            Dim sourceAssignment As Microsoft.Office.Interop.MSProject.Assignment = Nothing
            Dim targetAssignment As Microsoft.Office.Interop.MSProject.Assignment = Nothing
            ' If a task holds several assignments for the same resource, the last one seen is
            ' used.
            For Each a As Microsoft.Office.Interop.MSProject.Assignment In t.Assignments
                If a Is Nothing Then Continue For
                If a.ResourceID = fromResource.ID Then
                    sourceAssignment = a
                ElseIf a.ResourceID = toResource.ID Then
                    targetAssignment = a
                End If
            Next

            ' Tasks without the outgoing resource, or where its remaining work is already zero,
            ' are skipped and not counted.
            If sourceAssignment Is Nothing OrElse sourceAssignment.RemainingWork <= 0 Then Continue For

            ' CInt first rounds the remaining work to a whole number, then the multiplied value is
            ' rounded half away from zero; 481 with a multiplier of 1.5 gives 721.5, stored as
            ' 722.
            Dim oldRemaining As Integer = CInt(sourceAssignment.RemainingWork)
            Dim newRemaining As Integer = CInt(Math.Max(0, Math.Round(oldRemaining * effortMultiplier, MidpointRounding.AwayFromZero)))

            ' The outgoing assignment keeps its actual work but has nothing left to do; it is not
            ' removed from the task.
            sourceAssignment.RemainingWork = 0

            If targetAssignment Is Nothing Then
                ' A new assignment for the replacement is created only when the task had none for
                ' that resource.
                targetAssignment = t.Assignments.Add(t.ID, toResource.ID)
            End If

            ' Adding rather than assigning keeps work the replacement already had on the task; a
            ' target with 100 remaining that receives 722 ends with 822.
            targetAssignment.RemainingWork += newRemaining

            ' Counts tasks changed, not hours moved, for the summary message below.
            updatedCount += 1
        Next

        MessageBox.Show(
            "Updated " & updatedCount & " task assignment(s)." & vbCrLf &
            "Effort multiplier applied: " & effortMultiplier.ToString("0.##") & " (" & fromResource.Name & " rating " & fromEfficiency & " -> " & toResource.Name & " rating " & toEfficiency & ").",
            "Change Resource",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub ' Change Resource

    ''' <summary>Split selected task effort into AI execution + QA rework successor using the selected task or a task ID from an InputBox.</summary>
    Public Sub SwapSelectedTaskToAiExecution()
        InitializeProject()

        If Project Is Nothing Then
            MessageBox.Show("No active project found.", "AI Task Split", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim selectedTask As Microsoft.Office.Interop.MSProject.Task = Nothing
        Try
            ' ActiveCell can throw when no cell is active, so a failure is treated like having no
            ' selection.
            selectedTask = App.ActiveCell.Task
        Catch
            selectedTask = Nothing
        End Try

        ' A missing or summary selection falls back to asking for an ID; non-numeric, zero or
        ' negative input stops the command here.
        If selectedTask Is Nothing OrElse selectedTask.Summary Then
            Dim idText As String = InputBox("Enter target Task ID for AI execution split:", "AI Task Split")
            Dim taskId As Integer
            If Not Integer.TryParse(idText, taskId) OrElse taskId <= 0 Then
                MessageBox.Show("A valid non-summary task selection or task ID is required.", "AI Task Split", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Try
                ' The collection is looked up with the entered number; a failed lookup or a blank
                ' row leaves Nothing and is rejected just below.
                selectedTask = Project.Tasks(taskId)
            Catch
                selectedTask = Nothing
            End Try
            If selectedTask Is Nothing OrElse selectedTask.Summary Then
                MessageBox.Show("Task not found or task is a summary task.", "AI Task Split", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If

        Dim workEmails As New List(Of String)
        Dim materialEmails As New List(Of String)

        ' Each resource with a name and an email adds that email once to the list for its type,
        ' compared without case; resources without an email are never offered in the dialog.
        For Each res As Microsoft.Office.Interop.MSProject.Resource In Project.Resources
            If res Is Nothing OrElse String.IsNullOrWhiteSpace(res.Name) Then Continue For
            Dim resEmail As String = GetPrimaryResourceEmail(res)
            If String.IsNullOrWhiteSpace(resEmail) Then Continue For

            If res.Type = PjResourceTypes.pjResourceTypeWork AndAlso Not workEmails.Contains(resEmail, StringComparer.OrdinalIgnoreCase) Then
                workEmails.Add(resEmail)
            End If

            If res.Type = PjResourceTypes.pjResourceTypeMaterial AndAlso Not materialEmails.Contains(resEmail, StringComparer.OrdinalIgnoreCase) Then
                materialEmails.Add(resEmail)
            End If
        Next

        ' When no material resource has an email, the AI choice list is filled from the work
        ' emails instead.
        If materialEmails.Count = 0 Then
            For Each w In workEmails
                If Not materialEmails.Contains(w, StringComparer.OrdinalIgnoreCase) Then
                    materialEmails.Add(w)
                End If
            Next
        End If

        Dim sourceDefaultEmail As String = GetDefaultSourceResourceEmail(selectedTask)

        ' The first material email is the preselected AI target, or empty when no emails were
        ' found at all.
        Dim defaultAiEmail As String = If(materialEmails.Count > 0, materialEmails(0), String.Empty)

        Dim selectedSourceEmail As String = String.Empty
        Dim selectedAiEmail As String = String.Empty

        Dim selectedQaPercent As Double = 0.2
        ' The dialog is seeded with 20 while the local fallback is 0.2; only the dialog's
        ' QaPercent value, passed on unchanged, reaches the repository, and any result other than
        ' OK leaves the project untouched.
        Using dlg As New AiTaskSplitDialog(workEmails, materialEmails, sourceDefaultEmail, defaultAiEmail, 20)
            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            selectedSourceEmail = dlg.SelectedSourceEmail
            selectedAiEmail = dlg.SelectedAiEmail
            selectedQaPercent = dlg.QaPercent
        End Using


        Dim resourceRepository As New ProjectResourceRepository()
        ' The full resource list is loaded before the split and the same list is saved back after
        ' it.
        Dim resourceList = resourceRepository.LoadAll()

        Dim taskRepository As New ProjectTaskRepository(resourceRepository)
        ' Only the task's ID and name are copied into the model handed to the repository.
        Dim taskModel As New ProjectTask() With {.Id = selectedTask.ID, .Name = selectedTask.Name}

        ' Both emails are trimmed before the call; the split and the QA successor are produced
        ' inside the repository.
        taskRepository.SwapResourceWorkToAiExecutionWithQaSuccessor(
                    taskModel,
                    selectedSourceEmail.Trim(),
                    selectedAiEmail.Trim(),
                    selectedQaPercent)

        resourceRepository.SaveAll(resourceList)

        MessageBox.Show("AI execution task created and original task reduced to QA effort.",
                        "AI Task Split",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
    End Sub ' Swap Selected Task To AIResource Execution


    ''' <summary>Get the email of the work resource with the most remaining work on the task.</summary>
    Private Function GetDefaultSourceResourceEmail(selectedTask As Microsoft.Office.Interop.MSProject.Task) As String
        ' A task with no work assignments yields an empty string, which leaves the dialog without
        ' a preselected source.
        If selectedTask Is Nothing OrElse selectedTask.Assignments Is Nothing Then Return String.Empty

        Dim chosenAssignment As Microsoft.Office.Interop.MSProject.Assignment = Nothing
        For Each assignment As Microsoft.Office.Interop.MSProject.Assignment In selectedTask.Assignments
            If assignment Is Nothing OrElse assignment.Resource Is Nothing Then Continue For
            If assignment.Resource.Type <> PjResourceTypes.pjResourceTypeWork Then Continue For

            ' The strict greater-than keeps the first of several equally loaded work assignments.
            If chosenAssignment Is Nothing OrElse assignment.RemainingWork > chosenAssignment.RemainingWork Then
                chosenAssignment = assignment
            End If
        Next

        If chosenAssignment Is Nothing Then
            Return String.Empty
        End If

        Return GetPrimaryResourceEmail(chosenAssignment.Resource)
    End Function

    ''' <summary>Return the resource email as a trimmed, lowercase string.</summary>
    Private Function GetPrimaryResourceEmail(res As Microsoft.Office.Interop.MSProject.Resource) As String
        If res Is Nothing Then Return String.Empty

        Dim emailValue As String
        Try
            ' Properties are read by name at run time; EMailAddress is tried first, then Email,
            ' and if both fail or are blank the custom text fields below are used.
            emailValue = Convert.ToString(CallByName(res, "EMailAddress", CallType.Get)).Trim()
        Catch
            Try
                emailValue = Convert.ToString(CallByName(res, "Email", CallType.Get)).Trim()
            Catch
                emailValue = String.Empty
            End Try
        End Try

        If String.IsNullOrWhiteSpace(emailValue) Then
            ' Text30 is checked before Text1; the first non-blank value wins.
            emailValue = Convert.ToString(res.Text30).Trim()
        End If
        If String.IsNullOrWhiteSpace(emailValue) Then
            emailValue = Convert.ToString(res.Text1).Trim()
        End If

        ' Because every email is lower-cased here, the duplicate checks in
        ' SwapSelectedTaskToAiExecution see a single spelling per address.
        Return If(emailValue, String.Empty).Trim().ToLowerInvariant()
    End Function

    ''' <summary>List the work resources in the project that are valid for replacement.</summary>
    Private Function GetWorkResources() As List(Of Microsoft.Office.Interop.MSProject.Resource)
        Dim workResources As New List(Of Microsoft.Office.Interop.MSProject.Resource)
        For Each resource As Microsoft.Office.Interop.MSProject.Resource In Project.Resources
            ' Blank rows, unnamed resources and non-work resources are dropped, so the
            ' two-resource check in ChangeResource counts only named work resources.
            If resource Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(resource.Name) Then Continue For
            If resource.Type <> PjResourceTypes.pjResourceTypeWork Then Continue For
            workResources.Add(resource)
        Next
        Return workResources
    End Function

    Private Function GetResourceProfilesFilePath() As String
        ' Uses the same file name that ChangeResource syncs to and from the repository, placed in
        ' the add-in's working folder.
        Return Path.Combine(Globals.ThisAddIn.WorkingFolder, "ResourceProfiles.xml")
    End Function

End Class
