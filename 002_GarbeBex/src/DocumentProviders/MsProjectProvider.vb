' Reads and writes task data in the Microsoft Project instance held by ProjectAppContext. GetTasks
' turns each non-summary task into a ProjectTask whose Fields carry values from the custom fields
' Text30, Flag20 and Text28. UpdateTask writes Finish and those same fields back, so a task read
' by GetTasks and passed unchanged to UpdateTask keeps its values.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.MSProject

Namespace DocumentProviders
Public Class MsProjectProvider
    Implements ITaskProvider

    Public Sub New()
    End Sub

    Public ReadOnly Property Name As String Implements ITaskProvider.Name
        Get
            Return "Microsoft Project"
        End Get
    End Property

    Public Function GetTasks(containerId As String) As IEnumerable(Of ProjectTask) Implements ITaskProvider.GetTasks
        Dim prj As Project = ProjectAppContext.Instance.GetActiveProjectOrThrow()
        Dim app = prj.Application
        Dim result As New List(Of ProjectTask)

        ' Summary rows and Nothing entries in prj.Tasks are skipped, so only work tasks are
        ' returned.
        For Each t As Task In prj.Tasks
            If t IsNot Nothing AndAlso Not t.Summary Then
                Dim pt As New ProjectTask With {
                    .UniqueId = t.ID,
                    .Name = t.Name,
                    .Finish = t.Finish,
                    .Fields = New Dictionary(Of String, Object)
                }
                ' A key is added only when its field has content, so a missing key means blank;
                ' Text30 counts whitespace as content, while Text28 does not.
                Dim currentFinishPendingApproval = t.GetField(app.FieldNameToFieldConstant("Text30", PjFieldType.pjTask))
                If Not String.IsNullOrEmpty(currentFinishPendingApproval) Then
                    pt.Fields("FinishChangePendingApproval") = currentFinishPendingApproval
                End If

                Dim isFinishOverrideApproved = t.GetField(app.FieldNameToFieldConstant("Flag20", PjFieldType.pjTask))
                ' Only the exact text Yes sets the key; any other value leaves it absent.
                If isFinishOverrideApproved = "Yes" Then
                    pt.Fields("FinishOverrideApproved") = True
                End If

                Dim azureId = t.GetField(app.FieldNameToFieldConstant("Text28", PjFieldType.pjTask))
                If Not String.IsNullOrWhiteSpace(azureId) Then
                    pt.Fields("AzureDevOps Work Item Id") = azureId
                End If

                result.Add(pt)
            End If
        Next
        Return result
    End Function

    Public Function UpdateTask(containerId As String, task As ProjectTask) As ProjectTask Implements ITaskProvider.UpdateTask
        Dim prj As Project = ProjectAppContext.Instance.GetActiveProjectOrThrow()
        Dim app = prj.Application

        Dim taskIndex As Integer
        Dim t As Task
        ' A numeric id such as 12 is used as an integer index into prj.Tasks; any other id is
        ' passed to the collection as it stands.
        If Integer.TryParse(task.UniqueId, taskIndex) Then
            t = prj.Tasks(taskIndex)
        Else
            t = prj.Tasks(task.UniqueId)
        End If
        If t Is Nothing Then Return Nothing

        t.Finish = task.Finish
        ' When the key is absent, Text30 is cleared to an empty string rather than keeping its old
        ' value.
        If task.Fields.ContainsKey("FinishChangePendingApproval") Then
            t.SetField(app.FieldNameToFieldConstant("Text30", PjFieldType.pjTask), task.Fields("FinishChangePendingApproval").ToString())
        Else
            t.SetField(app.FieldNameToFieldConstant("Text30", PjFieldType.pjTask), "")
        End If


        ' Only the presence of the key matters: even a stored False writes Yes.
        If task.Fields.ContainsKey("FinishOverrideApproved") Then
            t.SetField(app.FieldNameToFieldConstant("Flag20", PjFieldType.pjTask), "Yes")
        Else
            t.SetField(app.FieldNameToFieldConstant("Flag20", PjFieldType.pjTask), "No")
        End If

        ' Unlike the other two fields, Text28 is left untouched when the key is absent.
        If task.Fields.ContainsKey("AzureDevOps Work Item Id") Then
            t.SetField(app.FieldNameToFieldConstant("Text28", PjFieldType.pjTask), Convert.ToString(task.Fields("AzureDevOps Work Item Id")))
        End If


        ' Returns the same object it was given, not a fresh read of the task.
        Return task
    End Function

End Class
End Namespace
