' Manages connection profiles stored in Connections\profiles.json under a working folder. Each
' query or update loads the collection from ConnectionProfileStore and normalizes it; updates then
' change it and save it back, so no profile state is held between calls. It picks the profile for
' a project and reads and writes per-profile secrets through CredentialManagerStore under a key
' derived from the profile's primary planning provider. It also creates the repository folders on
' disk.
Imports System.IO

Namespace Core.Connections

    Public Class ConnectionManager

        ''' <summary>
        ''' If a provider has this setting, its value is used as the credential key as is, with no
        ''' prefix or tenant suffix.
        ''' </summary>
        Private Const CredentialKeySettingName As String = "CredentialKey"

        Private Const CredentialKeyPrefix As String = "GarbeBex"

        Private Const PlannerTenantSettingName As String = "TenantId"

        ''' <summary>
        ''' The store is the only state; each operation calls Load again instead of caching a
        ''' collection.
        ''' </summary>
        Private ReadOnly _store As ConnectionProfileStore

        Public Sub New(workingFolder As String)
            ' For example, working folder "C:\w" gives "C:\w\Connections\profiles.json".
            Dim profilesPath = Path.Combine(workingFolder, "Connections", "profiles.json")
            _store = New ConnectionProfileStore(profilesPath)
        End Sub

        Public Sub EnsureStoreExists()
            _store.EnsureStoreExists()
        End Sub

        ''' <summary>
        ''' The order of precedence is: the project's mapped profile, then the selected profile,
        ''' then the first profile marked IsDefault, then the first profile. The result is Nothing
        ''' only when there are no profiles.
        ''' </summary>
        Public Function ResolveProfile(Optional projectIdentity As String = Nothing) As ConnectionProfile
            Dim collection = _store.Load()
            collection.Normalize()

            If collection.Profiles.Count = 0 Then
                Return Nothing
            End If

            If Not String.IsNullOrWhiteSpace(projectIdentity) Then
                Dim mappedProfileId = collection.TryGetMappedProfileId(projectIdentity)
                Dim mappedProfile = collection.TryGetById(mappedProfileId)

                ' A project with no mapping, or a mapping whose lookup yields Nothing, falls
                ' through to the selected profile.
                If mappedProfile IsNot Nothing Then
                    Return mappedProfile
                End If
            End If

            Dim selected = collection.TryGetById(collection.SelectedProfileId)
            If selected IsNot Nothing Then
                Return selected
            End If

            Dim defaultProfile = collection.Profiles.FirstOrDefault(Function(p) p.IsDefault)
            If defaultProfile IsNot Nothing Then
                Return defaultProfile
            End If

            Return collection.Profiles.First()
        End Function

        ''' <summary>
        ''' The list is normalized but not saved, so changes to the returned profiles stay in memory
        ''' unless they are passed to a saving call.
        ''' </summary>
        Public Function GetAllProfiles() As List(Of ConnectionProfile)
            Dim collection = _store.Load()
            collection.Normalize()
            Return collection.Profiles
        End Function

        Public Sub SetProjectProfileMapping(projectIdentity As String, profileId As String)
            ' A blank project identity is ignored without loading or saving.
            If String.IsNullOrWhiteSpace(projectIdentity) Then
                Return
            End If

            Dim collection = _store.Load()
            collection.Normalize()
            collection.SetProjectMapping(projectIdentity, profileId)
            _store.Save(collection)
        End Sub

        ''' <summary>
        ''' Returns False, without saving, for a blank ID or an unknown profile. A Nothing location
        ''' is stored as an empty string, and other locations are trimmed.
        ''' </summary>
        Public Function SetRepositoryLocation(profileId As String, canonicalLocation As String) As Boolean
            If String.IsNullOrWhiteSpace(profileId) Then
                Return False
            End If

            Dim collection = _store.Load()
            collection.Normalize()

            Dim profile = collection.TryGetById(profileId)
            If profile Is Nothing Then
                Return False
            End If

            If profile.Repository Is Nothing Then
                profile.Repository = New RepositoryConfiguration()
            End If

            profile.Repository.CanonicalLocation = (If(canonicalLocation, String.Empty)).Trim()
            ' Normalize refreshes UpdatedUtc before the profile is upserted and the whole
            ' collection is saved.
            profile.Normalize()
            collection.Upsert(profile)
            _store.Save(collection)
            Return True
        End Function

        Public Function SetProjectOnlineMigrationMode(profileId As String, isEnabled As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(profileId) Then
                Return False
            End If

            Dim collection = _store.Load()
            collection.Normalize()

            Dim profile = collection.TryGetById(profileId)
            If profile Is Nothing Then
                Return False
            End If

            profile.ProjectOnlineMigrationMode = isEnabled
            profile.Normalize()
            collection.Upsert(profile)
            _store.Save(collection)
            Return True
        End Function

        ''' <summary>
        ''' The chosen type becomes primary for every enabled provider of that type, and all other
        ''' providers are cleared. If two enabled providers share the type, both are marked, and
        ''' Normalize then keeps only the first.
        ''' </summary>
        Public Function SetPrimaryPlanningProvider(profileId As String, providerType As PlanningProviderType) As Boolean
            If String.IsNullOrWhiteSpace(profileId) Then
                Return False
            End If

            Dim collection = _store.Load()
            collection.Normalize()

            Dim profile = collection.TryGetById(profileId)
            If profile Is Nothing OrElse profile.PlanningProviders Is Nothing Then
                Return False
            End If

            Dim selectedProvider = profile.PlanningProviders.FirstOrDefault(
                Function(p) p.IsEnabled AndAlso p.ProviderType = providerType)
            ' No enabled provider of that type means failure, and no primary flags are touched.
            If selectedProvider Is Nothing Then
                Return False
            End If

            For Each provider In profile.PlanningProviders
                provider.IsPrimary = provider.IsEnabled AndAlso provider.ProviderType = providerType
            Next

            profile.Normalize()
            collection.Upsert(profile)
            _store.Save(collection)
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing when no credential key can be formed, for example when the profile has
        ''' no enabled provider.
        ''' </summary>
        Public Function GetSecretForProfile(profile As ConnectionProfile) As String
            Dim credentialKey = GetCredentialKey(profile)
            If String.IsNullOrWhiteSpace(credentialKey) Then
                Return Nothing
            End If
            Return CredentialManagerStore.ReadSecret(credentialKey)
        End Function

        Public Function SaveSecretForProfile(profile As ConnectionProfile, userName As String, secret As String) As Boolean
            Dim credentialKey = GetCredentialKey(profile)
            If String.IsNullOrWhiteSpace(credentialKey) Then
                Return False
            End If
            Return CredentialManagerStore.WriteSecret(credentialKey, userName, secret)
        End Function

        Public ReadOnly Property ProfilesFilePath As String
            Get
                Return _store.FilePath
            End Get
        End Property

        ''' <summary>
        ''' Only the first enabled provider of the requested type is consulted. A missing provider,
        ''' missing Settings or absent key all give Nothing.
        ''' </summary>
        Public Function GetProviderSetting(profile As ConnectionProfile, providerType As PlanningProviderType, settingName As String) As String
            If profile Is Nothing OrElse String.IsNullOrWhiteSpace(settingName) Then
                Return Nothing
            End If

            Dim provider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.ProviderType = providerType)
            If provider Is Nothing OrElse provider.Settings Is Nothing Then
                Return Nothing
            End If

            Dim settingValue As String = Nothing
            If provider.Settings.TryGetValue(settingName, settingValue) Then
                Return settingValue
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Folders are created only for FileSystem or Git repositories that have a non-blank
        ''' location. A "timesheet" subfolder is added when an enabled IBPM provider exists.
        ''' </summary>
        Public Sub EnsureRepositoryFolders(profile As ConnectionProfile)
            If profile Is Nothing OrElse profile.Repository Is Nothing Then
                Return
            End If

            Dim canonicalLocation = profile.Repository.CanonicalLocation

            If String.IsNullOrWhiteSpace(canonicalLocation) Then
                Return
            End If

            If profile.Repository.ProviderType <> RepositoryProviderType.FileSystem AndAlso
               profile.Repository.ProviderType <> RepositoryProviderType.Git Then
                Return
            End If

            Try
                ' Directory.CreateDirectory also creates any missing parent folders of the
                ' location.
                If Not Directory.Exists(canonicalLocation) Then
                    Directory.CreateDirectory(canonicalLocation)
                End If

                If profile.PlanningProviders IsNot Nothing AndAlso
                   profile.PlanningProviders.Any(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.IBPM) Then
                    Dim timesheetFolder = Path.Combine(canonicalLocation, "timesheet")
                    If Not Directory.Exists(timesheetFolder) Then
                        Directory.CreateDirectory(timesheetFolder)
                    End If
                End If
            Catch
                ' ignore errors
            End Try
        End Sub

        ''' <summary>
        ''' The provider used is the enabled primary one, or else the first enabled one. Its
        ''' explicit CredentialKey setting wins; otherwise a key is built from the prefix, the
        ''' profile ID and the provider type.
        ''' </summary>
        Private Function GetCredentialKey(profile As ConnectionProfile) As String
            If profile Is Nothing OrElse profile.PlanningProviders Is Nothing Then
                Return Nothing
            End If

            Dim provider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.IsPrimary)
            If provider Is Nothing Then
                provider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled)
            End If

            If provider Is Nothing OrElse provider.Settings Is Nothing Then
                Return Nothing
            End If

            Dim credentialKey As String = Nothing
            If provider.Settings.TryGetValue(CredentialKeySettingName, credentialKey) Then
                Return credentialKey
            End If

            ' Derive a key for profiles that have no stored credential key.
            profile.Normalize()
            ' Normalize assigns a ProfileId if it is blank, so this segment is never empty. The
            ' provider part is the enum name, for example "GarbeBex.abc.Planner".
            credentialKey = $"{CredentialKeyPrefix}.{profile.ProfileId}.{provider.ProviderType}"

            ' Only Planner keys carry a tenant suffix. For example, TenantId " a/b.c " sanitizes
            ' to "ab.c", giving "GarbeBex.abc.Planner.ab.c".
            If provider.ProviderType = PlanningProviderType.Planner Then
                ' This looks up the first enabled Planner provider, read through
                ' GetProviderSetting.
                Dim tenantSetting = GetProviderSetting(profile, PlanningProviderType.Planner, PlannerTenantSettingName)
                Dim tenantSuffix = SanitizeForCredentialKey(tenantSetting)
                ' If sanitizing strips every character, the key has no suffix. For example,
                ' TenantId "{x-9_}" gives "GarbeBex.abc.Planner.x-9".
                If Not String.IsNullOrWhiteSpace(tenantSuffix) Then
                    credentialKey = credentialKey & "." & tenantSuffix
                End If
            End If

            Return credentialKey
        End Function

        ''' <summary>
        ''' Keeps only letters, digits, '.', '-' and '_', then trims those three punctuation
        ''' characters from both ends. For example, "--a b--" becomes "ab". Blank input gives
        ''' Nothing; input with no kept characters gives an empty string.
        ''' </summary>
        Private Shared Function SanitizeForCredentialKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return Nothing
            End If

            Dim sanitized = New String(value.Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "."c OrElse ch = "-"c OrElse ch = "_"c).ToArray())
            Return sanitized.Trim("."c, "-"c, "_"c)
        End Function

    End Class

End Namespace
