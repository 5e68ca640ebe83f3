''' <summary>
''' Result from importing resource catalog
''' </summary>
Public Class ResourceCatalogImportResult
    ''' <summary>
    ''' Plain counters. Nothing here ties Imported plus SkippedExisting to CatalogMissingCount.
    ''' </summary>
    Public Property PromptShown As Boolean
    Public Property UserAccepted As Boolean
    Public Property CatalogMissingCount As Integer
    Public Property Imported As Integer
    Public Property SkippedExisting As Integer
End Class
