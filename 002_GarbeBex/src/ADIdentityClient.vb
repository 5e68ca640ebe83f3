' Turns UPNs into ADIdentity records by fetching each user's JSON through GraphClient and copying
' its display name and id. BuildCache gathers UPNs from every Planner task's assignment keys, then
' from each resource's UPN field. It resolves a UPN only when the cache lacks it, so each distinct
' UPN costs one blocking lookup.
Imports System.Text.Json
Public Class ADIdentityClient
    Private ReadOnly _graph As GraphClient

    Public Sub New(graph As GraphClient)
        _graph = graph
    End Sub

    Public Function Resolve(upn As String) As ADIdentity
        Dim userTask = _graph.GetUserByUPN(upn)
        ' Waits synchronously on the calling thread; a failed lookup surfaces here as an
        ' AggregateException.
        userTask.Wait()
        Using userJson As JsonDocument = userTask.Result

        ' The UPN is stored exactly as passed in, so it matches the key BuildCache checks.
        Dim identity As New ADIdentity With {.UPN = upn}

        Dim root = userJson.RootElement
        ' A missing property leaves the field Nothing instead of failing.
        If root.TryGetProperty("displayName", Nothing) Then
            identity.DisplayName = root.GetProperty("displayName").GetString()
        End If

        If root.TryGetProperty("id", Nothing) Then
            identity.ObjectId = root.GetProperty("id").GetString()
        End If

        Return identity
        End Using
    End Function

    Public Function BuildCache(plannerData As PlannerContext, projectResources As List(Of ProjectResource)) As ADIdentityCache
        Dim cache As New ADIdentityCache()

        ' 1. Add UPNs from Planner tasks
        For Each task In plannerData.Tasks
            For Each upn In task.Assignments.Keys
                If Not cache.Contains(upn) Then
                    cache.Add(Resolve(upn))
                End If
            Next
        Next

        ' 2. Add UPNs from project resource sheet
        For Each res In projectResources
            Dim upnObj = res.Fields("Planner / AD UPN")
            ' Resources with a blank UPN are skipped.
            If upnObj Is Nothing Or upnObj = "" Then Continue For
            Dim upn As String = CStr(upnObj)
            If Not cache.Contains(upn) Then
                cache.Add(Resolve(upn))
            End If
        Next

        Return cache
    End Function

End Class
