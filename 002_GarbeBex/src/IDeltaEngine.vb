''' <summary>
''' Compares two task snapshots, or a task against an existing row.
''' </summary>
Public Interface IDeltaEngine
    Function Compare(ByVal oldTask As ProjectTask, ByVal newTask As ProjectTask) As DeltaResult
    Function ComputeDelta(existing As RowData, task As ProjectTask) As DeltaResult
End Interface
