' Reconciles a list of Microsoft Project tasks with the rows of a provider container, matching
' them by the project unique ID. Each task is either created as a new row, updated through a
' computed delta plus an audit snapshot, or recorded as unchanged. The outcome is collected in a
' SyncResult.
Namespace Smartsheet.Sync
Public Class SyncEngine
    Implements ISyncEngine

    Private ReadOnly _provider As IDmsProvider
    Private ReadOnly _deltaEngine As IDeltaEngine
    Private ReadOnly _audit As IAuditService
    Private ReadOnly _metadata As IProviderMetadataStore
    Private ReadOnly _mapper As ISmartsheetMapper


    Public Sub New(
        provider As IDmsProvider,
        deltaEngine As IDeltaEngine,
        audit As IAuditService,
        metadata As IProviderMetadataStore,
        mapper As ISmartsheetMapper)

        _provider = provider
        _deltaEngine = deltaEngine
        _audit = audit
        _metadata = metadata
        _mapper = mapper
    End Sub

    ''' <summary>
    ''' The existing rows are indexed with ToDictionary, so two rows sharing a UID, or a row with a
    ''' Nothing UID, throw before any task is processed. Container rows that have no matching task
    ''' are left untouched and do not appear in the result.
    ''' </summary>
    Public Function Sync(containerId As String, tasks As IEnumerable(Of ProjectTask)) As SyncResult Implements ISyncEngine.Sync
        Dim result As New SyncResult()

        ' Step 1 — Load existing sheet data
        Dim container = _provider.GetContainer(containerId)

        ' Index rows by their MS Project UID
        Dim existingRows = container.Items.ToDictionary(Function(r) r.MsProjectUid)

        ' Step 2 — Iterate tasks from MS Project
        For Each task In tasks
            Dim uid = task.UniqueId
            Dim existingRow As RowData = Nothing

            Dim hasRow = existingRows.TryGetValue(uid, existingRow)

            ' If row does not exist → create new
            If Not hasRow Then
                Dim newRow = _mapper.TaskToRow(task)
                Dim createdRow = _provider.UpsertItem(containerId, newRow)

                ' The new row's ID is recorded against the task UID, joining the two systems for
                ' later lookups.
                _metadata.SaveRowMetadata(uid, createdRow.Id)
                result.Created.Add(createdRow)
                Continue For
            End If

            ' Row exists → compute delta
            Dim delta = _deltaEngine.ComputeDelta(existingRow, task)

            ' ApplyDelta changes existingRow in place, so the row object loaded from the container
            ' is itself modified before it is upserted.
            If delta.HasChanges Then
                ' Apply delta to canonical RowData
                Dim updatedRow = ApplyDelta(existingRow, delta)

                ' Add snapshot for audit
                Dim auditJson = _audit.CreateSnapshot(task, delta)
                ' The snapshot is written under the literal key "AuditSnapshotJson", next to the
                ' changed fields.
                updatedRow.Cells("AuditSnapshotJson") = auditJson

                ' Persist changes
                Dim persistedRow = _provider.UpsertItem(containerId, updatedRow)
                result.Updated.Add(persistedRow)
            Else
                result.Unchanged.Add(existingRow)
            End If
        Next

        Return result
    End Function

    ' ------------------------------------------------------------
    ' Apply computed differences back to the canonical row model
    ' ------------------------------------------------------------
    Private Function ApplyDelta(existing As RowData, delta As DeltaResult) As RowData

        ' Each change overwrites the cell named by its FieldName. If two changes name the same
        ' field, the later one wins.
        For Each change In delta.Changes
            existing.Cells(change.FieldName) = change.NewValue
        Next

        Return existing
    End Function

End Class
End Namespace
