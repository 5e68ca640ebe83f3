' Pushes the project's task display order to Planner by giving each linked task an order hint that
' sorts after the previous one. Tasks with no Planner Task ID, or whose ID is not found in the
' synced Planner data, are skipped and do not advance the hint. Each new hint is sent with the
' task's last known ETag and then stored back on the task.
Option Explicit On
Option Infer On

Public Class OrderingSyncService

    Private ReadOnly _taskRepo As ProjectTaskRepository
    Private ReadOnly _planner As PlannerApiClient

    Public Sub New(taskRepo As ProjectTaskRepository, planner As PlannerApiClient)
        _taskRepo = taskRepo
        _planner = planner
    End Sub

    Public Sub SyncOrdering(ctx As SyncContext)

        Dim orderedTasks As List(Of ProjectTask) = _taskRepo.GetTasksInDisplayOrder()

        Dim previousHint As String = Nothing

        For Each pt As ProjectTask In orderedTasks

            Dim plannerTaskId = pt.Fields("Planner Task ID")

            If plannerTaskId Is Nothing _
           Or plannerTaskId = "" Then
                Continue For
            End If

            Dim plannerTask As PlannerTask = ctx.PlannerData.FindTask(CStr(plannerTaskId))

            If plannerTask Is Nothing Then
                Continue For
            End If

            ' compose "strictly greater" hint
            Dim newHint As String = ComposeOrderHint(previousHint)

            _planner.UpdateOrderHint(
            plannerTask,
            newHint,
            CStr(pt.Fields("Planner ETag (Last Known)"))
        )

            pt.Fields("Planner Order Hint (Last Known)") = newHint

            ' advance cursor
            previousHint = newHint

        Next

    End Sub

    Private Function ComposeOrderHint(previousHint As String) As String

        If previousHint Is Nothing Then
            ' leftmost task
            Return " !"
        Else
            ' For example, the first linked task gets " !", the second " !!" and the third " !!!",
            ' so each hint is one character longer than the one before.
            Return previousHint & "!"
        End If

    End Function

End Class
