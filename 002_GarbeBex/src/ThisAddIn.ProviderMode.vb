Partial Public NotInheritable Class ThisAddIn

    ''' <summary>
    ''' Records a provider mode chosen for the active project (TemplateFileManager, after the
    ''' profile flag is saved): it becomes this session's answer, so the Project Online question is
    ''' not asked again, and the project's IBPMProviderMode/IBPMProfileId properties are written
    ''' from the profile.
    ''' </summary>
    Friend Sub SetSessionProviderMode(ByVal profile As Core.Connections.ConnectionProfile)
        Dim pj As Microsoft.Office.Interop.MSProject.Project = Application?.ActiveProject
        _sessionModeProjectIdentity = GetProjectIdentity(pj)
        _sessionProjectOnlineOverride = profile.ProjectOnlineMigrationMode
        _sessionModePrompted = True
        PersistProjectProviderMetadata(pj, profile)
    End Sub
End Class
