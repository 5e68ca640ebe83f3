' Keeps MSP and each other task provider aligned in two passes over one container, matching tasks
' by UniqueId. The first pass pushes MSP's outline level, parent and sort order onto each
' provider's matching task, saving it only when one of those changed. The second pass asks the
' delta engine about each matched pair and, for updated ones, merges completion, actual start,
' finish, actual work, notes and custom fields into the MSP task before saving it through the MSP
' provider. Both passes share the MSP task objects read once at the start.
Imports GarbeBex.Core.Sync

Public Class ActualsSyncEngine
    Private ReadOnly _mspProvider As ITaskProvider
    Private ReadOnly _providers As IEnumerable(Of ITaskProvider)
    Private ReadOnly _deltaEngine As IDeltaEngine

    Public Sub New(mspProvider As ITaskProvider, providers As IEnumerable(Of ITaskProvider), deltaEngine As IDeltaEngine)
        _mspProvider = mspProvider
        _providers = providers
        _deltaEngine = deltaEngine
    End Sub

    Public Sub PullActualsIntoMSP(containerId As String)
        ' ToDictionary throws if MSP returns two tasks with the same UniqueId. These objects are
        ' edited in place by the second pass, so what one provider merges is already visible when
        ' the next provider is compared.
        Dim mspTasks As Dictionary(Of String, ProjectTask) = _mspProvider.GetTasks(containerId).ToDictionary(Function(t) t.UniqueId)

        For Each provider In _providers
            Dim mirrorTasks = provider.GetTasks(containerId).ToList()

            For Each mspTask In mspTasks.Values
                ' Provider tasks with no MSP match are ignored and nothing is created here.
                If Not mirrorTasks.Any(Function(p) p.UniqueId = mspTask.UniqueId) Then Continue For
                Dim ptaskmirror = mirrorTasks.First(Function(p) p.UniqueId = mspTask.UniqueId)
                
                ' Set by any of the three structure checks below, so the provider sees at most one
                ' write per task.
                Dim structureModified As Boolean = False

                If ptaskmirror.OutlineLevel <> mspTask.OutlineLevel Then
                    ptaskmirror.OutlineLevel = mspTask.OutlineLevel
                    structureModified = True
                End If

                If ptaskmirror.ParentId <> mspTask.ParentId Then
                    ptaskmirror.ParentId = mspTask.ParentId
                    structureModified = True
                End If

                If ptaskmirror.SortOrder <> mspTask.SortOrder Then
                    ptaskmirror.SortOrder = mspTask.SortOrder
                    structureModified = True
                End If

                If structureModified Then
                    provider.UpdateTask(containerId, ptaskmirror)
                End If
            Next
        Next

        ' =============================================================================
        ' SECTION 2: ACTUALS PULL (The Pull phase)
        ' =============================================================================
        For Each provider In _providers
            ' Tasks are fetched again here instead of reusing the first pass's lists.
            Dim containerTasks As IEnumerable(Of ProjectTask) = provider.GetTasks(containerId)

            For Each providertask In containerTasks
                If Not mspTasks.ContainsKey(providertask.UniqueId) Then Continue For
                Dim mspMirror As ProjectTask = mspTasks(providertask.UniqueId)
                ' The MSP task goes first and the provider task second; only an Updated result
                ' leads to a merge.
                Dim delta As DeltaResult = _deltaEngine.Compare(mspMirror, providertask)

                If delta.ChangeType <> DeltaChangeType.Updated Then Continue For

                ' Only a value of exactly 100 is copied, and it also forces remaining work to 0;
                ' lower percentages leave MSP as it is.
                If providertask.PercentComplete = 100 Then
                    mspMirror.RemainingWork = 0
                    mspMirror.PercentComplete = 100
                End If

                If providertask.ActualStart.HasValue Then
                    ' The earliest actual start wins. If MSP has 5 March and the provider 3 March,
                    ' MSP becomes 3 March; if the provider has 7 March, nothing changes. Start is
                    ' moved earlier only when it already has a value.
                    If Not mspMirror.ActualStart.HasValue OrElse providertask.ActualStart.Value < mspMirror.ActualStart.Value Then
                        mspMirror.ActualStart = providertask.ActualStart.Value
                        If mspMirror.Start.HasValue AndAlso providertask.ActualStart.Value < mspMirror.Start.Value Then
                            mspMirror.Start = providertask.ActualStart.Value
                        End If
                    End If
                End If

                ' --- Finish change approval ---
                If providertask.Finish <> mspMirror.Finish Then
                    ' proposedFinish holds the provider's Finish, the value being proposed for MSP.
                    Dim proposedFinish = providertask.Finish
                    Dim mspFinish = mspMirror.Finish
                    ' Three independent checks follow, and any one of them alone approves the new
                    ' finish.
                    Dim isApproved = False

                    ' Approve if the provider reports more actual work than the plan
                    If providertask.ActualWork > mspMirror.ActualWork Then isApproved = True

                    ' Approve if ActualFinish lies beyond the planned finish
                    If providertask.ActualFinish > mspFinish Then isApproved = True

                    ' Check for an explicit override flag on the provider task
                    If providertask.Fields.ContainsKey("FinishOverrideApproved") AndAlso providertask.Fields("FinishOverrideApproved") = True Then
                        isApproved = True
                    End If

                    ' ActualFinish is copied from the provider only together with an approved
                    ' Finish.
                    If isApproved Then
                        ' Grant permission to overwrite mspMirror layout field
                        mspMirror.Finish = proposedFinish
                        mspMirror.ActualFinish = providertask.ActualFinish
                    Else
                        ' UNAPPROVED: DO NOT change mspMirror.Finish.
                        ' Instead, move the incoming value into an isolated exception column.
                        mspMirror.Fields("FinishChangePendingApproval") = proposedFinish
                        ' Saves the pending value, then skips actual work, notes and custom fields
                        ' for this task.
                        _mspProvider.UpdateTask(containerId, mspMirror)
                        ' The rest of the merge is skipped, so an unapproved finish also holds
                        ' back this task's actual work, notes and custom fields.
                        Continue For
                    End If
                End If

                ' --- Linear Actuals Fields ---
                If providertask.ActualWork > mspMirror.ActualWork Then
                    ' Actual work can only grow; a smaller provider value never lowers it.
                    mspMirror.ActualWork = providertask.ActualWork
                End If

                If providertask.Notes <> mspMirror.Notes Then
                    ' Notes are overwritten whenever they differ, including with an empty value.
                    mspMirror.Notes = providertask.Notes
                End If

                ' Copy all imported custom fields that differ
                For Each fieldKey In providertask.Fields.Keys
                    ' Every provider field is copied, so any FinishOverrideApproved flag is copied
                    ' into MSP too.
                    Dim val As Object = providertask.Fields(fieldKey)
                    ' A missing MSP key counts as Nothing, so a provider field whose value is
                    ' Nothing is never added.
                    Dim currentVal As Object = If(mspMirror.Fields.ContainsKey(fieldKey), mspMirror.Fields(fieldKey), Nothing)

                    If Not Object.Equals(val, currentVal) Then
                        mspMirror.Fields(fieldKey) = val
                    End If
                Next

                ' Every Updated task is saved, even when no field above changed.
                _mspProvider.UpdateTask(containerId, mspMirror)
            Next
        Next
    End Sub
End Class
