''' <summary>
''' Column names kept as shared ReadOnly fields, so the program spells each name once, from TaskName
''' through WorkType, and no field can be reassigned after the type is initialised.
''' </summary>
Public Class SmartsheetColumnNames
    Public Shared ReadOnly TaskName As String = "TaskName"
    Public Shared ReadOnly Start As String = "Start"
    Public Shared ReadOnly Finish As String = "Finish"
    Public Shared ReadOnly Duration As String = "Duration"
    Public Shared ReadOnly PercentComplete As String = "PercentComplete"
    Public Shared ReadOnly Notes As String = "Notes"
    Public Shared ReadOnly MsProjectUid As String = "MsProjectUid"
    Public Shared ReadOnly AuditSnapshotJson As String = "AuditSnapshotJson"
    Public Shared ReadOnly WorkType As String = "WorkType"
End Class
