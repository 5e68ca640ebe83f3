' Carries one container's id and name together with its rows as RowData items.
Namespace Core.Sync
Public Class ContainerData
    Public Property Id As String
    Public Property Name As String
    Public Property Items As List(Of RowData)
End Class
End Namespace
