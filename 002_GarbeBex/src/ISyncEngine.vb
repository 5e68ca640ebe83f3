''' <summary>
''' Pushes tasks into a provider container (the Smartsheet sync). The Jira sync has its own
''' ISyncEngine in GarbeBex.Jira.Sync.
''' </summary>
Public Interface ISyncEngine
    Function Sync(containerId As String, tasks As IEnumerable(Of ProjectTask)) As SyncResult
End Interface
