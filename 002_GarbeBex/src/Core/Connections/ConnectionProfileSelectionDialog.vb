' Presents a modal picker over a private copy of the caller's connection profiles, where the user
' can create or edit profiles through ConnectionProfileEditDialog before confirming one with OK.
' Profiles are cloned on entry, so additions and edits land only in the dialog's own list. The
' caller sees the outcome through SelectedProfile and AlwaysPromptForProfile, which are set
' together when OK succeeds. If an edit changes a profile's repository path,
' TryMigrateRepositoryContents runs first. It can move the old repository tree, seed the new
' folder with shared files and a blank Excel workbook, or stop the edit.
Imports System.IO
Imports System.Windows.Forms

Namespace Core.Connections
Partial Public Class ConnectionProfileSelectionDialog

    ''' <summary>
    ''' Passed unchanged to each edit dialog opened from New or Edit.
    ''' </summary>
    Private ReadOnly _workingFolder As String
    ''' <summary>
    ''' Working copy built from clones, so the caller's list and objects stay untouched. Indexes
    ''' here match ListBox indexes because the box is bound directly to this list.
    ''' </summary>
    Private ReadOnly _profiles As List(Of ConnectionProfile)

    ''' <summary>
    ''' Assigned only by OnOkClicked. It then refers to an object in the dialog's working copy, not
    ''' to one of the instances passed to the constructor.
    ''' </summary>
    Public Property SelectedProfile As ConnectionProfile
    ''' <summary>
    ''' Read from the check box only when OK is accepted, and stays False if the dialog is
    ''' cancelled.
    ''' </summary>
    Public Property AlwaysPromptForProfile As Boolean

    Public Sub New(profiles As IReadOnlyList(Of ConnectionProfile), suggestedProfileId As String, alwaysPrompt As Boolean, workingFolder As String)
        _workingFolder = workingFolder
        ' Because of the cloning, cancelling the dialog discards every addition and edit made
        ' here.
        _profiles = profiles.Select(Function(p) CloneProfile(p)).ToList()

        Me.Text = "Select Connection Profile"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Width = 560
        Me.Height = 420

        _listProfiles = New ListBox() With {
            .Left = 16,
            .Top = 16,
            .Width = 510,
            .Height = 270
        }

        _chkAlwaysPrompt = New CheckBox() With {
            .Left = 16,
            .Top = 295,
            .Width = 240,
            .Text = "Always prompt on startup",
            .Checked = alwaysPrompt
        }

        _btnNew = New Button() With {.Text = "New...", .Left = 16, .Top = 325, .Width = 90}
        _btnEdit = New Button() With {.Text = "Edit...", .Left = 112, .Top = 325, .Width = 90}
        ' The button's DialogResult closes the form after its Click handler runs, unless
        ' OnOkClicked resets the form's DialogResult to None.
        _btnOk = New Button() With {.Text = "OK", .Left = 356, .Top = 325, .Width = 80, .DialogResult = DialogResult.OK}
        _btnCancel = New Button() With {.Text = "Cancel", .Left = 446, .Top = 325, .Width = 80, .DialogResult = DialogResult.Cancel}

        Me.Controls.Add(_listProfiles)
        Me.Controls.Add(_chkAlwaysPrompt)
        Me.Controls.Add(_btnNew)
        Me.Controls.Add(_btnEdit)
        Me.Controls.Add(_btnOk)
        Me.Controls.Add(_btnCancel)

        AddHandler _btnNew.Click, AddressOf OnNewClicked
        AddHandler _btnEdit.Click, AddressOf OnEditClicked
        AddHandler _btnOk.Click, AddressOf OnOkClicked

        Me.AcceptButton = _btnOk
        Me.CancelButton = _btnCancel

        ' Binding must come before the index lookup below, since SelectedIndex refers to positions
        ' in the bound list.
        BindProfiles()

        ' The suggested id is matched ignoring case. A blank or unknown id leaves the fallback
        ' selection below in effect.
        If Not String.IsNullOrWhiteSpace(suggestedProfileId) Then
            Dim idx = _profiles.FindIndex(Function(p) String.Equals(p.ProfileId, suggestedProfileId, StringComparison.OrdinalIgnoreCase))
            If idx >= 0 Then
                _listProfiles.SelectedIndex = idx
            End If
        End If

        ' Falls back to the first profile so OK works straight away when any profile exists. An
        ' empty list leaves nothing selected.
        If _listProfiles.SelectedIndex < 0 AndAlso _listProfiles.Items.Count > 0 Then
            _listProfiles.SelectedIndex = 0
        End If
    End Sub

    Private Sub BindProfiles()
        ' Clearing first makes the ListBox re-read the list. The same List instance is reassigned
        ' after each Add or replacement, and a plain List raises no change notifications.
        _listProfiles.DataSource = Nothing
        _listProfiles.DataSource = _profiles
        _listProfiles.DisplayMember = NameOf(ConnectionProfile.ProfileName)
    End Sub

    Private Sub OnNewClicked(sender As Object, e As EventArgs)
        ' Only an OK result from the editor changes the list. The new profile is appended, rebound
        ' and selected.
        Using dialog As New ConnectionProfileEditDialog(_workingFolder, New ConnectionProfile())
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Dim created = dialog.EditedProfile
                _profiles.Add(created)
                BindProfiles()

                ' Finds the first profile with the new id. If ids repeat, an earlier profile with
                ' the same id would be selected.
                Dim idx = _profiles.FindIndex(Function(p) p.ProfileId = created.ProfileId)
                If idx >= 0 Then
                    _listProfiles.SelectedIndex = idx
                End If
            End If
        End Using
    End Sub

    Private Sub OnEditClicked(sender As Object, e As EventArgs)
        Dim selected As ConnectionProfile = TryCast(_listProfiles.SelectedItem, ConnectionProfile)
        If selected Is Nothing Then
            Return
        End If

        ' The editor gets a clone, so its changes reach the list only when it returns OK and the
        ' migration step allows the update.
        Using dialog As New ConnectionProfileEditDialog(_workingFolder, CloneProfile(selected))
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                ' The entry is looked up by the id it had before editing, and the edited copy
                ' replaces it at that same index.
                Dim idx = _profiles.FindIndex(Function(p) p.ProfileId = selected.ProfileId)
                If idx >= 0 Then
                    Dim updated = dialog.EditedProfile
                    ' A False result (user cancelled, or the move or seeding failed) keeps the
                    ' original profile and drops the edited copy.
                    If Not TryMigrateRepositoryContents(selected, updated) Then
                        Return
                    End If

                    _profiles(idx) = updated
                    BindProfiles()
                    _listProfiles.SelectedIndex = idx
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when the edited profile may replace the old one. Files are touched only when
    ''' both locations are non-blank, resolve to different full paths and the old folder exists. In
    ''' every other case the update goes ahead without file work, including paths that GetFullPath
    ''' rejects.
    ''' </summary>
    Private Function TryMigrateRepositoryContents(existingProfile As ConnectionProfile, updatedProfile As ConnectionProfile) As Boolean
        If existingProfile Is Nothing OrElse updatedProfile Is Nothing Then
            Return True
        End If

        Dim oldLocation = If(existingProfile.Repository?.CanonicalLocation, String.Empty).Trim()
        Dim newLocation = If(updatedProfile.Repository?.CanonicalLocation, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(oldLocation) OrElse String.IsNullOrWhiteSpace(newLocation) Then
            Return True
        End If

        Dim oldRoot As String
        Dim newRoot As String
        Try
            oldRoot = Path.GetFullPath(oldLocation)
            newRoot = Path.GetFullPath(newLocation)
        Catch
            Return True
        End Try

        ' Trailing separators and letter case are ignored, so C:\Repo\ and c:\repo count as the
        ' same root and no prompt appears.
        If String.Equals(oldRoot.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), newRoot.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If Not Directory.Exists(oldRoot) Then
            Return True
        End If

        ' Yes moves everything. No leaves the old tree in place but seeds the new path. Cancel,
        ' which is also the result of closing the box, abandons the edit.
        Dim choice = MessageBox.Show(
            "The repository path changed for this profile." & vbCrLf &
            "Move existing repository documents to the new path now?" & vbCrLf & vbCrLf &
            "From: " & oldRoot & vbCrLf &
            "To: " & newRoot,
            "Move Repository Documents",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question)

        If choice = DialogResult.Cancel Then
            Return False
        End If

        If choice = DialogResult.No Then
            If Not SeedNewRepositoryWithSharedArtifacts(oldRoot, newRoot) Then
                MessageBox.Show(
                    "Failed to prepare shared repository files at the new path. The profile was not updated.",
                    "Repository Update Failed",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
                Return False
            End If

            MessageBox.Show(
                "Repository path updated. Shared files were copied to the new path and a blank ProjectListing workbook was prepared.",
                "Repository Updated",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return True
        End If

        If choice = DialogResult.Yes Then
            ' Succeeds only if every file was copied and deleted. On failure, files handled before
            ' the error are already at the new path while the list keeps the old profile.
            If MoveDirectoryContents(oldRoot, newRoot) Then
                MessageBox.Show(
                    "Repository documents were moved to the new path.",
                    "Repository Updated",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return True
            End If

            MessageBox.Show(
                "Failed to move repository documents. The profile was not updated.",
                "Move Failed",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Prepares the new folder without moving anything. Each of the four shared files is copied
    ''' over any existing copy when present and skipped when missing. The result then depends on the
    ''' ProjectListing workbook being present or created. Any exception, including one from
    ''' CopyIfPresent, yields False.
    ''' </summary>
    Private Shared Function SeedNewRepositoryWithSharedArtifacts(sourceRoot As String, destinationRoot As String) As Boolean
        Try
            Directory.CreateDirectory(destinationRoot)

            CopyIfPresent(Path.Combine(sourceRoot, "UserRoles.xml"), Path.Combine(destinationRoot, "UserRoles.xml"))
            CopyIfPresent(Path.Combine(sourceRoot, "ResourceCatalog.xlsx"), Path.Combine(destinationRoot, "ResourceCatalog.xlsx"))
            CopyIfPresent(Path.Combine(sourceRoot, "ComponentCatalog.xml"), Path.Combine(destinationRoot, "ComponentCatalog.xml"))
            CopyIfPresent(Path.Combine(sourceRoot, "ComponentCatalog.xsd"), Path.Combine(destinationRoot, "ComponentCatalog.xsd"))

            Return EnsureBlankProjectListingWorkbook(destinationRoot)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing for a missing source and overwrites an existing destination file.
    ''' </summary>
    Private Shared Sub CopyIfPresent(sourcePath As String, destinationPath As String)
        If Not File.Exists(sourcePath) Then
            Return
        End If

        Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
        If Not String.IsNullOrWhiteSpace(destinationDirectory) Then
            Directory.CreateDirectory(destinationDirectory)
        End If

        File.Copy(sourcePath, destinationPath, True)
    End Sub

    ''' <summary>
    ''' An existing ProjectListing.xlsx is left as it is. Otherwise Excel is started through COM,
    ''' hidden and with alerts off so SaveAs cannot stop on a prompt. The first sheet is renamed
    ''' Projects, given a ten-column header row and saved in the xlsx format.
    ''' </summary>
    Private Shared Function EnsureBlankProjectListingWorkbook(destinationRoot As String) As Boolean
        Dim projectListingPath = Path.Combine(destinationRoot, "ProjectListing.xlsx")
        If File.Exists(projectListingPath) Then
            Return True
        End If

        ' Declared outside the Try so the Finally block can clean up whichever objects were
        ' created before a failure.
        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            excelApp = New Microsoft.Office.Interop.Excel.Application() With {
                .DisplayAlerts = False,
                .Visible = False
            }

            workbook = excelApp.Workbooks.Add()
            worksheet = DirectCast(workbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            worksheet.Name = "Projects"

            worksheet.Cells(1, 1) = "ProjectName"
            worksheet.Cells(1, 2) = "ProjectFile"
            worksheet.Cells(1, 3) = "ProjectStart"
            worksheet.Cells(1, 4) = "ProjectFinish"
            worksheet.Cells(1, 5) = "StatusDate"
            worksheet.Cells(1, 6) = "PercentComplete"
            worksheet.Cells(1, 7) = "Work"
            worksheet.Cells(1, 8) = "RemainingWork"
            worksheet.Cells(1, 9) = "ActualWork"
            worksheet.Cells(1, 10) = "DataAsOfUtc"

            workbook.SaveAs(projectListingPath, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
            Return True
        Catch
            Return False
        Finally
            ' Each cleanup step has its own Try, so a failing Close still lets Excel quit and the
            ' references be released. The value returned from Try or Catch is unaffected.
            Try
                If workbook Is Nothing Then
                Else
                    workbook.Close(False)
                End If
            Catch
            End Try

            Try
                If excelApp Is Nothing Then
                Else
                    excelApp.Quit()
                End If
            Catch
            End Try

            ' Releasing every runtime wrapper after Quit lets the hidden Excel process end rather
            ' than linger.
            If worksheet IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(worksheet) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(worksheet)
            End If
            If workbook IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(workbook) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workbook)
            End If
            If excelApp IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(excelApp) Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelApp)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works in three passes. First it recreates every subdirectory under the destination, empty
    ''' ones included. Then it copies each file over any existing file and deletes the source copy.
    ''' Finally it removes emptied source subdirectories, leaving the source root itself in place.
    ''' Relative paths come from cutting sourceRoot's length off each entry: with sourceRoot C:\Old,
    ''' the file C:\Old\a\b.txt becomes a\b.txt and is written to C:\New\a\b.txt.
    ''' </summary>
    Friend Shared Function MoveDirectoryContents(sourceRoot As String, destinationRoot As String) As Boolean
        Try
            Directory.CreateDirectory(destinationRoot)

            For Each sourceDirectory In Directory.GetDirectories(sourceRoot, "*", SearchOption.AllDirectories)
                Dim relativeDirectory = sourceDirectory.Substring(sourceRoot.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                ' Skips an entry that reduces to nothing once the root prefix is removed.
                If String.IsNullOrWhiteSpace(relativeDirectory) Then
                    Continue For
                End If

                Dim destinationDirectory = Path.Combine(destinationRoot, relativeDirectory)
                Directory.CreateDirectory(destinationDirectory)
            Next

            For Each sourceFile In Directory.GetFiles(sourceRoot, "*", SearchOption.AllDirectories)
                Dim relativeFilePath = sourceFile.Substring(sourceRoot.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                Dim destinationFilePath = Path.Combine(destinationRoot, relativeFilePath)
                Dim destinationFileDirectory = Path.GetDirectoryName(destinationFilePath)
                If Not String.IsNullOrWhiteSpace(destinationFileDirectory) Then
                    Directory.CreateDirectory(destinationFileDirectory)
                End If

                File.Copy(sourceFile, destinationFilePath, True)
                File.Delete(sourceFile)
            Next

            ' Longest paths first means children come before parents, so Old\a\b is removed before
            ' Old\a is checked. Folders that still hold entries are kept.
            For Each sourceDirectory In Directory.GetDirectories(sourceRoot, "*", SearchOption.AllDirectories).OrderByDescending(Function(p) p.Length)
                If Not Directory.EnumerateFileSystemEntries(sourceDirectory).Any() Then
                    Directory.Delete(sourceDirectory)
                End If
            Next

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With no selection it warns and sets DialogResult to None so the dialog stays open. Otherwise
    ''' both public properties are set before the form closes.
    ''' </summary>
    Private Sub OnOkClicked(sender As Object, e As EventArgs)
        Dim selected As ConnectionProfile = TryCast(_listProfiles.SelectedItem, ConnectionProfile)
        If selected Is Nothing Then
            MessageBox.Show("Select a profile.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.DialogResult = DialogResult.None
            Return
        End If

        Me.SelectedProfile = selected
        Me.AlwaysPromptForProfile = _chkAlwaysPrompt.Checked
    End Sub

    ''' <summary>
    ''' Creates new profile, repository, provider and Settings dictionary objects, so edits to the
    ''' clone cannot reach the source. The copied Settings dictionary uses case-insensitive keys
    ''' whatever the source's comparer. Normalize runs on the clone before it is returned.
    ''' </summary>
    Private Shared Function CloneProfile(profile As ConnectionProfile) As ConnectionProfile
        Dim clone As New ConnectionProfile With {
            .ProfileId = profile.ProfileId,
            .ProfileName = profile.ProfileName,
            .IsDefault = profile.IsDefault,
            .CreatedUtc = profile.CreatedUtc,
            .UpdatedUtc = profile.UpdatedUtc,
            .UseIncognitoBrowser = profile.UseIncognitoBrowser,
            .ProjectOnlineMigrationMode = profile.ProjectOnlineMigrationMode,
            .Repository = New RepositoryConfiguration() With {
                .ProviderType = profile.Repository.ProviderType,
                .CanonicalLocation = profile.Repository.CanonicalLocation,
                .LocalWorkingDirectory = profile.Repository.LocalWorkingDirectory,
                .LocalCustomSolutionsPath = profile.Repository.LocalCustomSolutionsPath,
                .UserAccount = profile.Repository.UserAccount
            },
            .PlanningProviders = profile.PlanningProviders.Select(Function(p) New PlanningProviderConfiguration() With {
                .ProviderType = p.ProviderType,
                .Name = p.Name,
                .IsEnabled = p.IsEnabled,
                .IsPrimary = p.IsPrimary,
                .Settings = New Dictionary(Of String, String)(p.Settings, StringComparer.OrdinalIgnoreCase)
            }).ToList()
        }

        clone.Normalize()
        Return clone
    End Function
End Class
End Namespace
