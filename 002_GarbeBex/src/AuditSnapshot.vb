' Shape of one serialized audit record: timestamp, task identity, provider label, field changes
' and current task values.
Imports System.Collections.Generic

Public Class AuditSnapshot
        Public Property Timestamp As String
        Public Property TaskUid As String
        Public Property TaskName As String
        Public Property Provider As String
        Public Property Delta As List(Of AuditFieldChange)
        Public Property TaskFields As Dictionary(Of String, Object)
    End Class
