''' <summary>
''' Remembers which provider row belongs to which task UID.
''' </summary>
Public Interface IProviderMetadataStore
    Sub SaveRowMetadata(taskUid As String, rowId As String)
    Function GetRowId(taskUid As String) As String
End Interface
