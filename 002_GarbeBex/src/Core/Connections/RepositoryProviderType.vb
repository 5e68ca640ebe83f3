Namespace Core.Connections
    ''' <summary>
    ''' Kind of shared repository a connection profile points at. Profiles store the value as a
    ''' number, so the values are fixed; a new profile starts as FileSystem.
    ''' </summary>
    Public Enum RepositoryProviderType
        FileSystem = 0
        Git = 1
    End Enum
End Namespace
