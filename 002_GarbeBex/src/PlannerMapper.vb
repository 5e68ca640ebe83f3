' Turns a Microsoft Graph PlannerTask and its optional details into a ProjectTask. Title, dates,
' percent complete and description are copied onto the task. Planner-only values such as plan,
' bucket, order hint, priority and completion time go into Fields. A fixed source tag and the
' task's ETag go into ProviderMetadata.
Imports Microsoft.Graph.Models

Public Class PlannerMapper

    Public Function FromPlannerTask(task As PlannerTask, details As Microsoft.Graph.Models.PlannerTaskDetails) As ProjectTask
        ' Notes stays Nothing when details is Nothing, because of the ?. operator.
        Dim result As New ProjectTask With {
            .UniqueId = task.Id,
            .Name = task.Title,
            .Start = task.StartDateTime,
            .Finish = task.DueDateTime,
            .PercentComplete = task.PercentComplete,
            .Notes = details?.Description
        }

        With result.Fields
            .Item("PlanId") = task.PlanId
            .Item("BucketId") = task.BucketId
            .Item("OrderHint") = task.OrderHint
            .Item("Priority") = task.Priority
            .Item("CompletedDateTime") = task.CompletedDateTime
            ' When the task has no assignments, the Assignments key is not written at all.
            If task.Assignments IsNot Nothing Then
                Dim assignees As New List(Of String)
                ' Only the assignment keys (user ids) are kept, and the assignment values are
                ' dropped.
                For Each userId In task.Assignments.Keys
                    assignees.Add(userId)
                Next
                .Item("Assignments") = assignees
            End If
        End With

        result.ProviderMetadata("Source") = "Planner"
        result.ProviderMetadata("ETag") = task.ETag

        Return result
    End Function

End Class
