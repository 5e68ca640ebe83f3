''' <summary>
''' Builds the JSON audit snapshot of a task change.
''' </summary>
Public Interface IAuditService
    Function CreateSnapshot(task As ProjectTask, delta As DeltaResult) As String
End Interface
