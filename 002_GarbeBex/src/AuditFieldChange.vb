''' <summary>
''' One field's before and after values inside an audit snapshot's delta list.
''' </summary>
Public Class AuditFieldChange
        Public Property Field As String
        Public Property OldValue As Object
        Public Property NewValue As Object
    End Class
