' Decides which connection profile becomes active at startup and records that choice.
' ResolveActiveProfile loads the store and asks for a new profile when none exist. Otherwise it
' picks one silently from the project mapping, an id hint, the last-used id and the collection
' defaults, or through the injected UI when silent selection yields nothing, as when prompting is
' forced. For a project without a valid mapping it also settles the migration mode. Every
' successful path ends in PersistSelection, and user cancellation surfaces as
' OperationCanceledException.
Namespace Core.Connections
Public Class ConnectionProfileStartupService
    Private ReadOnly _store As ConnectionProfileStore
    Private ReadOnly _ui As IConnectionProfileStartupUi
    Private ReadOnly _settings As IProfileStartupSettings

    Public Sub New(store As ConnectionProfileStore, ui As IConnectionProfileStartupUi, settings As IProfileStartupSettings)
        _store = store
        _ui = ui
        _settings = settings
    End Sub

    ''' <summary>
    ''' projectIdentity keys the stored project mapping. projectProfileIdHint counts only when that
    ''' mapping is missing or names a profile no longer in the collection, and projectModeHint
    ''' matters only for such unmapped projects.
    ''' </summary>
    Public Function ResolveActiveProfile(Optional projectIdentity As String = Nothing, Optional projectModeHint As String = Nothing, Optional projectProfileIdHint As String = Nothing) As ConnectionProfile
        Dim collection = _store.Load()
        collection.Normalize()

        ' With no profiles the user must create one. It becomes the default and is saved and
        ' returned without the mode step.
        If collection.Profiles.Count = 0 Then
            Dim created = _ui.CreateProfile()
            If created Is Nothing Then
                Throw New OperationCanceledException("Profile creation was cancelled.")
            End If

            created.Normalize()
            created.IsDefault = True

            PersistSelection(collection, created, projectIdentity)
            Return created
        End If

        Dim selected As ConnectionProfile = Nothing
        Dim mappedProfileId = collection.TryGetMappedProfileId(projectIdentity)
        Dim hasMappedProfile = collection.TryGetById(mappedProfileId) IsNot Nothing
        Dim suggestedProfileId = ResolveSuggestedProfileId(collection, projectIdentity)
        ' With no valid mapping, a hint naming an existing profile replaces the suggestion. With a
        ' valid mapping, the mapped id stays as the suggestion.
        If Not hasMappedProfile AndAlso collection.TryGetById(projectProfileIdHint) IsNot Nothing Then
            suggestedProfileId = projectProfileIdHint
        End If

        If Not _settings.AlwaysPromptForProfile Then
            If Not hasMappedProfile AndAlso collection.TryGetById(projectProfileIdHint) IsNot Nothing Then
                selected = collection.TryGetById(projectProfileIdHint)
            Else
                selected = ResolveNonInteractiveSelection(collection, projectIdentity)
            End If
        End If

        ' Reached when AlwaysPromptForProfile is set or silent resolution returned Nothing. A
        ' cancelled picker aborts startup.
        If selected Is Nothing Then
            selected = _ui.SelectProfile(collection.Profiles, suggestedProfileId)
            If selected Is Nothing Then
                Throw New OperationCanceledException("Profile selection was cancelled.")
            End If
        End If

        ' The mode is decided only when the project has no valid mapping. The choice is written
        ' onto the selected profile itself and saved with it.
        If Not String.IsNullOrWhiteSpace(projectIdentity) AndAlso Not hasMappedProfile Then
            ApplyModeChoiceForUnmappedProject(selected, projectModeHint)
        End If

        PersistSelection(collection, selected, projectIdentity)
        Return selected
    End Function

    Private Sub ApplyModeChoiceForUnmappedProject(selected As ConnectionProfile, projectModeHint As String)
        If selected Is Nothing Then
            Return
        End If

        ' The hints ProjectOnlineMigration and Standard, in any case, decide without asking. Any
        ' other hint, including none, goes to the UI, where Cancel aborts startup.
        If String.Equals(projectModeHint, "ProjectOnlineMigration", StringComparison.OrdinalIgnoreCase) Then
            selected.ProjectOnlineMigrationMode = True
            Return
        End If

        If String.Equals(projectModeHint, "Standard", StringComparison.OrdinalIgnoreCase) Then
            selected.ProjectOnlineMigrationMode = False
            Return
        End If

        Dim modeChoice = _ui.ChooseModeForUnmappedProject(projectModeHint)
        If modeChoice = ProjectModeStartupChoice.Cancel Then
            Throw New OperationCanceledException("Project mode selection was cancelled.")
        End If

        selected.ProjectOnlineMigrationMode = (modeChoice = ProjectModeStartupChoice.ProjectOnlineMigration)
    End Sub

    ''' <summary>
    ''' Tries, in order, the project mapping, the last-used id from settings, the collection's
    ''' SelectedProfileId, the first profile flagged IsDefault, and finally the first profile. That
    ''' last First call relies on the caller having checked that the list is non-empty.
    ''' </summary>
    Private Function ResolveNonInteractiveSelection(collection As ConnectionProfileCollection, projectIdentity As String) As ConnectionProfile
        Dim mappedId = collection.TryGetMappedProfileId(projectIdentity)
        Dim profile = collection.TryGetById(mappedId)
        If profile IsNot Nothing Then
            Return profile
        End If

        profile = collection.TryGetById(_settings.LastProfileId)
        If profile IsNot Nothing Then
            Return profile
        End If

        profile = collection.TryGetById(collection.SelectedProfileId)
        If profile IsNot Nothing Then
            Return profile
        End If

        profile = collection.Profiles.FirstOrDefault(Function(p) p.IsDefault)
        If profile IsNot Nothing Then
            Return profile
        End If

        Return collection.Profiles.First()
    End Function

    Private Function ResolveSuggestedProfileId(collection As ConnectionProfileCollection, projectIdentity As String) As String
        Dim mappedId = collection.TryGetMappedProfileId(projectIdentity)
        If collection.TryGetById(mappedId) IsNot Nothing Then
            Return mappedId
        End If

        Return _settings.LastProfileId
    End Function

    ''' <summary>
    ''' Upserting stores a newly created or mode-changed profile. The profile is then recorded as
    ''' selected, mapped to the project and remembered as last used before the file is written.
    ''' </summary>
    Private Sub PersistSelection(collection As ConnectionProfileCollection, selected As ConnectionProfile, projectIdentity As String)
        selected.Normalize()
        collection.Upsert(selected)
        collection.SelectedProfileId = selected.ProfileId

        If Not String.IsNullOrWhiteSpace(projectIdentity) Then
            collection.SetProjectMapping(projectIdentity, selected.ProfileId)
        End If

        _settings.LastProfileId = selected.ProfileId
        _store.Save(collection)
    End Sub
End Class
End Namespace
