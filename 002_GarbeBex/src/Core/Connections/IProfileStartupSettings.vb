Namespace Core.Connections
    ''' <summary>
    ''' Per-user startup choices: the last profile used and whether to ask for a profile every time.
    ''' </summary>
    Public Interface IProfileStartupSettings
        Property LastProfileId As String
        Property AlwaysPromptForProfile As Boolean
    End Interface
End Namespace
