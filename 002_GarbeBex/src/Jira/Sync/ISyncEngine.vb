Namespace Jira.Sync
    ''' <summary>
    ''' Moves plan, assignment and worklog data between a Jira plan and the active project. The
    ''' Smartsheet sync has its own ISyncEngine in GarbeBex.
    ''' </summary>
    Public Interface ISyncEngine
        Sub SetJiraAccountIdForResource(resource As Microsoft.Office.Interop.MSProject.Resource, jiraAccountId As String)
        Function GetJiraAccountIdFromResource(resource As Microsoft.Office.Interop.MSProject.Resource) As String
        Function SyncJiraPlanToProject(planId As Long) As System.Threading.Tasks.Task
        Function SyncProjectToJiraPlan(planId As Long) As System.Threading.Tasks.Task
        Function CreateSubTasksForAssignmentsAsync(parentKey As String, projectKey As String, msTask As Microsoft.Office.Interop.MSProject.Task) As System.Threading.Tasks.Task
        Function SyncJiraWorklogsToProject(planId As Long) As System.Threading.Tasks.Task
    End Interface
End Namespace
