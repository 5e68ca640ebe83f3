''' <summary>
''' Keeps the UID-to-row mapping in memory for this instance only. UIDs compare case-insensitively,
''' and saving a UID again overwrites its row ID.
''' </summary>
Public Class SmartsheetMetadataStore
    Implements IProviderMetadataStore

    Private ReadOnly _map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' ------------------------------------------------------------
    ' Save the join: MS Project Unique ID --> Smartsheet Row ID
    ' ------------------------------------------------------------
    Public Sub SaveRowMetadata(taskUid As String, rowId As String) Implements IProviderMetadataStore.SaveRowMetadata
        ' Blank UIDs are ignored on save and return Nothing on lookup.
        If String.IsNullOrWhiteSpace(taskUid) Then Return
        _map(taskUid) = rowId
    End Sub

    ' ------------------------------------------------------------
    ' Retrieve the Smartsheet Row ID for an MS Project Task UID
    ' ------------------------------------------------------------
    Public Function GetRowId(taskUid As String) As String Implements IProviderMetadataStore.GetRowId
        If String.IsNullOrWhiteSpace(taskUid) Then Return Nothing

        Dim result As String = Nothing
        If _map.TryGetValue(taskUid, result) Then
            Return result
        End If

        Return Nothing
    End Function

End Class
