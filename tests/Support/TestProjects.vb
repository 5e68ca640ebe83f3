''' <summary>Projects made for a test in the session's stand-in Project, as a user would open a new one.</summary>
Public NotInheritable Class TestProjects

    ''' <summary>A new active project holding tasks with these names (each one day long), as ActiveProject.</summary>
    Public Shared Function NewProject(ParamArray taskNames As String()) As MSProject.Project
        AddinSession.Ensure()
        Dim pj As MSProject.Project = AddinSession.App.Projects.Add()
        pj.Activate()
        For Each name In taskNames
            pj.Tasks.Add(name).Duration = 480
        Next
        GarbeBex.ProjectAppContext.Instance.Project = pj
        Return pj
    End Function
End Class
