''' <summary>
''' One task row, taken from envelope.Rows or a parsed CSV line and checked by
''' TimesheetIngestionService.
''' </summary>
Public Class TimesheetSubmissionTaskRow

Public Property ProjectGuid As String
Public Property ProjectName As String
Public Property TaskGuid As String
Public Property TaskId As String
Public Property OwnerIdentity As String

End Class
