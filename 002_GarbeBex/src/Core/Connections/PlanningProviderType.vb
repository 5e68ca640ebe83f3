Namespace Core.Connections
    ''' <summary>
    ''' Planning providers a connection profile can enable. Profiles store the value as a number,
    ''' so the values are fixed.
    ''' </summary>
    Public Enum PlanningProviderType
        Planner = 0
        Jira = 1
        AzureDevOps = 2
        IBPM = 3
        Custom = 4
    End Enum
End Namespace
