''' <summary>
''' Three empty classes named for mapping, provider and sync errors.
''' </summary>
Public Class MappingException

End Class


Public Class ProviderException

End Class

Public Class SyncException

End Class
