Namespace Core.Connections
    ''' <summary>
    ''' Answer to the startup question which mode an unmapped project opens in.
    ''' </summary>
    Public Enum ProjectModeStartupChoice
        Cancel
        StandardProvider
        ProjectOnlineMigration
    End Enum
End Namespace
