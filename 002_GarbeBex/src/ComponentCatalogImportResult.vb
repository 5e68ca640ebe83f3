''' <summary>
''' Reports an import's outcome: whether it succeeded, its source path, the imported and skipped
''' counts, and any error message.
''' </summary>
Class ComponentCatalogImportResult
    Public Property Success As Boolean
    Public Property SourcePath As String
    Public Property ImportedCount As Integer
    Public Property SkippedCount As Integer
    Public Property ErrorMessage As String
End Class
