' Copies Planner task state into Project tasks. For each Planner task in the sync context, it
' finds or creates the linked Project task, writes the Planner identifiers into custom fields,
' applies each assignee's actual hours, and then recalculates remaining work. An assignee with no
' matching Project resource gets a new resource built from an AD identity, which is read from the
' context's cache first and resolved through the identity client otherwise. A completed Planner
' task has its remaining work forced to zero after the recalculation. The per-assignee hours are
' stored on the task as a JSON snapshot.
Imports System.Text.Json
Public Class PlannerPullService
    Private ReadOnly _taskRepo As ProjectTaskRepository
    Private ReadOnly _resourceRepo As ProjectResourceRepository

    Public Sub New(taskRepo As ProjectTaskRepository, resourceRepo As ProjectResourceRepository)
        _taskRepo = taskRepo
        _resourceRepo = resourceRepo
    End Sub

    Public Sub PullPlannerIntoProject(ctx As SyncContext)
        For Each plannerTask In ctx.PlannerData.Tasks
            Dim projTask As ProjectTask = _taskRepo.FindByPlannerTaskId(plannerTask.Id)

            ' New tasks are flagged and added to ctx.ProjectTasks, so any later pass over that
            ' list, such as the push service, includes them.
            If projTask Is Nothing Then
                'Create New Project Task
                projTask = _taskRepo.CreateFromPlanner(plannerTask)
                projTask.Fields("Created by Planner Sync") = True
                ctx.ProjectTasks.Add(projTask)
            End If

            ' 2. ENSURE METADATA
            UpdatePlannerMetadata(projTask, plannerTask)

            ' 3. CAPTURE AND APPLY ACTUALS
            Dim plannerActuals = ExtractPlannerActuals(plannerTask)

            ApplyActualsToProject(ctx, projTask, plannerActuals)

            ' 4. RECALC REMAINING WORK
            _taskRepo.RecalculateRemainingWork(projTask)

            ' A task counts as done at 100 percent or when it has any completion date; zeroing
            ' comes after RecalculateRemainingWork so the recalculated value is overwritten.
            If plannerTask.PercentComplete = 100 Or plannerTask.CompletedDateTime IsNot Nothing Then
                _taskRepo.SetRemainingWork(projTask, 0)
            End If

            ' 5. WRITE SNAPSHOT FIELD
            projTask.Fields("Planner Actuals (JSON Snapshot)") = ToJson(plannerActuals)
        Next
    End Sub

    Private Sub UpdatePlannerMetadata(projTask As ProjectTask, plannerTask As PlannerTask)
        projTask.Fields("Planner Task ID") = plannerTask.Id
        projTask.Fields("Planner Plan ID") = plannerTask.PlanId
        projTask.Fields("Planner Bucket ID") = plannerTask.BucketId
        projTask.Fields("Planner ETag (Last Known)") = plannerTask.ETag
        projTask.Fields("Planner Order Hint (Last Known)") = plannerTask.OrderHint
        projTask.Fields("Planner Percent Complete (Last Known)") = plannerTask.PercentComplete
    End Sub

    ''' <summary>
    ''' Builds a map from assignee key to actual hours; the source dictionary ignores case, so the
    ''' keys are already distinct. A task with no assignments yields an empty map and no actuals are
    ''' applied.
    ''' </summary>
    Private Function ExtractPlannerActuals(plannerTask As PlannerTask) As Dictionary(Of String, Double)
        Dim result As New Dictionary(Of String, Double)

        For Each kvp In plannerTask.Assignments
            Dim resourceName As String = kvp.Key
            Dim info As PlannerAssignment = kvp.Value
            result(resourceName) = info.ActualWorkHours
        Next

        Return result
    End Function

    Private Sub ApplyActualsToProject(ctx As SyncContext,
                                      projTask As ProjectTask,
                                      plannerActuals As Dictionary(Of String, Double))

        ' Each assignment key is used as a UPN when looking up the Project resource.
        For Each upn In plannerActuals.Keys
            Dim hours = plannerActuals(upn)

            ' Check if resource already exists
            Dim existingResource As ProjectResource = _resourceRepo.FindByUPN(upn)

            If existingResource Is Nothing Then
                ' 1. Resolve AD Identity
                Dim adiResolve As ADIdentity = ctx.ADCache.GetADI(upn)
                ' A newly resolved identity goes into the cache, so later lookups of the same UPN
                ' in this context skip the client call.
                If adiResolve Is Nothing Then
                    adiResolve = ctx.ADIdentityClient.Resolve(upn)
                    ctx.ADCache.Add(adiResolve)
                End If

                '2. Create a new placeholder resource
                existingResource = _resourceRepo.Create()
                _resourceRepo.SetDisplayName(existingResource, adiResolve.DisplayName)
                _resourceRepo.SetInitials(existingResource, _resourceRepo.ProjectDefaultInitials(adiResolve.DisplayName))
                _resourceRepo.SetUPN(existingResource, upn)
                _resourceRepo.SetADObjectId(existingResource, adiResolve.ObjectId)
                _resourceRepo.SetCreatedByPlannerSync(existingResource, True)

                ' The flag is set on the task, not the resource, and records that at least one
                ' resource had to be created for this task's actuals.
                projTask.Fields("Planner Actuals Require Resource Creation") = True

            End If

            ' Apply Actual
            _taskRepo.SetActualWork(projTask, existingResource, hours)
        Next
    End Sub

    ''' <summary>
    ''' Uses default System.Text.Json options, so the actuals map becomes a JSON object such as
    ''' {"key":4.5}.
    ''' </summary>
    Private Function ToJson(obj As Object) As String
        Return JsonSerializer.Serialize(obj)
    End Function
End Class
