''' <summary>
''' Before a project is saved to the repository, offers to add the people of the shared
''' ResourceCatalog.xlsx who are not yet resources of the project.
''' </summary>
Public Class ResourceImportPromptService
    Private Const MaxListedNames As Integer = 15

    ''' <summary>
    ''' No prompt when nothing is missing. No leaves the project unchanged and reports the missing
    ''' count only.
    ''' </summary>
    Public Function PromptAndImportMissingResources(project As Microsoft.Office.Interop.MSProject.Project, repositoryRoot As String) As ResourceCatalogImportResult
        Dim catalogService As New ResourceCatalogService()
        Dim missingEntries As List(Of ResourceCatalogEntry) = catalogService.GetMissingEntriesForProject(project, repositoryRoot)
        If missingEntries.Count = 0 Then
            Return New ResourceCatalogImportResult()
        End If

        Dim names As List(Of String) = missingEntries.Take(MaxListedNames).Select(Function(entry) If(String.IsNullOrWhiteSpace(entry.Name), entry.Email, entry.Name)).ToList()
        If missingEntries.Count > MaxListedNames Then
            names.Add("... and " & (missingEntries.Count - MaxListedNames).ToString() & " more")
        End If

        Dim answer As DialogResult = MessageBox.Show(
            missingEntries.Count.ToString() & " resource(s) in the shared resource catalog are not in this project:" & vbCrLf &
            String.Join(vbCrLf, names) & vbCrLf & vbCrLf &
            "Add them to the project now?",
            "Resource Catalog", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        Dim result As ResourceCatalogImportResult
        If answer = DialogResult.Yes Then
            result = catalogService.ImportMissingIntoProject(project, repositoryRoot)
            result.UserAccepted = True
        Else
            result = New ResourceCatalogImportResult() With {.CatalogMissingCount = missingEntries.Count}
        End If

        result.PromptShown = True
        Return result
    End Function
End Class
