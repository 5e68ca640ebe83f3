' Checks whether a work-type string matches one of the option values that the Jira client returns
' for one fixed custom field's context. Each call makes a new request, and nothing is cached
' between calls.
Imports System.Threading.Tasks
Imports System.Text.Json

Imports GarbeBex.Jira
Namespace Jira
Public Class JiraWorkTypeValidator
    Private ReadOnly _jira As JiraClient
    Private ReadOnly _fieldId As String = "customfield_12345"
    Public Sub New(jira As JiraClient)
        _jira = jira
    End Sub

    Public Async Function IsValidWorkTypeAsync(ByVal value As String) As Task(Of Boolean)
        ' Blank or null input returns False before any request is made.
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim fieldJson = Await _jira.GetAsync($"/rest/api/3/field/{_fieldId}/context")
        Using doc = JsonDocument.Parse(fieldJson)

            ' Throws if the response JSON has no "values" array.
            For Each opt In doc.RootElement.GetProperty("values").EnumerateArray()
                Dim v = opt.GetProperty("value").GetString()
                ' The match is ordinal and ignores case, so "bug" matches "Bug".
                If v.Equals(value, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        End Using
        Return False
    End Function
End Class
End Namespace
