Option Explicit On
Option Infer On

''' <summary>
''' Makes project resources cover every Planner assignee and match their AD identity.
''' </summary>
Public Class IdentitySyncService

    Private ReadOnly _resourceRepo As ProjectResourceRepository
    Private ReadOnly _adClient As ADIdentityClient

    Public Sub New(resourceRepo As ProjectResourceRepository, adClient As ADIdentityClient)
        _resourceRepo = resourceRepo
        _adClient = adClient
    End Sub

    Public Sub SyncResources(ctx As SyncContext)
        ' Pass 0 — Ensure every UPN referenced by Planner exists as a resource
        ' Pass 1 — Normalize resources to AD identity
        ' Pass 2 — Final sanity check for duplicates
        EnsureAllPlannerUPNsExist(ctx)
        NormalizeProjectResources(ctx)
        ' Runs last, after both passes may have added or renamed resources.
        _resourceRepo.EnsureNoDuplicateUPNs()
    End Sub

    ' ============================================================
    '  PASS 0 — PLANNER IS AUTHORITATIVE FOR "MISSING RESOURCE" 
    ' ============================================================

    Private Sub EnsureAllPlannerUPNsExist(ctx As SyncContext)

        For Each pTask In ctx.PlannerData.Tasks

            ' Assignment keys are UPNs; a UPN is checked on every task it is assigned to.
            For Each upn In pTask.Assignments.Keys

                Dim resource = _resourceRepo.FindByUPN(upn)
                ' A lookup miss creates a resource; no resource is ever removed here.
                If resource Is Nothing Then
                    ' Planner references a user we don't yet know
                    ' We NEVER treat this as an error or delete it. Planner can reference anything, anytime.
                    ' We ALWAYS fix by creating a new resource.

                    CreateResourceFromAD(ctx, upn)

                End If

            Next

        Next

    End Sub

    Private Sub CreateResourceFromAD(ctx As SyncContext, upn As String)

        ' The cache is tried first; AD is called only on a miss, and the result is cached for
        ' later resources.
        Dim adIdentity As ADIdentity = ctx.ADCache.GetADI(upn)

        If adIdentity Is Nothing Then
            adIdentity = _adClient.Resolve(upn)
            ctx.ADCache.Add(adIdentity)
        End If

        Dim resource = _resourceRepo.Create()

        _resourceRepo.SetDisplayName(resource, adIdentity.DisplayName)
        ' Initials come from the AD display name, the same rule pass 1 applies.
        _resourceRepo.SetInitials(resource, _resourceRepo.ProjectDefaultInitials(adIdentity.DisplayName))
        _resourceRepo.SetUPN(resource, upn)
        _resourceRepo.SetADObjectId(resource, adIdentity.ObjectId)
        ' Marks resources this pass added, as distinct from ones already in the project.
        _resourceRepo.SetCreatedByPlannerSync(resource, True)

    End Sub

    ' ============================================================
    '  PASS 1 — NORMALIZE RESOURCES TO AD
    ' ============================================================

    Private Sub NormalizeProjectResources(ctx As SyncContext)

        For Each resource In ctx.ProjectResources

            ' The UPN is the only link to AD; resources without one keep their current values.
            Dim upn = resource.Fields("Planner / AD UPN")

            If upn Is Nothing Or upn = "" Then
                ' no UPN - we have no alternative but to use it as it is
                Continue For
            End If

            Dim adIdentity = ctx.ADCache.GetADI(CStr(upn))

            If adIdentity Is Nothing Then
                adIdentity = _adClient.Resolve(CStr(upn))
                ctx.ADCache.Add(adIdentity)
            End If

            ' --- normalize display name ---
            If resource.Name <> adIdentity.DisplayName Then
                _resourceRepo.SetDisplayName(resource, adIdentity.DisplayName)
            End If

            ' --- normalize initials ---
            Dim expectedInitials As String =
            _resourceRepo.ProjectDefaultInitials(adIdentity.DisplayName)

            ' Initials set by hand are overwritten whenever they differ from the derived ones.
            If resource.Initials <> expectedInitials Then
                _resourceRepo.SetInitials(resource, expectedInitials)
            End If

            ' --- stamp AD Object ID ---
            If resource.Fields("AD Object ID") <> adIdentity.ObjectId Then
                ' The object ID is stamped even when name and initials already match.
                _resourceRepo.SetADObjectId(resource, adIdentity.ObjectId)
            End If

        Next

    End Sub

End Class
