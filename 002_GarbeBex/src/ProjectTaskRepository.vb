' Maps the non-summary tasks of the active MS Project plan to ProjectTask objects, keeping Planner
' sync metadata in named Fields that are backed by the task custom fields Text10–Text16 and
' Flag10–Flag12. LoadAll fills an in-memory list, and FindByPlannerTaskId, CreateFromPlanner and
' GetTasksInDisplayOrder work only on that list; SaveAll later writes the named fields back by
' task ID. The work methods instead read and write assignments and tasks directly on the live
' project, taking and returning hours while MS Project stores work in minutes. Resources are
' matched through the injected resource repository by UPN or primary email, and every method
' fetches the active project afresh.
Imports MSProject = Microsoft.Office.Interop.MSProject

Public Class ProjectTaskRepository

    ''' <summary>
    ''' Cache filled by LoadAll and extended by CreateFromPlanner; the query and ordering methods
    ''' read only this list, so LoadAll has to run before them or they see nothing.
    ''' </summary>
    Private ReadOnly _tasks As New List(Of GarbeBex.ProjectTask)
    ''' <summary>
    ''' Used to map MS Project resources to repository entries by UPN or primary email, and to set
    ''' AI-related resource properties.
    ''' </summary>
    Private ReadOnly _resources As GarbeBex.ProjectResourceRepository

    Public Sub New(resourceRepo As GarbeBex.ProjectResourceRepository)
        _resources = resourceRepo
    End Sub

    '====================================================================
    ' LOAD ALL TASKS
    '====================================================================
    Public Function LoadAll() As List(Of GarbeBex.ProjectTask)

        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        ' Reloading replaces the cache instead of appending, so calling LoadAll twice does not
        ' produce duplicate entries.
        _tasks.Clear()

        For Each t In project.Tasks

            ' Blank rows in the Tasks collection come back as Nothing, and summary tasks are left
            ' out, so SaveAll never writes to either through this list.
            If t Is Nothing OrElse t.Summary Then Continue For

            ' Id is the MS Project task ID; every other method finds the live task again with
            ' project.Tasks(Id).
            Dim pt As New GarbeBex.ProjectTask With {
                .Id = t.ID,
                .Name = t.Name
            }

            ' Planner metadata & sync state
            pt.Fields("Planner Task ID") = t.Text10
            pt.Fields("Planner Plan ID") = t.Text11
            pt.Fields("Planner Bucket ID") = t.Text12

            ' The "Last Known" values and the JSON snapshot are copied as raw text, with no
            ' parsing or validation.
            pt.Fields("Planner Order Hint (Last Known)") = t.Text13
            pt.Fields("Planner ETag (Last Known)") = t.Text14
            pt.Fields("Planner Percent Complete (Last Known)") = t.Text15

            pt.Fields("Planner Actuals (JSON Snapshot)") = t.Text16

            ' Flags are stored as Booleans in the same Fields dictionary, so it holds a mix of
            ' string and Boolean values.
            pt.Fields("Created by Planner Sync") = t.Flag10
            pt.Fields("Planner Actuals Require Resource Creation") = t.Flag11
            pt.Fields("Planner Identity Mismatch Detected") = t.Flag12

            _tasks.Add(pt)
        Next

        ' Returns the cache itself rather than a copy, so tasks added later by CreateFromPlanner
        ' also appear in the caller's list.
        Return _tasks
    End Function

    '====================================================================
    ' SAVE TASKS BACK TO PROJECT (writes custom fields 10–16 + flags)
    '====================================================================
    Public Sub SaveAll(tasks As List(Of GarbeBex.ProjectTask))
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        For Each pt In tasks
            ' The lookup uses the task ID captured at load or creation; inserting or deleting rows
            ' in between changes which task that ID refers to.
            Dim t As MSProject.Task = project.Tasks(pt.Id)
            ' Rows that are now blank are skipped without an error.
            If t Is Nothing Then Continue For

            ' Writing the name back lets a rename made on ProjectTask.Name reach the Project task.
            t.Name = pt.Name

            ' Planner metadata & sync state
            t.Text10 = pt.Fields("Planner Task ID")
            t.Text11 = pt.Fields("Planner Plan ID")
            t.Text12 = pt.Fields("Planner Bucket ID")

            t.Text13 = pt.Fields("Planner Order Hint (Last Known)")
            t.Text14 = pt.Fields("Planner ETag (Last Known)")
            t.Text15 = pt.Fields("Planner Percent Complete (Last Known)")

            t.Text16 = pt.Fields("Planner Actuals (JSON Snapshot)")

            ' The flag fields need Boolean-convertible values, which is what LoadAll and
            ' CreateFromPlanner put into Fields.
            t.Flag10 = pt.Fields("Created by Planner Sync")
            t.Flag11 = pt.Fields("Planner Actuals Require Resource Creation")
            t.Flag12 = pt.Fields("Planner Identity Mismatch Detected")
        Next
    End Sub

    '====================================================================
    ' QUERY: Find by Planner Task ID
    '====================================================================
    Public Function FindByPlannerTaskId(plannerId As String) As GarbeBex.ProjectTask
        ' Linear search over the cache only; if two tasks hold the same Planner ID, the first one
        ' in load order wins.
        For Each t In _tasks
            If t.Fields("Planner Task ID") = plannerId Then
                Return t
            End If
        Next
        ' Also returned when LoadAll has not run yet, because the cache is still empty.
        Return Nothing
    End Function

    '====================================================================
    ' CREATE TASK FROM PLANNER
    '====================================================================
    Public Function CreateFromPlanner(plannerTask As PlannerTask) As GarbeBex.ProjectTask

        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        ' Tasks.Add appends a new task named after the Planner title, and its ID is read straight
        ' away for the cached entry.
        Dim t = project.Tasks.Add(plannerTask.Title)

        Dim pt As New GarbeBex.ProjectTask With {
            .Id = t.ID,
            .Name = plannerTask.Title
        }

        ' Populate metadata
        pt.Fields("Planner Task ID") = plannerTask.Id
        pt.Fields("Planner Plan ID") = plannerTask.PlanId
        pt.Fields("Planner Bucket ID") = plannerTask.BucketId

        pt.Fields("Planner Order Hint (Last Known)") = plannerTask.OrderHint
        pt.Fields("Planner ETag (Last Known)") = plannerTask.ETag
        pt.Fields("Planner Percent Complete (Last Known)") = plannerTask.PercentComplete

        ' The actuals snapshot starts as an empty JSON object, not as blank text.
        pt.Fields("Planner Actuals (JSON Snapshot)") = "{}"

        ' Marks the task as made by the sync, in contrast with tasks read by LoadAll, which keep
        ' whatever Flag10 already holds.
        pt.Fields("Created by Planner Sync") = True
        pt.Fields("Planner Actuals Require Resource Creation") = False
        pt.Fields("Planner Identity Mismatch Detected") = False

        ' The task is added to the cache so FindByPlannerTaskId finds it at once; its metadata
        ' reaches Text10–Text16 only when SaveAll later runs over a list that contains it.
        _tasks.Add(pt)

        Return pt
    End Function

    '====================================================================
    ' ASSIGNMENT + ACTUAL WORK
    '====================================================================
    Public Sub SetActualWork(task As GarbeBex.ProjectTask,
                             res As GarbeBex.ProjectResource,
                             hours As Double)
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t As MSProject.Task = project.Tasks(task.Id)
        ' The resource is looked up by the repository's Id, which is used as the MS Project
        ' resource ID.
        Dim r As MSProject.Resource = project.Resources(res.Id)

        ' The method does nothing if either the task or the resource is missing, so the caller
        ' gets no signal.
        If t Is Nothing OrElse r Is Nothing Then Exit Sub

        ' Reuses the resource's existing assignment, adding one only when missing.
        Dim asg As MSProject.Assignment =
            EnsureAssignment(t, res)

        ' Converts hours to minutes, for example 2.5 h gives 150 minutes of actual work on this
        ' resource's assignment.
        asg.ActualWork = hours * 60
        ' Actual Work becomes authoritative MS Project value
    End Sub

    ''' <summary>
    ''' Returns the actual work, in hours, of the first assignment on the task that belongs to the
    ''' resource; it returns 0 if the task is missing or the resource has no assignment, for example
    ''' 150 minutes gives 2.5.
    ''' </summary>
    Public Function GetActualWork(task As GarbeBex.ProjectTask, res As GarbeBex.ProjectResource) As Double
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t = project.Tasks(task.Id)
        If t Is Nothing Then Return 0

        For Each asg In t.Assignments
            If asg.Resource.ID = res.Id Then Return asg.ActualWork / 60
        Next
        Return 0
    End Function

    '====================================================================
    ' REMAINING WORK
    '====================================================================
    Public Sub SetRemainingWork(task As GarbeBex.ProjectTask, hours As Double)
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t = project.Tasks(task.Id)
        If t Is Nothing Then Exit Sub

        ' Sets remaining work at task level, not per assignment; 3 h becomes 180 minutes.
        t.RemainingWork = hours * 60
    End Sub

    Public Function GetRemainingWork(task As GarbeBex.ProjectTask) As Double
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t = project.Tasks(task.Id)
        If t Is Nothing Then Return 0

        ' Converts minutes to hours, for example 90 minutes gives 1.5.
        Return t.RemainingWork / 60
    End Function

    '====================================================================
    ' RECALCULATE / AUTO REMAINING WORK
    '====================================================================
    Public Sub RecalculateRemainingWork(task As GarbeBex.ProjectTask)
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t = project.Tasks(task.Id)
        ' The task lookup only guards the call; the recalculation below, called late-bound through
        ' CObj, covers the whole project and not just this task.
        If t Is Nothing Then Exit Sub

        ' This simulates Project "Calculate Project" (F9)
        CObj(project.Application).CalculateProject()

    End Sub

    '====================================================================
    ' ASSIGNMENT DISTRIBUTION HANDLING (Active Project Cache)
    ' Provides a lightweight API for the orchestrator without mutating the
    ' project tasks desired state.
    '====================================================================
    Public Function GetAssignmentDistribution(task As GarbeBex.ProjectTask) As List(Of AssignmentDistribution)
        ' Builds a read-only snapshot of each assignment's actual and remaining hours, keyed by
        ' UPN, for tasks whose live row still exists.
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim list As New List(Of AssignmentDistribution)

        Dim t As Microsoft.Office.Interop.MSProject.Task = project.Tasks(task.Id)
        If t Is Nothing Then Return list

        For Each asg In t.Assignments
            ' Resources are matched by the UPN held in Text30 (older data: Text1), as the resource
            ' repository reads it; assignments whose UPN is not in the repository are left out.
            Dim r = _resources.FindByUPN(If(String.IsNullOrWhiteSpace(asg.Resource.Text30), asg.Resource.Text1, asg.Resource.Text30))
            ' Assignments whose resource has no matching repository entry are left out, so the
            ' list can be shorter than the task's assignment count.
            If r Is Nothing Then Continue For

            ' The UPN is taken from the matched repository resource's field, not from the
            ' assignment's custom text, so it is in the same form ApplyAssignmentDistribution
            ' passes to FindByUPN.
            Dim dist As New AssignmentDistribution With {
                .UPN = r.Fields("Planner / AD UPN"),
                .ActualWorkHours = asg.ActualWork / 60,
                .RemainingWorkHours = asg.RemainingWork / 60
            }

            list.Add(dist)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Replaces every assignment on the task with the given distribution; entries whose UPN or MS
    ''' Project resource cannot be found are dropped, so the task can end up with fewer assignments
    ''' than before, or none.
    ''' </summary>
    Public Sub ApplyAssignmentDistribution(task As GarbeBex.ProjectTask, dist As List(Of AssignmentDistribution))
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim t As Microsoft.Office.Interop.MSProject.Task = project.Tasks(task.Id)
        If t Is Nothing Then Exit Sub

        ' Clear & rebuild
        For Each asg In t.Assignments.Cast(Of MSProject.Assignment)().ToList()
            ' The assignments were copied into a list first, so deleting inside the loop does not
            ' change the collection being enumerated.
            asg.Delete()
        Next

        For Each d In dist
            Dim r = _resources.FindByUPN(d.UPN)
            If r Is Nothing Then Continue For

            Dim msRes As Microsoft.Office.Interop.MSProject.Resource = project.Resources(r.Id)
            If msRes Is Nothing Then Continue For

            ' Type.Missing leaves the assignment's units at MS Project's default.
            Dim asg = t.Assignments.Add(t.ID, msRes.ID, Type.Missing)
            ' Hours are converted to minutes, and actual work is set before remaining work, for
            ' example 1.5/2.0 h gives 90/120 minutes.
            asg.ActualWork = d.ActualWorkHours * 60
            asg.RemainingWork = d.RemainingWorkHours * 60
        Next
    End Sub

    '====================================================================
    ' ORDERING HELPERS (Project → Planner & Planner → Project)
    '====================================================================

    Public Function GetTasksInDisplayOrder() As List(Of GarbeBex.ProjectTask)

        ' Returns the cached tasks whose ID still resolves in the project, sorted by ascending
        ' task ID, which is Project's row order.
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        Dim list = _tasks _
        .Where(Function(t) project.Tasks(t.Id) IsNot Nothing) _
        .OrderBy(Function(t) project.Tasks(t.Id).ID) _
        .ToList()

        Return list
    End Function

    '====================================================================
    ' RESOURCE MERGE SUPPORT
    '====================================================================
    Public Sub ReassignAllWork(duplicate As GarbeBex.ProjectResource, primary As GarbeBex.ProjectResource)
        ' For each non-summary task that has an assignment for the duplicate resource, moves its
        ' remaining work onto the primary resource's assignment, creating one if needed, then
        ' deletes the duplicate's assignment; only remaining work is added, for example 240 + 180
        ' minutes gives 420.
        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        For Each t As Microsoft.Office.Interop.MSProject.Task In project.Tasks
            If t Is Nothing OrElse t.Summary Then Continue For

            Dim a1 = GetAssignment(t, duplicate)
            If a1 Is Nothing Then Continue For

            ' The primary assignment is fetched or created before the duplicate is deleted, so the
            ' remaining work can be added to it first.
            Dim a2 = EnsureAssignment(t, primary)

            ' Merge remaining work
            a2.RemainingWork += a1.RemainingWork

            ' Delete duplicate assignment
            a1.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Returns the first assignment whose resource ID equals res.Id, or Nothing; assignments with
    ''' no resource are passed over.
    ''' </summary>
    Private Function GetAssignment(t As MSProject.Task, res As GarbeBex.ProjectResource) As MSProject.Assignment
        For Each asg As MSProject.Assignment In t.Assignments
            If asg.Resource IsNot Nothing AndAlso asg.Resource.ID = res.Id Then
                Return asg
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the resource's existing assignment on the task, or adds one with default units, so
    ''' callers never create a second assignment for the same resource.
    ''' </summary>
    Private Function EnsureAssignment(t As MSProject.Task, res As GarbeBex.ProjectResource) As MSProject.Assignment
        Dim asg = GetAssignment(t, res)
        If asg IsNot Nothing Then Return asg

        Return t.Assignments.Add(t.ID, res.Id, Type.Missing)
    End Function

    '====================================================================
    ' AI CASE HELPER: CREATE AI EXECUTION TASK WITH REMAINING MINUS QA%
    ' - Source task keeps QA% of its remaining work
    ' - Non-QA remaining work goes to a new AI execution task
    ' - Sets the AI resource primary email
    ' - Marks the AI resource as AI material
    ' - Links the execution task as predecessor of the source task
    '====================================================================
    Public Function SwapResourceWorkToAiExecutionWithQaSuccessor(task As GarbeBex.ProjectTask,
                                                                 sourceResourceEmail As String,
                                                                 aiResourceEmail As String,
                                                                 Optional qaPercent As Double = 0.2) As GarbeBex.ProjectTask

        ' Splits the task's remaining work between a new AI execution task and the source task,
        ' then links the new task ahead of the source task; it throws if the task or the AI
        ' resource cannot be found.
        If task Is Nothing Then Throw New ArgumentNullException(NameOf(task))

        Dim project = ProjectAppContext.Instance.GetActiveProjectOrThrow()
        Dim sourceTask As MSProject.Task = project.Tasks(task.Id)
        If sourceTask Is Nothing Then Throw New InvalidOperationException("Task not found in active project.")

        ' Each email is tried as a primary email first and then as a UPN; if the source resource
        ' is still not found, only the task-level remaining work changes in step 3.
        Dim sourceResource = _resources.FindByPrimaryEmail(sourceResourceEmail)
        If sourceResource Is Nothing Then
            sourceResource = _resources.FindByUPN(sourceResourceEmail)
        End If

        Dim aiResource = _resources.FindByPrimaryEmail(aiResourceEmail)
        If aiResource Is Nothing Then
            aiResource = _resources.FindByUPN(aiResourceEmail)
        End If
        If aiResource Is Nothing Then Throw New InvalidOperationException("AI resource not found by primary email.")

        ' Ensure the AI resource carries its primary email and is marked as AI material
        _resources.SetPrimaryEmail(aiResource, aiResourceEmail)
        _resources.SetResourceAsAiMaterial(aiResource)

        ' Limits the QA share to the range 0.05–0.95, for example 0 becomes 0.05 and 1.5 becomes
        ' 0.95.
        qaPercent = Math.Max(0.05, Math.Min(0.95, qaPercent))

        ' Negative remaining work is treated as 0; for example, 600 minutes gives 10 h, so QA at
        ' 0.2 is 2.00 h and execution is 8.00 h.
        Dim totalRemainingHours As Double = Math.Max(0, CDbl(sourceTask.RemainingWork / 60.0))
        Dim qaRemainingHours As Double = Math.Round(totalRemainingHours * qaPercent, 2)
        ' Execution is the total minus the rounded QA share, so the two parts add back to the
        ' total to within rounding.
        Dim executionRemainingHours As Double = Math.Max(0, Math.Round(totalRemainingHours - qaRemainingHours, 2))

        ' Step 1: Create a new MSP task for AI execution.
        ' Auto scheduled, copying Text 1-3 / Number 1-3 from the source task.
        Dim executionTask As MSProject.Task = project.Tasks.Add($"{sourceTask.Name} - AI Execution")
        ' Auto-scheduled, so the predecessor link added in step 4 drives the new task's dates.
        executionTask.Manual = False ' auto scheduling mode
        executionTask.Text1 = sourceTask.Text1
        executionTask.Text2 = sourceTask.Text2
        executionTask.Text3 = sourceTask.Text3
        executionTask.Number1 = sourceTask.Number1
        executionTask.Number2 = sourceTask.Number2
        executionTask.Number3 = sourceTask.Number3
        ' Task-level remaining work is set before any assignment exists, so the new task carries
        ' the hours even if no resource is assigned below.
        executionTask.RemainingWork = executionRemainingHours * 60

        ' Step 2: Assign AI resource and give it execution remaining minus QA%.
        Dim executionResource = project.Resources(aiResource.Id)
        ' If the AI resource has no MS Project resource, the execution task stays unassigned and
        ' keeps only its task-level remaining work.
        If executionResource IsNot Nothing Then
            Dim aiAsg As MSProject.Assignment = executionTask.Assignments.Add(executionTask.ID, executionResource.ID, Type.Missing)

            ' Set the remaining work if the AI is not just an AI agent, i.e. it's an AI employee
            If Not _resources.IsAiMaterialResource(aiResource) Then
                aiAsg.RemainingWork = executionRemainingHours * 60
            End If

        End If


        ' Step 3: The original task keeps QA% as remaining work, waiting for QA after the AI execution.

        sourceTask.RemainingWork = qaRemainingHours * 60
        ' The source resource's assignment is also set to the QA hours, so task and assignment
        ' agree, for example 2 h gives 120 minutes.
        If sourceResource IsNot Nothing Then
            Dim sourceAsg As MSProject.Assignment = GetAssignment(sourceTask, sourceResource)
            If sourceAsg IsNot Nothing Then
                sourceAsg.RemainingWork = qaRemainingHours * 60
            End If
        End If

        ' Step 4: Add the new execution task as predecessor of the original task

        AddPredecessorLink(sourceTask, executionTask.ID)

        ' The returned ProjectTask has only Id and Name, carries no Planner fields, and is not
        ' added to the cache.
        Return New ProjectTask With {
            .Id = executionTask.ID,
            .Name = executionTask.Name
        }
    End Function

    ''' <summary>
    ''' Adds an ID to the task's comma-separated Predecessors text unless it is already there, for
    ''' example "3,7" plus 12 gives "3,7,12"; matching compares whole trimmed entries, so an entry
    ''' with a link-type or lag suffix counts as different text.
    ''' </summary>
    Private Sub AddPredecessorLink(targetTask As MSProject.Task, predecessorTaskId As Integer)
        ' Non-positive IDs and a missing task are ignored.
        If targetTask Is Nothing OrElse predecessorTaskId <= 0 Then Exit Sub

        ' Convert.ToString turns a Nothing predecessor value into an empty string, which the next
        ' check handles.
        Dim currentText As String = Convert.ToString(targetTask.Predecessors)
        Dim idText As String = predecessorTaskId.ToString()

        If String.IsNullOrWhiteSpace(currentText) Then
            targetTask.Predecessors = idText
            Exit Sub
        End If

        Dim parts = currentText.Split(","c) _
                      .Select(Function(x) x.Trim()) _
                      .Where(Function(x) x.Length > 0) _
                      .ToList()

        ' An ID that is already listed leaves the text unchanged, so repeated calls do not add
        ' duplicate links.
        If parts.Any(Function(x) String.Equals(x, idText, StringComparison.OrdinalIgnoreCase)) Then Exit Sub

        parts.Add(idText)
        targetTask.Predecessors = String.Join(",", parts)
    End Sub

End Class
