''' <summary>
''' Sidecar JSON for one submission, deserialized by TimesheetQueueSyncService and read by
''' TimesheetIngestionService for validation, rows and project ownership.
''' </summary>
Public Class TimesheetSubmissionEnvelope

Public Property SubmissionId As String
Public Property ResourceEmail As String
Public Property SubmittedUtc As String
Public Property SourceApp As String
Public Property ContentSha256 As String
Public Property ProjectOwnerIdentity As String
Public Property ProjectOwnerMap As Dictionary(Of String, String)
Public Property Rows As List(Of TimesheetSubmissionTaskRow)

End Class
