''' <summary>
''' The shared-repository side of TemplateFileManager. Files are copied between the add-in's
''' WorkingFolder and the repository location of the active connection profile, and the active
''' project's provider mode is kept in the profile store and in ThisAddIn's session state.
''' </summary>
Partial Public Class TemplateFileManager

    ''' <summary>
    ''' Copies the repository copy into the WorkingFolder when there is no local copy or the
    ''' repository copy is newer, so local edits that were not yet pushed are kept. Without a
    ''' repository location or a repository copy the local file is left as it is.
    ''' </summary>
    Public Sub SyncFileFromRepository(fileName As String)
        Dim repositoryPath As String = GetRepositoryFilePath(ResolveActiveProfile(), fileName)
        If String.IsNullOrWhiteSpace(repositoryPath) OrElse Not IO.File.Exists(repositoryPath) Then
            Return
        End If

        Dim localPath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, fileName)
        Using RepositoryExportFileLock.Acquire(repositoryPath & ".lock", TimeSpan.FromSeconds(30))
            If IO.File.Exists(localPath) AndAlso IO.File.GetLastWriteTimeUtc(localPath) >= IO.File.GetLastWriteTimeUtc(repositoryPath) Then
                Return
            End If

            IO.File.Copy(repositoryPath, localPath, True)
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the repository copy with the WorkingFolder copy under the repository file's lock.
    ''' A missing local file throws, and callers report or ignore that themselves.
    ''' </summary>
    Public Sub SyncFileToRepository(fileName As String)
        Dim profile As Core.Connections.ConnectionProfile = ResolveActiveProfile()
        Dim repositoryPath As String = GetRepositoryFilePath(profile, fileName)
        If String.IsNullOrWhiteSpace(repositoryPath) Then
            MessageBox.Show("No repository location is configured for the active connection profile." & vbCrLf &
                            fileName & " stays in the working folder only.",
                            "Repository Sync", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Globals.ThisAddIn.PlatformConnectionManager.EnsureRepositoryFolders(profile)
        Dim localPath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, fileName)
        Using RepositoryExportFileLock.Acquire(repositoryPath & ".lock", TimeSpan.FromSeconds(30))
            IO.File.Copy(localPath, repositoryPath, True)
        End Using
    End Sub

    ''' <summary>
    ''' The per-session answer of ThisAddIn: a Project Online project can be switched for this
    ''' session only (the question is asked once when prompt is True), otherwise the mode saved in
    ''' the project or its profile counts.
    ''' </summary>
    Public Function IsProjectOnlineMigrationModeActive(prompt As Boolean) As Boolean
        Return Globals.ThisAddIn.IsSessionProjectOnlineModeActive(prompt)
    End Function

    Public Sub SetProjectOnlineMigrationMode()
        SetProviderMode(True)
    End Sub

    Public Sub SetStandardProviderMode()
        SetProviderMode(False)
    End Sub

    ''' <summary>
    ''' Brings the Project Online site's CustomSolutions.xml into the WorkingFolder (DownloadFile
    ''' keeps a backup and reports its own failures), then copies it into the repository.
    ''' </summary>
    Public Sub TransferProjectOnlineFilesToRepository()
        DownloadFile()
        SyncFileToRepository(CustomSolutionsFileName)
    End Sub

    ''' <summary>
    ''' The active profile's repository location, or an empty string without a profile.
    ''' </summary>
    Public Function GetDefaultProviderUrl() As String
        Dim profile As Core.Connections.ConnectionProfile = ResolveActiveProfile()
        Return If(profile?.Repository?.CanonicalLocation, String.Empty)
    End Function

    ''' <summary>
    ''' Saves the location on the active profile; False without a connection manager or profile.
    ''' </summary>
    Public Function SetDefaultProviderUrl(url As String) As Boolean
        Dim profile As Core.Connections.ConnectionProfile = ResolveActiveProfile()
        If profile Is Nothing Then Return False
        Return Globals.ThisAddIn.PlatformConnectionManager.SetRepositoryLocation(profile.ProfileId, url)
    End Function

    ''' <summary>
    ''' Moves everything under the old folder to the new one, as the profile selection dialog does
    ''' when a repository path is edited. The same folder, or an old folder that does not exist,
    ''' leaves nothing to move and counts as success.
    ''' </summary>
    Public Function TryTransferRepositoryDocuments(fromLocation As String, toLocation As String, ByRef message As String) As Boolean
        Dim sourceRoot As String
        Dim destinationRoot As String
        Try
            sourceRoot = IO.Path.GetFullPath(fromLocation.Trim())
            destinationRoot = IO.Path.GetFullPath(toLocation.Trim())
        Catch ex As Exception
            message = "Documents were not transferred: " & ex.Message
            Return False
        End Try

        If String.Equals(sourceRoot.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), destinationRoot.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
            message = "The old and new locations are the same folder; nothing was transferred."
            Return True
        End If

        If Not IO.Directory.Exists(sourceRoot) Then
            message = "No documents were found at " & sourceRoot & "."
            Return True
        End If

        If Core.Connections.ConnectionProfileSelectionDialog.MoveDirectoryContents(sourceRoot, destinationRoot) Then
            message = "Documents were moved from " & sourceRoot & " to " & destinationRoot & "."
            Return True
        End If

        message = "Not all documents could be moved from " & sourceRoot & " to " & destinationRoot & "."
        Return False
    End Function

    ''' <summary>
    ''' The profile flag decides the mode for every project of the profile; ThisAddIn then records
    ''' the choice for this session and in the active project's properties.
    ''' </summary>
    Private Sub SetProviderMode(projectOnlineMigration As Boolean)
        Dim profile As Core.Connections.ConnectionProfile = ResolveActiveProfile()
        If profile Is Nothing Then
            Throw New InvalidOperationException("No active connection profile is available.")
        End If

        Globals.ThisAddIn.PlatformConnectionManager.SetProjectOnlineMigrationMode(profile.ProfileId, projectOnlineMigration)
        profile.ProjectOnlineMigrationMode = projectOnlineMigration
        Globals.ThisAddIn.SetSessionProviderMode(profile)
    End Sub

    Private Shared Function GetRepositoryFilePath(profile As Core.Connections.ConnectionProfile, fileName As String) As String
        Dim repositoryLocation As String = If(profile?.Repository?.CanonicalLocation, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(repositoryLocation) Then Return String.Empty
        Return IO.Path.Combine(repositoryLocation, fileName)
    End Function

    ''' <summary>
    ''' Resolved like the ribbon's profile labels: the active project's saved path, else its name.
    ''' </summary>
    Private Shared Function ResolveActiveProfile() As Core.Connections.ConnectionProfile
        Dim manager As Core.Connections.ConnectionManager = Globals.ThisAddIn.PlatformConnectionManager
        If manager Is Nothing Then Return Nothing

        Return manager.ResolveProfile(ThisAddIn.GetProjectIdentity(Globals.ThisAddIn.Application?.ActiveProject))
    End Function
End Class
