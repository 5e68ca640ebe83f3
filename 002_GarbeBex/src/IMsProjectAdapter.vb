''' <summary>
''' Access to the tasks and assignments of the active project for the Jira sync.
''' </summary>
Public Interface IMsProjectAdapter
    Function GetTasks() As List(Of ProjectTask)
    Function GetActiveProject() As Microsoft.Office.Interop.MSProject.Project
    Sub ApplyPlanToProject(issues As List(Of Jira.Domain.RoadmapIssue))
    Function GetChangedTasksSinceSync() As List(Of ProjectTask)
    Function GetAssignmentsForTask(task As Microsoft.Office.Interop.MSProject.Task) As List(Of Microsoft.Office.Interop.MSProject.Assignment)
    Function FindTaskByJiraKey(jiraKey As String) As Microsoft.Office.Interop.MSProject.Task
    Sub SetTaskActualWork(task As Microsoft.Office.Interop.MSProject.Task, actualWorkMinutes As Integer)
    Function GetJiraRoadmapLink() As String
    Function HasJiraRoadmapLink() As Boolean
End Interface
