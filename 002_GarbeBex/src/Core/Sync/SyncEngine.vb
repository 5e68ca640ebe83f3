' Pushes one container's tasks from a named primary provider to every other provider. Tasks are
' paired by UniqueId across the tasks of both sides, the delta engine classifies each pair, and on
' Created or Updated the primary's task is written to the other provider. None and Deleted leave
' that provider unchanged.
Imports System.Collections.Generic
Imports System.Linq
Imports GarbeBex.Core.Sync

Namespace Core.Sync
Public Class SyncEngine
    Private ReadOnly _deltaEngine As IDeltaEngine
    Private ReadOnly _providers As IReadOnlyList(Of ITaskProvider)

    Public Sub New(deltaEngine As IDeltaEngine, providers As IEnumerable(Of ITaskProvider))
        _deltaEngine = deltaEngine
        ' The providers are copied into a list once, so the sequence passed in is enumerated only
        ' here.
        _providers = providers.ToList()
    End Sub

    Public Sub SyncContainer(containerId As String, primaryProviderName As String)
        ' Single throws unless exactly one provider name matches, ignoring case.
        Dim primary = _providers.Single(Function(p) String.Equals(p.Name, primaryProviderName, StringComparison.OrdinalIgnoreCase))
        Dim secondaries = _providers.Where(Function(p) Not String.Equals(p.Name, primaryProviderName, StringComparison.OrdinalIgnoreCase)).ToList()

        Dim primaryTasks = primary.GetTasks(containerId).ToList()
        ' A duplicate UniqueId on either side makes ToDictionary throw.
        Dim primaryByUid = primaryTasks.ToDictionary(Function(t) t.UniqueId)

        For Each p In secondaries
            Dim secTasks = p.GetTasks(containerId).ToList()
            Dim secByUid = secTasks.ToDictionary(Function(t) t.UniqueId)
            Dim allUids = New HashSet(Of String)(primaryByUid.Keys)
            allUids.UnionWith(secByUid.Keys)
            For Each uid In allUids
                Dim pt As ProjectTask = Nothing
                Dim st As ProjectTask = Nothing
                primaryByUid.TryGetValue(uid, pt)
                secByUid.TryGetValue(uid, st)
                ' The other provider's task goes first and the primary's second; either can be
                ' Nothing when the uid exists on one side only.
                Dim delta = _deltaEngine.Compare(st, pt)
                Select Case delta.ChangeType
                    Case DeltaChangeType.None
                    Case DeltaChangeType.Created
                        ' A Nothing primary task means the uid exists only on the other side, so
                        ' there is nothing to write.
                        If pt IsNot Nothing Then p.UpdateTask(containerId, pt)
                    Case DeltaChangeType.Deleted
                    Case DeltaChangeType.Updated
                        If pt IsNot Nothing Then p.UpdateTask(containerId, pt)
                End Select
            Next
        Next
    End Sub
End Class
End Namespace
