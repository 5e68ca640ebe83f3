' Writes a work type string into one fixed custom field of an issue through the supplied
' JiraClient.
Namespace Jira
Public Class JiraWorkTypeWriter
    Private ReadOnly _jira As JiraClient
    Private ReadOnly _workTypeFieldId As String = "customfield_12345"

    Public Sub New(jira As JiraClient)
        _jira = jira
    End Sub

    Public Async Function WriteWorkTypeAsync(issueKey As String, workType As String) As Task
        ' Blank or null input returns a completed task silently, without calling Jira.
        If String.IsNullOrWhiteSpace(issueKey) Then Return
        If String.IsNullOrWhiteSpace(workType) Then Return

        Await _jira.SetCustomFieldAsync(issueKey, _workTypeFieldId, workType)
    End Function
End Class
End Namespace
