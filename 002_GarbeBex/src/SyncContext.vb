''' <summary>
''' Carries loaded Project resources and tasks, Planner data and AD identity lookups through every
''' sync step.
''' </summary>
Public Class SyncContext
    Public ProjectResources As List(Of ProjectResource)
    Public ProjectTasks As List(Of ProjectTask)

    Public PlannerData As PlannerContext
    Public ADCache As ADIdentityCache

    Public Property ADIdentityClient As ADIdentityClient
End Class
