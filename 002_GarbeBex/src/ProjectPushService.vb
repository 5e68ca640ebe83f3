' Sends Project task progress back to the linked Planner tasks. Each Project task in the sync
' context is matched to a task in the context's Planner data through its stored Planner Task ID;
' unlinked or unmatched tasks are skipped. A task with zero remaining work is marked complete in
' Planner. Otherwise its assignment distribution is turned into a percent complete and pushed
' together with the assignments. Both calls carry the ETag that the pull service stored on the
' Project task.
Imports System.Net.Http
Public Class ProjectPushService
    Private ReadOnly _taskRepo As ProjectTaskRepository
    Private ReadOnly _resourceRepo As ProjectResourceRepository
    Private ReadOnly _planner As PlannerApiClient

    Public Sub New(taskRepo As ProjectTaskRepository,
               resourceRepo As ProjectResourceRepository,
               planner As PlannerApiClient)
        _taskRepo = taskRepo
        _resourceRepo = resourceRepo
        _planner = planner
    End Sub

    Public Sub PushProjectToPlanner(ctx As SyncContext)

        For Each projTask In ctx.ProjectTasks

            ' Get linked planner task
            Dim pid = projTask.Fields("Planner Task ID")
            If pid Is Nothing Or pid = "" Then
                Continue For
            End If

            Dim plannerTask = ctx.PlannerData.FindTask(pid.ToString)
            If plannerTask Is Nothing Then Continue For

            ' Remaining work
            Dim remaining = _taskRepo.GetRemainingWork(projTask)

            If remaining = 0 Then
                ' Task is complete → mark complete in planner
                HandleProjectCompletion(projTask, plannerTask)
                Continue For
            End If

            ' Retrieve assignment distribution (actual + remaining)
            Dim distribution = _taskRepo.GetAssignmentDistribution(projTask)

            ' Compute the completion status
            Dim percentComplete = ComputePercentComplete(distribution)

            ' Push completion status + assignments in one PATCH
            _planner.UpdateAssignments(plannerTask,
                                    distribution,
                                    percentComplete,
                                    projTask.Fields("Planner ETag (Last Known)"))

        Next
    End Sub

    Private Sub HandleProjectCompletion(projTask As ProjectTask, plannerTask As PlannerTask)
        ' Avoids a second completion call for tasks that Planner already shows as done.
        If plannerTask.PercentComplete = 100 Then Exit Sub
        _planner.MarkTaskComplete(plannerTask, projTask.Fields("Planner ETag (Last Known)"))
    End Sub

    Private Function ComputePercentComplete(dist As List(Of AssignmentDistribution)) As Integer
        Dim actual = dist.Sum(Function(d) d.ActualWorkHours)
        Dim remaining = dist.Sum(Function(d) d.RemainingWorkHours)

        ' Returns 0 when no hours are recorded at all, which prevents division by zero.
        If actual + remaining = 0 Then Return 0

        ' Weights by hours across all assignments, e.g. 6 actual and 2 remaining give 100 * 6 / 8
        ' = 75; CInt rounds halves to even.
        Return CInt(100 * actual / (actual + remaining))
    End Function

End Class
