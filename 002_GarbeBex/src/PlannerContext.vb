' Holds in-memory lists of Planner plans, buckets and tasks and finds items in them by Id.
Imports Microsoft.Graph.Models

Public Class PlannerContext
    Public Plans As List(Of PlannerPlan)
    Public Buckets As List(Of PlannerBucket)
    Public Tasks As List(Of PlannerTask)

    ''' <summary>
    ''' Scans in list order and returns the first match, or Nothing when no Id matches; a Tasks list
    ''' that is Nothing throws on the loop.
    ''' </summary>
    Public Function FindTask(taskId As String) As PlannerTask
        For Each t In Tasks
            If t.Id = taskId Then Return t
        Next
        Return Nothing
    End Function

    Public Function FindBucket(bucketId As String) As PlannerBucket
        For Each b In Buckets
            If b.Id = bucketId Then Return b
        Next
        Return Nothing
    End Function

    Public Function FindPlan(planId As String) As PlannerPlan
        For Each p In Plans
            If p.Id = planId Then Return p
        Next
        Return Nothing
    End Function
End Class
