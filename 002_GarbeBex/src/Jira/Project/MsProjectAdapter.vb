' Moves task data between the active Microsoft Project project and the Jira domain objects.
' GetTasks reads each task into a ProjectTask, and ApplyPlanToProject adds one new task per
' RoadmapIssue. The Jira key is written to both Text27 and HyperlinkHREF, so GetTasks and
' FindTaskByJiraKey can find it through either field. Project stores work in minutes and the
' domain uses hours, so values are converted by a factor of 60. Every member except
' GetActiveProject and ExtractAccountIdFromUrl uses _app.ActiveProject, so an application with an
' open project must be supplied first.
Imports MSProject = Microsoft.Office.Interop.MSProject
Imports Office = Microsoft.Office.Core

Namespace Jira.Project
    Public Class MsProjectAdapter
        Implements IMsProjectAdapter

        ''' <summary>
        ''' Set once in the constructor; only GetActiveProject guards against it being Nothing.
        ''' </summary>
        Public ReadOnly _app As MSProject.Application

        Public Sub New(app As MSProject.Application)
            _app = app
        End Sub

        Public Function GetTasks() As List(Of ProjectTask) Implements IMsProjectAdapter.GetTasks
            Dim tasks As New List(Of ProjectTask)
            Dim project As MSProject.Project = _app.ActiveProject

            Dim lookupFieldId As Object = Nothing
            Dim hasLookupField As Boolean

            ' Resolving the custom "WorkType" field throws when the project does not define it,
            ' and that failure selects the Text1 fallback for every task.
            Try
                lookupFieldId = project.Application.FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask)
                hasLookupField = True
            Catch
                hasLookupField = False
            End Try

            For Each task As MSProject.Task In project.Tasks
                ' Blank rows in a Project task list come back as Nothing and are skipped.
                If task Is Nothing Then Continue For

                Dim workTypeValue As String
                If hasLookupField Then
                    Try
                        ' A task whose field read fails gets an empty work type rather than
                        ' stopping the whole read.
                        workTypeValue = task.GetField(CType(CInt(lookupFieldId), MSProject.PjField)).ToString()
                    Catch
                        workTypeValue = ""
                    End Try
                Else
                    workTypeValue = task.Text1
                End If

                ' JiraKey falls back to HyperlinkHREF only when Text27 is blank; WorkHours divides
                ' minutes by 60, so 480 becomes 8.
                tasks.Add(New ProjectTask() With {
                    .Id = task.ID,
                    .Name = task.Name,
                    .JiraKey = If(String.IsNullOrWhiteSpace(task.Text27), task.HyperlinkHREF, task.Text27),
                    .WorkHours = task.Work / 60.0,
                    .Start = task.Start,
                    .Finish = task.Finish,
                    .OutlineLevel = CStr(CInt(task.OutlineLevel)),
                    .WorkType = workTypeValue
                })
            Next

            Return tasks
        End Function

        Public Function GetActiveProject() As MSProject.Project Implements IMsProjectAdapter.GetActiveProject
            If _app Is Nothing Then
                Return Nothing
            End If

            Return _app.ActiveProject
        End Function

        ''' <summary>
        ''' Always adds new tasks and never looks for an existing match, so calling it twice with
        ''' the same issues creates duplicates.
        ''' </summary>
        Public Sub ApplyPlanToProject(issues As List(Of Jira.Domain.RoadmapIssue)) Implements IMsProjectAdapter.ApplyPlanToProject
            Dim project As MSProject.Project = _app.ActiveProject
            For Each issue In issues
                Dim t As MSProject.Task = project.Tasks.Add(issue.Summary)

                t.Text27 = issue.Key
                t.HyperlinkHREF = issue.Key

                If issue.StartDate.HasValue Then t.Start = issue.StartDate.Value
                If issue.EndDate.HasValue Then t.Finish = issue.EndDate.Value

                If issue.Estimate.HasValue Then
                    ' Hours become Project minutes, so an estimate of 8 becomes 480.
                    t.Work = issue.Estimate.Value * 60.0
                End If
            Next
        End Sub

        Public Function GetChangedTasksSinceSync() As List(Of ProjectTask) Implements IMsProjectAdapter.GetChangedTasksSinceSync
            ' Returns the full task list from GetTasks without filtering.
            Return GetTasks()
        End Function

        Public Function GetAssignmentsForTask(task As MSProject.Task) As List(Of MSProject.Assignment) Implements IMsProjectAdapter.GetAssignmentsForTask
            Dim result As New List(Of MSProject.Assignment)

            For Each a As MSProject.Assignment In task.Assignments
                If a IsNot Nothing Then
                    result.Add(a)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Comparison ignores case. For each task, Text27 is checked before HyperlinkHREF, and the
        ''' first match in task order wins. Returns Nothing when no task matches.
        ''' </summary>
        Public Function FindTaskByJiraKey(jiraKey As String) As MSProject.Task Implements IMsProjectAdapter.FindTaskByJiraKey
            For Each t As MSProject.Task In _app.ActiveProject.Tasks
                If t Is Nothing Then Continue For

                If String.Equals(t.Text27, jiraKey, StringComparison.OrdinalIgnoreCase) Then
                    Return t
                End If

                If String.Equals(t.HyperlinkHREF, jiraKey, StringComparison.OrdinalIgnoreCase) Then
                    Return t
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The value is in minutes, the same unit that GetTasks divides by 60.
        ''' </summary>
        Public Sub SetTaskActualWork(task As MSProject.Task, actualWorkMinutes As Integer) Implements IMsProjectAdapter.SetTaskActualWork
            task.ActualWork = actualWorkMinutes
        End Sub

        Public Sub SetJiraRoadmapLink(link As String)
            Dim project As MSProject.Project = _app.ActiveProject
            ' The link is kept where the ribbon reads it, among the project's named values.
            CObj(project).Properties("JiraRoadmapLink") = link
        End Sub

        ''' <summary>
        ''' Uses late binding on the project object. Any failure, such as the property not being
        ''' set, yields Nothing, so HasJiraRoadmapLink then reports False.
        ''' </summary>
        Public Function GetJiraRoadmapLink() As String Implements IMsProjectAdapter.GetJiraRoadmapLink
            Dim project As MSProject.Project = _app.ActiveProject

            Try
                Return CStr(CObj(project).Properties("JiraRoadmapLink"))
            Catch
                Return Nothing
            End Try
        End Function

        Public Function HasJiraRoadmapLink() As Boolean Implements IMsProjectAdapter.HasJiraRoadmapLink
            Return Not String.IsNullOrWhiteSpace(GetJiraRoadmapLink())
        End Function

        Public Function ExtractAccountIdFromUrl(href As String) As String
            If String.IsNullOrWhiteSpace(href) Then
                Return Nothing
            End If

            ' Trailing slashes are removed first, so "a/b/c/" gives "c". An input of only slashes
            ' gives an empty string.
            Dim parts = href.TrimEnd("/"c).Split("/"c)
            If parts.Length > 0 Then
                Return parts(parts.Length - 1)
            End If

            Return Nothing
        End Function

    End Class
End Namespace
