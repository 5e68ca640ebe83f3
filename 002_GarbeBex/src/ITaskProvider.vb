''' <summary>
''' A source of plan tasks, read and written by container. Providers are told apart by Name.
''' </summary>
Public Interface ITaskProvider
    ReadOnly Property Name As String
    Function GetTasks(containerId As String) As IEnumerable(Of ProjectTask)
    Function UpdateTask(containerId As String, task As ProjectTask) As ProjectTask
End Interface
