''' <summary>
''' A document management back end whose containers (sheets) hold rows of task data.
''' </summary>
Public Interface IDmsProvider
    Function GetCapabilities() As ProviderCapabilities
    Function ListContainers() As IEnumerable(Of Core.Sync.ContainerInfo)
    Function GetContainer(containerId As String) As Core.Sync.ContainerData
    Function UpsertItem(containerId As String, item As RowData) As RowData
    Sub AttachFile(containerId As String, itemId As String, filePath As String)
    Function UpdateTask(containerId As String, task As ProjectTask) As RowData
End Interface
