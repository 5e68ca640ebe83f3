' Ribbon handlers for the Microsoft Project add-in that gate admin-only controls, edit shared XML
' lists, choose the document and integrated planning providers, and show a summary of the active
' profile. Most handlers find the connection profile for the open project through
' GetActiveProjectIdentity and the add-in's PlatformConnectionManager. They change that profile,
' then call RefreshProfileSummaryDisplay so the three ribbon labels match it. One provider setting
' is written by reloading the profiles file, changing one key and saving the whole collection.
' Helpers also judge Planner token expiry, open web sign-in pages (in a private window when the
' profile asks for it), and block on the async provider push for close and save paths.
Imports System.IO
Imports System.Linq
Imports System.Threading.Tasks
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon
Imports GarbeBex.Core.Connections
Imports System.Text.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Windows.Forms
Partial Public Class Ribbon1
    Inherits RibbonBase

    ''' <summary>
    ''' Task source read by the finish-change review handler. It must be assigned before that button
    ''' is clicked, because the handler calls GetTasks on it without a null check.
    ''' </summary>
    Private _mspProvider As ITaskProvider

    ''' <summary>
    ''' Changes visibility only. SetProvider_Click and SetIntegratedProvider_Click repeat the admin
    ''' check when clicked, because the visibility set here holds only until this method runs again.
    ''' </summary>
    Private Sub RefreshAdminOnlyControls()
        Dim roleManager As New UserRoleManager()
        Dim isAdmin As Boolean = roleManager.IsCurrentUserAdmin()

        ImportComponentListButton.Visible = isAdmin
        ImportCustomSolutionsButton.Visible = isAdmin
        SetProvider.Visible = isAdmin
        SetIntegratedProvider.Visible = isAdmin
        ManageLocksButton.Visible = isAdmin
    End Sub

    Private Sub EditWorkTypesButton_Click(sender As Object, e As RibbonControlEventArgs) Handles EditWorkTypesButton.Click
        ' The Catch shows the message and clears the VB Err object, so a failure in sync, copy or
        ' launch never reaches the ribbon.
        Try
            If Not Globals.ThisAddIn.subscriptionActive Then
                MessageBox.Show(
                    "Your subscription is not active. Please activate your subscription to use this feature.",
                    "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Pulls the repository copy first, so the user edits the shared version and not an
            ' older local file.
            Dim fileManager As New TemplateFileManager()
            fileManager.SyncFileFromRepository("WorkTypes.xml")

            Dim workTypesPath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")
            ' Falls back to the add-in's bundled copy only when the repository sync left no file
            ' in the working folder.
            If Not File.Exists(workTypesPath) Then
                Globals.ThisAddIn.CopyResource("WorkTypes.xml")
            End If

            ' Checked again because CopyResource can also fail to produce the file. Opening a
            ' missing path would only raise a less clear error.
            If Not File.Exists(workTypesPath) Then
                MessageBox.Show(
                    "WorkTypes.xml could not be created in the working folder.",
                    "Missing File", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Opens the file in its shell-associated editor and returns at once. The modal
            ' question below is what holds the flow until the user has saved.
            Process.Start(workTypesPath)

            Dim result As DialogResult = MessageBox.Show(
                "After you finish editing WorkTypes.xml and save it, click Yes to sync changes to the global repository.",
                "Sync WorkTypes", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            ' Uploads only on Yes. On No the local edits stay in the working folder and the
            ' repository is left as it was.
            If result = DialogResult.Yes Then
                fileManager.SyncFileToRepository("WorkTypes.xml")
            End If

        Catch ex As Exception
            MessageBox.Show(
                "An error occurred editing work types: " & ex.Message,
                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the work-types handler, applied to Skills.xml: check the subscription, pull,
    ''' fall back to the resource, open, then push on Yes.
    ''' </summary>
    Private Sub EditSkillsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles EditSkillsButton.Click
        Try
            If Not Globals.ThisAddIn.subscriptionActive Then
                MessageBox.Show(
                    "Your subscription is not active. Please activate your subscription to use this feature.",
                    "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim fileManager As New TemplateFileManager()
            ' Refreshes the local Skills.xml from the repository before the user edits it.
            fileManager.SyncFileFromRepository("Skills.xml")

            Dim skillsPath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "Skills.xml")
            If Not File.Exists(skillsPath) Then
                Globals.ThisAddIn.CopyResource("Skills.xml")
            End If

            ' Stops when neither the sync nor the resource copy produced the file.
            If Not File.Exists(skillsPath) Then
                MessageBox.Show(
                    "Skills.xml could not be created in the working folder.",
                    "Missing File", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Process.Start(skillsPath)

            Dim result As DialogResult = MessageBox.Show(
                "After you finish editing Skills.xml and save it, click Yes to sync changes to the global repository.",
                "Sync Skills", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            ' Only an explicit Yes writes the edited file back to the repository.
            If result = DialogResult.Yes Then
                fileManager.SyncFileToRepository("Skills.xml")
            End If

        Catch ex As Exception
            MessageBox.Show(
                "An error occurred editing skills: " & ex.Message,
                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Waits until the async push finishes, for close and save paths that cannot await. The push's
    ''' continuations come back to this UI thread, so it goes on handling messages while it waits.
    ''' GetAwaiter().GetResult() rethrows the task's original exception, not an AggregateException.
    ''' </summary>
    Friend Sub PushToPrimaryProviderFromCloseSave()
        Dim push = PushToPrimaryProviderAsync()
        Do Until push.IsCompleted
            System.Windows.Forms.Application.DoEvents()
            ' The 10 ms sleep keeps the wait loop from spinning a core between message pumps.
            Threading.Thread.Sleep(10)
        Loop
        ' The task has already completed here, so GetResult does not block. It only surfaces a
        ' fault or cancellation to the close or save caller.
        push.GetAwaiter().GetResult()
    End Sub

    ''' <summary>
    ''' Runs synchronously. EnsureRepositoryFolders runs before the location check,
    ''' and no data is sent anywhere. Errors are only shown, never rethrown to the caller.
    ''' </summary>
    Private Sub PushToIBPM(ByVal profile As ConnectionProfile, ByVal manager As ConnectionManager)
        Try
            manager.EnsureRepositoryFolders(profile)

            ' The null-conditional chain turns a missing profile or repository into an empty
            ' string, which takes the informational early exit.
            Dim repositoryLocation As String = If(profile?.Repository?.CanonicalLocation, String.Empty)
            If String.IsNullOrWhiteSpace(repositoryLocation) Then
                MessageBox.Show(
                    "IBPM provider is active. External sync is skipped. Configure a repository path to store local data.",
                    "Push to Provider",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Exit Sub
            End If

            ' The timesheet path is only combined for display. Nothing here checks that it exists
            ' or creates it.
            Dim timesheetFolder As String =
                Path.Combine(repositoryLocation, "timesheet")

            MessageBox.Show(
                "IBPM provider is active. External sync is skipped and data remains in the repository." & vbCrLf &
                "Timesheet folder: " & timesheetFolder,
                "Push to Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(
                "An error occurred preparing IBPM repository mode: " & ex.Message,
                "Push to Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    Private Shared Function IsPlannerTokenExpired(ByVal profile As ConnectionProfile, ByVal manager As ConnectionManager, ByVal token As String) As Boolean
        ' A blank token counts as not expired, so callers must check for a missing token
        ' themselves.
        If String.IsNullOrWhiteSpace(token) Then Return False

        Dim expiresUtc As DateTime
        ' The JWT's own exp claim takes precedence over any stored setting. Five minutes of skew
        ' are subtracted: with exp at 12:00 UTC, the token is treated as expired from 11:55 UTC.
        If TryGetJwtExpiryUtc(token, expiresUtc) Then
            Return DateTime.UtcNow >= expiresUtc.AddMinutes(-5)
        End If

        ' Fallback for tokens without a readable exp. It uses the stored AccessTokenExpiresUtc
        ' setting, parsed with DateTime.TryParse under the current culture, with the same
        ' five-minute margin.
        Dim rawExpiry As String = manager.GetProviderSetting(profile, PlanningProviderType.Planner, "AccessTokenExpiresUtc")
        Dim legacyExpiry As DateTime
        If DateTime.TryParse(rawExpiry, legacyExpiry) Then
            Return DateTime.UtcNow >= legacyExpiry.AddMinutes(-5)
        End If

        ' When neither source gives a time, the expiry is unknown and the token is treated as
        ' still valid.
        Return False
    End Function

    ''' <summary>
    ''' Reads only the payload (second) segment. The header and signature segments are not examined.
    ''' Any decoding or parse error makes the function return False with expiresUtc left at
    ''' MinValue.
    ''' </summary>
    Private Shared Function TryGetJwtExpiryUtc(ByVal token As String, ByRef expiresUtc As DateTime) As Boolean
        expiresUtc = DateTime.MinValue
        If String.IsNullOrWhiteSpace(token) Then Return False

        Dim parts() As String = token.Split("."c)
        ' A token with no dot yields one part and cannot hold a payload.
        If parts.Length < 2 Then Return False

        Try
            ' Converts base64url to standard base64: '-' becomes '+' and '_' becomes '/'.
            Dim payload As String = parts(1).Replace("-", "+").Replace("_", "/")
            ' Restores the padding that base64url drops. A 10-character payload has remainder 2
            ' and gets "==" to reach 12. Remainder 3 gets "=". Remainder 1 is not valid base64, so
            ' FromBase64String throws and the Catch returns False.
            Select Case payload.Length Mod 4
                Case 2 : payload &= "=="
                Case 3 : payload &= "="
            End Select

            Dim payloadBytes As Byte() = Convert.FromBase64String(payload)
            Dim json As String = Encoding.UTF8.GetString(payloadBytes)
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim expElement As JsonElement
                If Not doc.RootElement.TryGetProperty("exp", expElement) Then Return False

                Dim expRaw As Long
                ' Accepts exp as a JSON number or as a numeric string. Any other kind, or a
                ' non-integer number, returns False.
                If expElement.ValueKind = JsonValueKind.Number Then
                    If Not expElement.TryGetInt64(expRaw) Then Return False
                ElseIf expElement.ValueKind = JsonValueKind.String Then
                    If Not Long.TryParse(expElement.GetString(), expRaw) Then Return False
                Else
                    Return False
                End If

                ' exp is seconds since the Unix epoch. A value outside DateTimeOffset's range
                ' throws and ends up in the Catch.
                expiresUtc = DateTimeOffset.FromUnixTimeSeconds(expRaw).UtcDateTime
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the profiles file into a fresh store and saves it back. It does not go through the
    ''' manager's in-memory profile. It exits without saving when the profile id or a provider of
    ''' that type is not found, and only the first provider of a matching type is changed.
    ''' </summary>
    Private Sub SaveProviderSetting(ByVal manager As ConnectionManager, ByVal profileId As String, ByVal providerType As PlanningProviderType, ByVal settingName As String, ByVal settingValue As String)
        Dim store As New ConnectionProfileStore(manager.ProfilesFilePath)
        Dim collection As ConnectionProfileCollection = store.Load()
        ' Normalize runs before the lookup so that TryGetById and the provider search work on a
        ' normalized collection.
        collection.Normalize()
        Dim profile As ConnectionProfile = collection.TryGetById(profileId)
        If profile Is Nothing Then Exit Sub
        Dim providerConfig As PlanningProviderConfiguration =
            profile.PlanningProviders.FirstOrDefault(
                Function(p) p IsNot Nothing AndAlso p.ProviderType = providerType)
        If providerConfig Is Nothing Then Exit Sub
        ' A missing settings dictionary is created case-insensitive, so later reads of
        ' "UserAccount" and "useraccount" hit the same entry.
        If providerConfig.Settings Is Nothing Then
            providerConfig.Settings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If
        ' The indexer adds the key or overwrites it. An empty value is stored as is, not removed.
        providerConfig.Settings(settingName) = settingValue
        store.Save(collection)
    End Sub

    ''' <summary>
    ''' Admin rights are checked at click time even though RefreshAdminOnlyControls hides this
    ''' button for non-admins.
    ''' </summary>
    Private Sub SetProvider_Click(sender As Object, e As RibbonControlEventArgs) Handles SetProvider.Click
        Dim roleManager As New UserRoleManager()

        If Not roleManager.IsCurrentUserAdmin() Then
            MessageBox.Show(
                "You are not assigned as an admin in UserRoles.xml.",
                "Permission Required",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End If

        UpdateDocumentProviderFromRibbon()
    End Sub

    ''' <summary>
    ''' Same click-time admin check as SetProvider_Click, then the integrated-provider flow.
    ''' </summary>
    Private Sub SetIntegratedProvider_Click(sender As Object, e As RibbonControlEventArgs) Handles SetIntegratedProvider.Click
        Dim roleManager As New UserRoleManager()

        If Not roleManager.IsCurrentUserAdmin() Then
            MessageBox.Show(
                "You are not assigned as an admin in UserRoles.xml.",
                "Permission Required",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End If

        UpdateIntegratedProviderFromRibbon()
    End Sub

    ''' <summary>
    ''' Changes the default document provider location through TemplateFileManager. It can also move
    ''' existing documents from the old location to the new one.
    ''' </summary>
    Private Sub UpdateDocumentProviderFromRibbon()
        Dim fileManager As New TemplateFileManager()
        Dim currentProvider As String = fileManager.GetDefaultProviderUrl()

        Dim newProvider As String = InputBox(
            "Enter the new provider URL or folder path:",
            "Set Default Provider",
            currentProvider)

        ' InputBox returns an empty string on Cancel, so both Cancel and a blank entry leave the
        ' setting unchanged.
        If String.IsNullOrWhiteSpace(newProvider) Then Exit Sub

        newProvider = newProvider.Trim()
        ' The comparison is trimmed and case-insensitive: "D:\Repo " and "d:\repo" count as the
        ' same location.
        If String.Equals(currentProvider.Trim(), newProvider, StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(
                "Provider location is unchanged.",
                "Set Default Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim transferExisting As Boolean = False
        ' The transfer question is asked only when an old location exists. Cancel aborts before
        ' anything is saved. No saves the new location without moving documents.
        If Not String.IsNullOrWhiteSpace(currentProvider) Then
            Dim transferChoice As DialogResult =
                MessageBox.Show(
                    "A provider location is already configured." & vbCrLf & vbCrLf &
                    "Do you want to transfer existing documents to the new location now?",
                    "Set Default Provider",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Question)

            If transferChoice = DialogResult.Cancel Then Exit Sub
            transferExisting = (transferChoice = DialogResult.Yes)
        End If

        ' Documents are transferred only after the new location has been saved. If
        ' SetDefaultProviderUrl returns False, no message is shown and the labels are not
        ' refreshed.
        If fileManager.SetDefaultProviderUrl(newProvider) Then
            If transferExisting Then
                Dim transferMessage As String = String.Empty
                ' The transfer result only picks the icon: Information on success, Warning on
                ' failure. Either way the message from TryTransferRepositoryDocuments is appended.
                Dim transferIcon As MessageBoxIcon =
                    If(fileManager.TryTransferRepositoryDocuments(currentProvider, newProvider, transferMessage),
                       MessageBoxIcon.Information,
                       MessageBoxIcon.Warning)

                MessageBox.Show(
                    "Default provider updated." & vbCrLf & transferMessage,
                    "Provider Updated",
                    MessageBoxButtons.OK,
                    transferIcon)
            Else
                MessageBox.Show(
                    "Default provider updated.",
                    "Success",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            End If

            RefreshProfileSummaryDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Lets an admin pick which enabled planning provider of the active profile is primary. It then
    ''' offers to store a login account for that provider and refreshes the labels.
    ''' </summary>
    Private Sub UpdateIntegratedProviderFromRibbon()
        Dim connectionManager As ConnectionManager = Globals.ThisAddIn.PlatformConnectionManager
        If connectionManager Is Nothing Then
            MessageBox.Show(
                "No active connection profile manager is available.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The profile is resolved from the open project's full path or name, so different projects
        ' can map to different profiles.
        Dim activeProfile As ConnectionProfile = connectionManager.ResolveProfile(GetActiveProjectIdentity())
        If activeProfile Is Nothing Then
            MessageBox.Show(
                "No active connection profile was found.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim enabledProviders As List(Of PlanningProviderConfiguration) =
            (activeProfile.PlanningProviders _
                 .Where(Function(p) p.IsEnabled) _
                 .ToList())

        If enabledProviders.Count = 0 Then
            MessageBox.Show(
                "No enabled integrated providers are configured in the active profile.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The "current" provider is the enabled primary one. When none is marked primary, the
        ' first enabled one is used, which matches how RefreshProfileSummaryDisplay picks its
        ' label.
        Dim currentProvider As PlanningProviderConfiguration =
            enabledProviders.FirstOrDefault(Function(p) p.IsPrimary)
        If currentProvider Is Nothing Then
            currentProvider = enabledProviders(0)
        End If

        Dim options As New List(Of String)()
        ' Options are numbered from 1 in the enabledProviders order.
        ' TryResolvePlanningProviderSelection relies on that same order to map a number back to a
        ' provider.
        For i As Integer = 0 To enabledProviders.Count - 1
            Dim provider As PlanningProviderConfiguration = enabledProviders(i)
            options.Add($"{i + 1} = {provider.ProviderType}")
        Next

        Dim prompt As String =
            "Active profile: " & activeProfile.ProfileName & vbCrLf &
            "Current integrated provider: " & If(currentProvider Is Nothing, "(none)", currentProvider.ProviderType.ToString()) & vbCrLf & vbCrLf &
            "Choose a new integrated provider by number or name:" & vbCrLf &
            String.Join(vbCrLf, options)

        Dim defaultSelection As String =
            If(currentProvider Is Nothing, enabledProviders(0).ProviderType.ToString(), currentProvider.ProviderType.ToString())
        Dim selectionInput As String =
            InputBox(prompt, "Set Integrated Provider", defaultSelection)
        If String.IsNullOrWhiteSpace(selectionInput) Then Exit Sub

        Dim selectedType As PlanningProviderType
        If Not TryResolvePlanningProviderSelection(selectionInput, enabledProviders, selectedType) Then
            MessageBox.Show(
                "Invalid provider selection.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Selecting the type that is already current stops here, so SetPrimaryPlanningProvider is
        ' not called.
        If currentProvider IsNot Nothing AndAlso currentProvider.ProviderType = selectedType Then
            MessageBox.Show(
                "Integrated provider is unchanged.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The primary flag is changed by profile id through the connection manager. A False result
        ' stops before the login step.
        If Not connectionManager.SetPrimaryPlanningProvider(activeProfile.ProfileId, selectedType) Then
            MessageBox.Show(
                "Failed to update the integrated provider in the active profile.",
                "Integrated Provider",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim updateLogin As DialogResult =
            MessageBox.Show(
                "Integrated provider updated. Do you want to update the provider login account on this profile now?",
                "Integrated Provider",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

        ' The account prompt is prefilled with the stored UserAccount. Cancel in the InputBox
        ' returns an empty string, which is saved and clears the stored account just as a blank
        ' entry does.
        If updateLogin = DialogResult.Yes Then
            Dim currentAccount As String = connectionManager.GetProviderSetting(
                activeProfile,
                selectedType,
                "UserAccount")
            Dim accountInput As String =
                InputBox(
                    "Enter login email/user account for " & selectedType.ToString() & " (leave blank to clear):",
                    "Integrated Provider Account",
                    If(currentAccount, String.Empty))
            SaveProviderSetting(
                connectionManager,
                activeProfile.ProfileId,
                selectedType,
                "UserAccount",
                accountInput.Trim())
        End If

        ' The labels are refreshed whether or not the account was updated, so the new primary
        ' provider shows at once.
        RefreshProfileSummaryDisplay()

        MessageBox.Show(
            "Integrated provider updated for the active profile.",
            "Integrated Provider",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Matches the user's entry against the numbered list first, then against provider type names
    ''' and display names. On failure it returns False with selectedType set to Custom.
    ''' </summary>
    Private Shared Function TryResolvePlanningProviderSelection(
        ByVal selectionInput As String,
        ByVal enabledProviders As List(Of PlanningProviderConfiguration),
        ByRef selectedType As PlanningProviderType) As Boolean

        selectedType = PlanningProviderType.Custom
        If enabledProviders Is Nothing OrElse enabledProviders.Count = 0 Then Return False

        Dim normalizedInput As String = If(selectionInput, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedInput) Then Return False

        Dim parsedIndex As Integer
        ' Numbers are 1-based. With three providers, "2" selects index 1. "7" is out of range and
        ' falls through to name matching, where it normally finds no match.
        If Integer.TryParse(normalizedInput, parsedIndex) Then
            Dim zeroBasedIndex As Integer = parsedIndex - 1
            If zeroBasedIndex >= 0 AndAlso zeroBasedIndex < enabledProviders.Count Then
                selectedType = enabledProviders(zeroBasedIndex).ProviderType
                Return True
            End If
        End If

        ' Type names and display names are compared case-insensitively, and the first match in
        ' list order wins. Typing "planner" therefore selects the first enabled provider whose
        ' type is Planner, or whose name is "Planner".
        For Each provider As PlanningProviderConfiguration In enabledProviders
            If String.Equals(normalizedInput, provider.ProviderType.ToString(), StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedInput, provider.Name, StringComparison.OrdinalIgnoreCase) Then
                selectedType = provider.ProviderType
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub BtnReviewFinishChanges_Click(sender As Object, e As RibbonControlEventArgs) Handles BtnReviewFinishChanges.Click
        Dim pendingTasks As New List(Of ProjectTask)()
        ' GetTasks(Nothing) returns every task. A task counts as pending when the field key is
        ' present, whatever its value.
        For Each task In _mspProvider.GetTasks(Nothing)
            If task.Fields.ContainsKey("FinishChangePendingApproval") Then
                pendingTasks.Add(task)
            End If
        Next

        If pendingTasks.Count = 0 Then
            MessageBox.Show("There are no finish date changes pending approval.", "No Pending Changes", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The dialog is shown modeless and gets the same provider, so approvals are applied
        ' through it after this handler returns.
        Dim dialog As New FinishApprovalDialog(pendingTasks, _mspProvider)
        dialog.Show()
    End Sub

    ''' <summary>
    ''' The create button's label shows whether Project Online migration mode is active. Any
    ''' exception while checking falls back to the standard label.
    ''' </summary>
    Private Sub UpdateCreateProjectButtonLabel()
        Try
            Dim fileManager As New TemplateFileManager()
            If fileManager.IsProjectOnlineMigrationModeActive(False) Then
                CreatePWAProject.Label = "Transfer Project Files"
            Else
                CreatePWAProject.Label = "Create + Save + Refresh Capacity"
            End If
        Catch
            CreatePWAProject.Label = "Create + Save + Refresh Capacity"
        End Try
    End Sub

    ''' <summary>
    ''' Fills three ribbon labels for the active profile. When there is no manager or no profile,
    ''' all three show "(none)". Any exception sets all three to "(error)", so a failed refresh
    ''' never leaves a mix of old and new text.
    ''' </summary>
    Public Sub RefreshProfileSummaryDisplay()
        Try
            Dim manager As ConnectionManager = Globals.ThisAddIn.PlatformConnectionManager
            If manager Is Nothing Then
                ProfileSummaryLabel.Label = "Profile: (none)"
                ProfileIntegratedProviderLabel.Label = "Integrated Provider: (none)"
                ProfileDocumentProviderLabel.Label = "Document Provider: (none)"
                Exit Sub
            End If

            Dim profile As ConnectionProfile = manager.ResolveProfile(GetActiveProjectIdentity())
            If profile Is Nothing Then
                ProfileSummaryLabel.Label = "Profile: (none)"
                ProfileIntegratedProviderLabel.Label = "Integrated Provider: (none)"
                ProfileDocumentProviderLabel.Label = "Document Provider: (none)"
                Exit Sub
            End If

            ' Prefers an enabled provider marked primary and falls back to the first enabled one.
            ' Disabled providers are never shown.
            Dim primaryIntegratedProvider As PlanningProviderConfiguration =
                profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.IsPrimary)
            If primaryIntegratedProvider Is Nothing Then
                primaryIntegratedProvider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled)
            End If

            Dim profileName As String = If(String.IsNullOrWhiteSpace(profile.ProfileName), "(unnamed)", profile.ProfileName)
            ' A provider's display name wins over its type name. A blank name shows the type, for
            ' example "Planner".
            Dim integratedProviderName As String = If(primaryIntegratedProvider Is Nothing,
                                                     "(none)",
                                                     If(String.IsNullOrWhiteSpace(primaryIntegratedProvider.Name),
                                                        primaryIntegratedProvider.ProviderType.ToString(),
                                                        primaryIntegratedProvider.Name))
            Dim documentProviderType As String = If(profile.Repository Is Nothing,
                                                    "(none)",
                                                    profile.Repository.ProviderType.ToString())
            Dim documentProviderLocation As String = If(profile.Repository Is Nothing,
                                                        String.Empty,
                                                        profile.Repository.CanonicalLocation)
            ' The repository location is shown in parentheses. When it is blank, "(not
            ' provisioned)" is shown instead, for example "Local (not provisioned)".
            Dim documentProviderSummary As String = documentProviderType
            If Not String.IsNullOrWhiteSpace(documentProviderLocation) Then
                documentProviderSummary &= $" ({documentProviderLocation})"
            Else
                documentProviderSummary &= " (not provisioned)"
            End If

            Dim integratedAccount As String = String.Empty
            Dim documentAccount As String = String.Empty
            ' The TenantId appears as "Customer" only when the shown provider is Planner. The
            ' account segment applies to any provider type, giving for example "Integrated
            ' Provider: Planner | Customer: T1 | Account: user1".
            If primaryIntegratedProvider IsNot Nothing AndAlso primaryIntegratedProvider.ProviderType = PlanningProviderType.Planner Then
                Dim tenantId As String = manager.GetProviderSetting(profile, PlanningProviderType.Planner, "TenantId")
                If Not String.IsNullOrWhiteSpace(tenantId) Then
                    integratedAccount &= $" | Customer: {tenantId}"
                End If
            End If
            If primaryIntegratedProvider IsNot Nothing Then
                Dim providerUser As String = manager.GetProviderSetting(profile, primaryIntegratedProvider.ProviderType, "UserAccount")
                If Not String.IsNullOrWhiteSpace(providerUser) Then
                    integratedAccount &= $" | Account: {providerUser}"
                End If
            End If
            If profile.Repository IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(profile.Repository.UserAccount) Then
                documentAccount &= $" | Account: {profile.Repository.UserAccount}"
            End If
            ' Session-level migration mode overrides the profile flag. The order is Session, then
            ' Project Online Migration, then Standard.
            Dim modeLabel As String = If(Globals.ThisAddIn IsNot Nothing AndAlso Globals.ThisAddIn.IsSessionProjectOnlineModeActive(False),
                                         "Project Online Migration (Session)",
                                         If(profile.ProjectOnlineMigrationMode, "Project Online Migration", "Standard"))

            ProfileSummaryLabel.Label = "Profile: " & profileName & " | Mode: " & modeLabel
            ProfileIntegratedProviderLabel.Label = "Integrated Provider: " & integratedProviderName & integratedAccount
            ProfileDocumentProviderLabel.Label = "Document Provider: " & documentProviderSummary & documentAccount
        Catch
            ProfileSummaryLabel.Label = "Profile: (error)"
            ProfileIntegratedProviderLabel.Label = "Integrated Provider: (error)"
            ProfileDocumentProviderLabel.Label = "Document Provider: (error)"
        End Try
    End Sub

    ''' <summary>
    ''' Returns the active project's full path, or its name for a project that has no saved path
    ''' yet. It returns an empty string when no project is open or the COM call throws.
    ''' </summary>
    Private Shared Function GetActiveProjectIdentity() As String
        Try
            Dim app = Globals.ThisAddIn.Application
            If app Is Nothing OrElse app.ActiveProject Is Nothing Then Return String.Empty

            Dim activeProject = app.ActiveProject
            If Not String.IsNullOrWhiteSpace(activeProject.FullName) Then Return activeProject.FullName
            Return activeProject.Name
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the UseIncognitoBrowser flag of the profile resolved for the open project. A missing
    ''' manager, a missing profile or any exception gives False, so sign-in opens normally.
    ''' </summary>
    Private Shared Function ShouldUseIncognitoForWebAuth(ByVal providerType As GarbeBex.Core.Connections.PlanningProviderType) As Boolean
        Try
            Dim manager = Globals.ThisAddIn.PlatformConnectionManager
            If manager Is Nothing Then Return False
            Dim profile = manager.ResolveProfile(GetActiveProjectIdentity())
            If profile Is Nothing Then Return False
            Return profile.UseIncognitoBrowser
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A blank URL does nothing. When the private window cannot be started, the URL is opened with
    ''' the default shell handler.
    ''' </summary>
    Private Shared Sub OpenWebAuthUrl(ByVal url As String, ByVal providerType As GarbeBex.Core.Connections.PlanningProviderType)
        If String.IsNullOrWhiteSpace(url) Then Return
        If ShouldUseIncognitoForWebAuth(providerType) Then
            If TryOpenInPrivateBrowser(url) Then Return
        End If
        Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
    End Sub

    Private Shared Function TryOpenInPrivateBrowser(ByVal url As String) As Boolean
        ' Browsers are tried in this fixed order with their private-mode switch, each switch
        ' ending in a space. For Edge the arguments become: --inprivate "url".
        Dim candidates() As (String, String) = {
            ("msedge.exe", "--inprivate "),
            ("chrome.exe", "--incognito "),
            ("firefox.exe", "-private-window ")
        }
        For Each candidate In candidates
            ' Process.Start throws when the shell cannot find the executable, and the empty Catch
            ' moves on to the next browser. The first start that does not throw returns True.
            Try
                Dim psi As New ProcessStartInfo() With {
                    .FileName = candidate.Item1,
                    .Arguments = candidate.Item2 & """" & url & """",
                    .UseShellExecute = True
                }
                Process.Start(psi)
                Return True
            Catch
            End Try
        Next
        ' False means no browser could be started, and the caller then falls back to the default
        ' shell handler.
        Return False
    End Function


End Class
