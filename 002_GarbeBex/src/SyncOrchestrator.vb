''' <summary>
''' Runs one full synchronisation pass between the active MS Project plan, Planner and AD
''' identities. The constructor builds every sync service over the same two repositories and
''' clients, so all steps work on one shared repository state. RunSync loads resources, tasks and
''' the Planner plan context, blocking on the async call through .Result, then builds the AD cache
''' from them and places everything in one SyncContext that each step receives. The steps run in a
''' fixed order (identities, Planner pull, Project push, ordering, notifications), so any change one
''' step makes to the context is visible to the steps after it. Both SaveAll calls run once at the
''' end, and an exception from any step means they are never reached; ctx.ProjectTasks is the task
''' repository's own cached list, so tasks added through CreateFromPlanner before saving are written
''' too.
''' </summary>
Public Class SyncOrchestrator

    Private ReadOnly _resourceRepo As ProjectResourceRepository
    Private ReadOnly _taskRepo As ProjectTaskRepository
    Private ReadOnly _adClient As ADIdentityClient
    Private ReadOnly _planner As PlannerApiClient

    Private ReadOnly _identitySync As IdentitySyncService
    Private ReadOnly _plannerPull As PlannerPullService
    Private ReadOnly _projectPush As ProjectPushService
    Private ReadOnly _orderingSync As OrderingSyncService
    Private ReadOnly _notifications As NotificationService

    Public Sub New(resourceRepo As ProjectResourceRepository,
                   taskRepo As ProjectTaskRepository,
                   adClient As ADIdentityClient,
                   planner As PlannerApiClient)

        _resourceRepo = resourceRepo
        _taskRepo = taskRepo
        _adClient = adClient
        _planner = planner

        ' Instantiate sync services
        _identitySync = New IdentitySyncService(_resourceRepo, _adClient)
        _plannerPull = New PlannerPullService(_taskRepo, _resourceRepo)
        _projectPush = New ProjectPushService(_taskRepo, _resourceRepo, _planner)
        _orderingSync = New OrderingSyncService(_taskRepo, _planner)
        _notifications = New NotificationService()
    End Sub

    Public Sub RunSync()

        ' ------------------------------------------------------------------
        ' CONTEXT INITIALIZATION (LoadAll placement)
        ' ------------------------------------------------------------------
        Dim ctx As New SyncContext With {
            .ProjectResources = _resourceRepo.LoadAll(),
            .ProjectTasks = _taskRepo.LoadAll(),
            .PlannerData = _planner.LoadPlanContext(String.Empty).Result
        }

        ctx.ADCache = _adClient.BuildCache(ctx.PlannerData, ctx.ProjectResources)
        ctx.ADIdentityClient = _adClient

        ' ------------------------------------------------------------------
        ' SYNC STEPS
        ' ------------------------------------------------------------------

        _identitySync.SyncResources(ctx)
        _plannerPull.PullPlannerIntoProject(ctx)
        _projectPush.PushProjectToPlanner(ctx)
        _orderingSync.SyncOrdering(ctx)
        _notifications.EmitNotifications(ctx)

        ' ------------------------------------------------------------------
        ' SAVE OPERATIONS (Execute only once, here)
        ' ------------------------------------------------------------------
        _resourceRepo.SaveAll(ctx.ProjectResources)
        _taskRepo.SaveAll(ctx.ProjectTasks)

    End Sub

End Class
