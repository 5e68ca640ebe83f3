' Carries only a container's id and name, without any rows.
Namespace Core.Sync
Public Class ContainerInfo
    Public Property Id As String
    Public Property Name As String
End Class
End Namespace
