''' <summary>
''' Lets administrators rebuild the working ComponentCatalog.xml from Component List.xlsx. The
''' repository copy of the workbook is pulled into the WorkingFolder first, and every run is
''' written to the component catalog import audit log.
''' </summary>
Public Module ComponentCatalogImportWorkflow
    Private Const WorkbookFileName As String = "Component List.xlsx"

    Public Function ImportFromRepositoryWorkbook() As Boolean
        Dim fileManager As New TemplateFileManager()
        fileManager.SyncFileFromRepository(WorkbookFileName)

        Dim workbookPath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, WorkbookFileName)
        Dim catalogService As New ComponentCatalogService()
        Dim result = catalogService.ImportFromLegacyExcel(workbookPath)

        Dim auditService As New ComponentCatalogImportAuditService()
        auditService.Record(If(result.Success, "Success", "Failed"), workbookPath, result.ImportedCount, result.SkippedCount, result.ErrorMessage)

        If result.Success Then
            MessageBox.Show("Component catalog imported from " & WorkbookFileName & "." & Environment.NewLine &
                            "Imported rows: " & result.ImportedCount.ToString() & Environment.NewLine &
                            "Skipped rows: " & result.SkippedCount.ToString(),
                            "Component Catalog Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Component catalog import failed: " & result.ErrorMessage,
                            "Component Catalog Import", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        Return result.Success
    End Function
End Module
