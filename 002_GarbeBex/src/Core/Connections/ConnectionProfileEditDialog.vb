' Builds a fixed-layout modal dialog that creates or edits a connection profile: the constructor
' stacks labelled controls in one column, wires the events and then fills everything from the
' profile through LoadFromProfile. Ticking planning providers rebuilds the primary-provider list
' and enables only the matching account fields, while the repository type decides whether the path
' is typed or picked with a folder browser. On OK the input is validated and, if it passes,
' written back into EditedProfile, whose planning provider list is replaced by fresh entries from
' BuildPlanningProviders. The local working directory and CustomSolutions.xml path always come
' from the folder given to the constructor, never from user input.
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms

Namespace Core.Connections
    Public Class ConnectionProfileEditDialog

        ''' <summary>
        ''' Keys into a provider's Settings dictionary: LoadFromProfile reads and
        ''' BuildPlanningProviders writes under these same names, so changing one breaks
        ''' round-tripping of saved profiles. The UserAccount key is shared by the Planner, Jira and
        ''' Azure DevOps entries.
        ''' </summary>
        Private Const PlannerTenantSettingName As String = "TenantId"
        Private Const PlannerGroupSettingName As String = "GroupId"
        Private Const UserAccountSettingName As String = "UserAccount"

        ''' <summary>
        ''' Folder supplied by the caller; it is shown read-only and copied into the repository's
        ''' LocalWorkingDirectory and LocalCustomSolutionsPath on OK.
        ''' </summary>
        Private ReadOnly _workingFolder As String

        ''' <summary>
        ''' Profile the dialog edits; the caller reads it back after the dialog returns OK.
        ''' </summary>
        Public Property EditedProfile As ConnectionProfile

        Public Sub New(workingFolder As String, profile As ConnectionProfile)
            _workingFolder = workingFolder
            ' A null profile becomes a new one so LoadFromProfile always has an object to read. A
            ' non-null profile is kept as the same reference, and OnOkClicked writes into that
            ' object.
            EditedProfile = If(profile, New ConnectionProfile())
            Text = "Connection Profile"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False
            MinimizeBox = False
            Width = 640
            Height = 840

            ' Running top coordinate: text and combo rows advance 56, checkbox rows 36 and the
            ' primary combo 64, which puts the OK and Cancel buttons at y = 768 inside the
            ' 840-pixel height. Adding a row needs a matching increase in Height.
            Dim y = 16
            _txtProfileName = AddTextField("Profile Name", y)
            y += 56
            _cmbRepository = AddComboField("Repository Provider", y)
            ' Binding to the enum values makes SelectedItem a boxed RepositoryProviderType, which
            ' RepositorySelectionChanged and OnOkClicked cast back with CType.
            _cmbRepository.DataSource = System.Enum.GetValues(GetType(RepositoryProviderType))
            y += 56
            _txtCanonical = AddTextField("Absolute Path", y)
            ' Narrowed from 320 so the Browse button at x 520 fits beside it (280 + 230 = 510).
            _txtCanonical.Width = 230
            _btnBrowseCanonical = New Button() With {.Text = "Browse...", .Left = 520, .Top = y - 4, .Width = 80}
            Controls.Add(_btnBrowseCanonical)
            y += 56
            _txtRepositoryUserAccount = AddTextField("Repository Login Email / User Account (optional)", y)
            y += 56
            _txtLocalWorking = AddTextField("Local Working Directory", y)
            ' Read-only because the value always comes from _workingFolder and is rebuilt on OK.
            _txtLocalWorking.ReadOnly = True
            y += 56
            _txtLocalCustomSolutions = AddTextField("Local CustomSolutions.xml Path", y)
            _txtLocalCustomSolutions.ReadOnly = True
            y += 56
            _chkPlanner = AddCheckField("Planner", 24, y)
            _chkJira = AddCheckField("Jira", 140, y)
            _chkAzureDevOps = AddCheckField("Azure DevOps", 240, y)
            _chkIBPM = AddCheckField("IBPM", 380, y)
            y += 36
            _cmbPrimaryProvider = AddComboField("Primary Planning Provider", y)
            y += 64
            _chkUseIncognito = AddCheckField("Use incognito/private browser mode for web auth (shadow account)", 24, y)
            y += 36
            _txtPlannerTenant = AddTextField("Planner Tenant ID / Domain (organization)", y)
            y += 56
            _txtPlannerUserAccount = AddTextField("Planner Login Email / User Account (optional)", y)
            y += 56
            _txtPlannerGroup = AddTextField("Planner Group ID (optional)", y)
            y += 56
            _txtJiraUserAccount = AddTextField("Jira Login Email / User Account (optional)", y)
            y += 56
            _txtAzureDevOpsUserAccount = AddTextField("Azure DevOps Login Email / User Account (optional)", y)
            y += 56

            ' Because the button carries DialogResult.OK, the form closes after OnOkClicked unless
            ' that handler resets DialogResult to None, which is how failed validation keeps the
            ' dialog open.
            _btnOk = New Button() With {.Text = "OK", .Left = 430, .Top = y, .Width = 80, .DialogResult = DialogResult.OK}
            _btnCancel = New Button() With {.Text = "Cancel", .Left = 520, .Top = y, .Width = 80, .DialogResult = DialogResult.Cancel}
            Controls.Add(_btnOk)
            Controls.Add(_btnCancel)

            ' Handlers are attached before LoadFromProfile, so setting the checkboxes there
            ' already fires PlanningSelectionChanged. It recomputes from all four boxes, so
            ' repeated calls give the same result.
            AddHandler _chkPlanner.CheckedChanged, AddressOf PlanningSelectionChanged
            AddHandler _chkJira.CheckedChanged, AddressOf PlanningSelectionChanged
            AddHandler _chkAzureDevOps.CheckedChanged, AddressOf PlanningSelectionChanged
            AddHandler _chkIBPM.CheckedChanged, AddressOf PlanningSelectionChanged
            ' The repository combo was bound before this handler existed, so binding raised no
            ' event here; LoadFromProfile calls the handler directly to set the initial state.
            AddHandler _cmbRepository.SelectedIndexChanged, AddressOf RepositorySelectionChanged
            AddHandler _btnBrowseCanonical.Click, AddressOf OnBrowseCanonicalClicked
            AddHandler _btnOk.Click, AddressOf OnOkClicked

            AcceptButton = _btnOk
            CancelButton = _btnCancel

            LoadFromProfile(EditedProfile)
        End Sub

        ''' <summary>
        ''' Label at x 16, 260 wide; control at x 280, 320 wide (right edge 600), set 2 pixels
        ''' higher so its text lines up with the label.
        ''' </summary>
        Private Function AddTextField(label As String, y As Integer) As TextBox
            Dim lbl = New Label() With {.Text = label, .Left = 16, .Top = y, .Width = 260}
            Dim txt = New TextBox() With {.Left = 280, .Top = y - 2, .Width = 320}
            Controls.Add(lbl)
            Controls.Add(txt)
            Return txt
        End Function

        Private Function AddComboField(label As String, y As Integer) As ComboBox
            Dim lbl = New Label() With {.Text = label, .Left = 16, .Top = y, .Width = 260}
            ' DropDownList allows only bound items, so SelectedItem is either one of the bound
            ' enum values or Nothing.
            Dim combo = New ComboBox() With {.Left = 280, .Top = y - 2, .Width = 320, .DropDownStyle = ComboBoxStyle.DropDownList}
            Controls.Add(lbl)
            Controls.Add(combo)
            Return combo
        End Function

        Private Function AddCheckField(text As String, x As Integer, y As Integer) As CheckBox
            Dim chk = New CheckBox() With {.Text = text, .Left = x, .Top = y, .AutoSize = True}
            Controls.Add(chk)
            Return chk
        End Function

        Private Sub LoadFromProfile(profile As ConnectionProfile)
            ' Normalize runs before any value is read, so the controls show the profile as it
            ' stands after that call.
            profile.Normalize()
            _txtProfileName.Text = profile.ProfileName
            _cmbRepository.SelectedItem = profile.Repository.ProviderType
            _txtCanonical.Text = profile.Repository.CanonicalLocation
            _txtRepositoryUserAccount.Text = profile.Repository.UserAccount
            _txtLocalWorking.Text = _workingFolder
            _txtLocalCustomSolutions.Text = Path.Combine(_workingFolder, "CustomSolutions.xml")
            ' A box is ticked only for an enabled entry of that type. A disabled entry leaves its
            ' box clear, and BuildPlanningProviders later emits only ticked types.
            _chkPlanner.Checked = profile.PlanningProviders.Any(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.Planner)
            _chkJira.Checked = profile.PlanningProviders.Any(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.Jira)
            _chkAzureDevOps.Checked = profile.PlanningProviders.Any(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.AzureDevOps)
            _chkIBPM.Checked = profile.PlanningProviders.Any(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.IBPM)
            _chkUseIncognito.Checked = profile.UseIncognitoBrowser
            ' Settings come from the first enabled Planner entry only; a missing key leaves its
            ' textbox empty.
            Dim planner = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.Planner)
            If planner IsNot Nothing AndAlso planner.Settings IsNot Nothing Then
                Dim tenant As String = Nothing
                If planner.Settings.TryGetValue(PlannerTenantSettingName, tenant) Then
                    _txtPlannerTenant.Text = tenant
                End If
                Dim groupId As String = Nothing
                If planner.Settings.TryGetValue(PlannerGroupSettingName, groupId) Then
                    _txtPlannerGroup.Text = groupId
                End If
                Dim plannerUser As String = Nothing
                If planner.Settings.TryGetValue(UserAccountSettingName, plannerUser) Then
                    _txtPlannerUserAccount.Text = plannerUser
                End If
            End If
            Dim jira = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.Jira)
            If jira IsNot Nothing AndAlso jira.Settings IsNot Nothing Then
                Dim userAccount As String = Nothing
                If jira.Settings.TryGetValue(UserAccountSettingName, userAccount) Then
                    _txtJiraUserAccount.Text = userAccount
                End If
            End If
            Dim azure = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.ProviderType = PlanningProviderType.AzureDevOps)
            If azure IsNot Nothing AndAlso azure.Settings IsNot Nothing Then
                Dim userAccount As String = Nothing
                If azure.Settings.TryGetValue(UserAccountSettingName, userAccount) Then
                    _txtAzureDevOpsUserAccount.Text = userAccount
                End If
            End If
            ' Called directly because unchanged checkboxes raise no event; with every box clear,
            ' the primary list and account fields would otherwise keep their initial state. It
            ' must run before the primary is selected below, because it rebinds that combo.
            PlanningSelectionChanged(Me, EventArgs.Empty)
            ' The primary's type is always in the rebuilt list, since an enabled entry ticks its
            ' box; with no enabled primary, the combo keeps whatever item the binding selected.
            Dim primary = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.IsPrimary)
            If primary IsNot Nothing Then
                _cmbPrimaryProvider.SelectedItem = primary.ProviderType
            End If
            RepositorySelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' FileSystem makes the path textbox read-only and enables Browse, so the location must
        ''' come from the folder picker; any other provider takes typed text with Browse disabled.
        ''' No selection counts as not FileSystem.
        ''' </summary>
        Private Sub RepositorySelectionChanged(sender As Object, e As EventArgs)
            Dim isFileSystem = False
            If _cmbRepository.SelectedItem IsNot Nothing Then
                Dim selection = CType(_cmbRepository.SelectedItem, RepositoryProviderType)
                isFileSystem = selection = RepositoryProviderType.FileSystem
            End If
            _btnBrowseCanonical.Enabled = isFileSystem
            _txtCanonical.ReadOnly = isFileSystem
        End Sub

        Private Sub OnBrowseCanonicalClicked(sender As Object, e As EventArgs)
            Using dialog = New FolderBrowserDialog()
                dialog.Description = "Select the repository folder"
                ' Opens the picker at the current path when one is entered; a blank path keeps the
                ' picker's default.
                If Not String.IsNullOrWhiteSpace(_txtCanonical.Text) Then
                    dialog.SelectedPath = _txtCanonical.Text
                End If
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    _txtCanonical.Text = dialog.SelectedPath
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds the primary list from scratch in the fixed order Planner, Jira, Azure DevOps,
        ''' IBPM, so the earlier primary choice is not carried over. For example, with Planner and
        ''' Jira ticked and Jira primary, ticking IBPM rebinds to [Planner, Jira, IBPM] and the
        ''' primary must be picked again.
        ''' </summary>
        Private Sub PlanningSelectionChanged(sender As Object, e As EventArgs)
            Dim selected = New List(Of PlanningProviderType)()
            If _chkPlanner.Checked Then selected.Add(PlanningProviderType.Planner)
            If _chkJira.Checked Then selected.Add(PlanningProviderType.Jira)
            If _chkAzureDevOps.Checked Then selected.Add(PlanningProviderType.AzureDevOps)
            If _chkIBPM.Checked Then selected.Add(PlanningProviderType.IBPM)
            ' Cleared first so the combo drops its old items before the new list is bound.
            _cmbPrimaryProvider.DataSource = Nothing
            _cmbPrimaryProvider.DataSource = selected
            ' IBPM has no account fields, so only the Planner, Jira and Azure DevOps fields follow
            ' their boxes.
            SetPlannerFieldsEnabled(_chkPlanner.Checked)
            _txtJiraUserAccount.Enabled = _chkJira.Checked
            _txtAzureDevOpsUserAccount.Enabled = _chkAzureDevOps.Checked
        End Sub

        Private Sub SetPlannerFieldsEnabled(isPlannerEnabled As Boolean)
            _txtPlannerTenant.Enabled = isPlannerEnabled
            _txtPlannerUserAccount.Enabled = isPlannerEnabled
            _txtPlannerGroup.Enabled = isPlannerEnabled
        End Sub

        ''' <summary>
        ''' Checks run in order and stop at the first failure; each failure sets DialogResult to
        ''' None so the OK button does not close the form. Nothing is written to the profile until
        ''' all checks pass.
        ''' </summary>
        Private Sub OnOkClicked(sender As Object, e As EventArgs)
            If String.IsNullOrWhiteSpace(_txtProfileName.Text) Then
                MessageBox.Show("Profile name is required.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DialogResult = DialogResult.None
                Return
            End If
            ' An empty primary list means no provider box is ticked, because
            ' PlanningSelectionChanged builds that list from the boxes.
            If _cmbPrimaryProvider.Items.Count = 0 Then
                MessageBox.Show("Select at least one planning provider.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DialogResult = DialogResult.None
                Return
            End If
            If _cmbPrimaryProvider.SelectedItem Is Nothing Then
                MessageBox.Show("Select a primary planning provider.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DialogResult = DialogResult.None
                Return
            End If
            ' The tenant is the only required Planner setting; the group and user account may stay
            ' blank.
            If _chkPlanner.Checked AndAlso String.IsNullOrWhiteSpace(_txtPlannerTenant.Text) Then
                MessageBox.Show("Planner tenant is required when Planner is enabled.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DialogResult = DialogResult.None
                Return
            End If
            ' The fallback applies only if EditedProfile was set to Nothing after construction.
            Dim profile = If(EditedProfile, New ConnectionProfile())
            profile.ProfileName = _txtProfileName.Text.Trim()
            profile.Repository.ProviderType = CType(_cmbRepository.SelectedItem, RepositoryProviderType)
            profile.Repository.CanonicalLocation = _txtCanonical.Text.Trim()
            profile.Repository.UserAccount = _txtRepositoryUserAccount.Text.Trim()
            profile.Repository.LocalWorkingDirectory = _workingFolder
            profile.Repository.LocalCustomSolutionsPath = Path.Combine(_workingFolder, "CustomSolutions.xml")
            profile.UseIncognitoBrowser = _chkUseIncognito.Checked
            Dim primaryType = CType(_cmbPrimaryProvider.SelectedItem, PlanningProviderType)
            ' The whole list is replaced with new entries, so disabled entries and any settings
            ' keys this form does not edit are not kept.
            profile.PlanningProviders = BuildPlanningProviders(primaryType)
            ' Normalize runs again after the edits, matching the state LoadFromProfile reads from.
            profile.Normalize()
            EditedProfile = profile
        End Sub

        ''' <summary>
        ''' Emits one enabled entry per ticked box, in the same order as the primary list. Optional
        ''' values are stored trimmed and only when not blank, so an empty field leaves its key out
        ''' rather than storing an empty string.
        ''' </summary>
        Private Function BuildPlanningProviders(primaryType As PlanningProviderType) As List(Of PlanningProviderConfiguration)
            Dim result = New List(Of PlanningProviderConfiguration)()
            If _chkPlanner.Checked Then
                Dim plannerConfig = New PlanningProviderConfiguration() With {
                    .ProviderType = PlanningProviderType.Planner,
                    .Name = "Planner",
                    .IsEnabled = True
                }
                ' Stored without a blank check because OnOkClicked has already required a tenant
                ' whenever Planner is ticked.
                plannerConfig.Settings(PlannerTenantSettingName) = _txtPlannerTenant.Text.Trim()
                If Not String.IsNullOrWhiteSpace(_txtPlannerUserAccount.Text) Then
                    plannerConfig.Settings(UserAccountSettingName) = _txtPlannerUserAccount.Text.Trim()
                End If
                If Not String.IsNullOrWhiteSpace(_txtPlannerGroup.Text) Then
                    plannerConfig.Settings(PlannerGroupSettingName) = _txtPlannerGroup.Text.Trim()
                End If
                result.Add(plannerConfig)
            End If
            If _chkJira.Checked Then
                Dim jiraConfig = New PlanningProviderConfiguration() With {
                    .ProviderType = PlanningProviderType.Jira,
                    .Name = "Jira",
                    .IsEnabled = True
                }
                If Not String.IsNullOrWhiteSpace(_txtJiraUserAccount.Text) Then
                    jiraConfig.Settings(UserAccountSettingName) = _txtJiraUserAccount.Text.Trim()
                End If
                result.Add(jiraConfig)
            End If
            If _chkAzureDevOps.Checked Then
                Dim azureConfig = New PlanningProviderConfiguration() With {
                    .ProviderType = PlanningProviderType.AzureDevOps,
                    .Name = "Azure DevOps",
                    .IsEnabled = True
                }
                If Not String.IsNullOrWhiteSpace(_txtAzureDevOpsUserAccount.Text) Then
                    azureConfig.Settings(UserAccountSettingName) = _txtAzureDevOpsUserAccount.Text.Trim()
                End If
                result.Add(azureConfig)
            End If
            If _chkIBPM.Checked Then
                result.Add(New PlanningProviderConfiguration() With {
                    .ProviderType = PlanningProviderType.IBPM,
                    .Name = "IBPM",
                    .IsEnabled = True
                })
            End If
            ' Each type appears once in result and primaryType came from the ticked types, so
            ' exactly one entry becomes primary. For example, with Planner and IBPM ticked and
            ' IBPM primary, the result is Planner (IsPrimary False) and IBPM (IsPrimary True).
            For Each config In result
                config.IsPrimary = config.ProviderType = primaryType
            Next
            Return result
        End Function
    End Class
End Namespace
