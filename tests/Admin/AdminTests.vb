Imports GarbeBex.Core.Connections
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Win32
Imports System.Xml.Linq

''' <summary>
''' The IBPM Admin tab, each control clicked on the session ribbon. The role file, the
''' profile and the registry repository directory are put back as they were after each test.
''' </summary>
Public Class AdminTests
    ''' <summary>
    ''' Lower-cased because the saved role file holds identities in lower case, which the first test
    ''' checks by searching for Identity="&lt;user&gt;" in the file text.
    ''' </summary>
    Private Shared ReadOnly CurrentUser As String = Environment.UserName.ToLowerInvariant()

    ''' <summary>Runs body with UserRoles.xml as given (Nothing: no role file), then restores the file and Admin Mode.</summary>
    Private Shared Sub WithRoles(roles As String, body As Action)
        ' RoleFiles swaps the role file in and restores it. The inner Finally also clears the
        ' toggle's checked state and the add-in's admin flag. Every test shares one add-in
        ' instance, so a body that fails part-way would otherwise leave the next test starting in
        ' admin mode.
        RoleFiles.WithRoles(roles, Sub()
                                       Try
                                           body()
                                       Finally
                                           RibbonControls.Find(Of RibbonToggleButton)("AdminToggleButton").Checked = False
                                           AddinSession.AddIn.AdminMode = False
                                       End Try
                                   End Sub)
    End Sub

    ''' <summary>
    ''' Resolves the profile from the active project's name on every call instead of caching it, so
    ''' each check sees what the add-in last stored.
    ''' </summary>
    Private Shared Function ActiveProfile() As ConnectionProfile
        Return AddinSession.AddIn.PlatformConnectionManager.ResolveProfile(AddinSession.App.ActiveProject.Name)
    End Function

    ''' <summary>
    ''' Reads a ribbon label's current caption by control name, for checking what the profile labels
    ''' show after a change.
    ''' </summary>
    Private Shared Function LabelText(name As String) As String
        Return RibbonControls.Find(Of RibbonLabel)(name).Label
    End Function

    <Fact>
    Public Sub AdminMode_FirstUseSetsUpRoles_OnLeadsToPrompts_OffChecksIn()
        ' Passing Nothing starts with no role file, so the first toggle runs first-use setup:
        ' creating the roles, the role editor, then the catalog import and the catalog editor.
        WithRoles(Nothing,
            Sub()
                ' Deleting the catalog first means its existence afterwards can only come from the
                ' import accepted below.
                Dim catalog = Path.Combine(AddinSession.WorkingFolder, "ComponentCatalog.xml")
                File.Delete(catalog)
                ' Each expected prompt is found by a fragment of its text and answered with the
                ' named button. The review of the just-saved roles is declined, and the catalog
                ' editor is opened and cancelled, so the test only checks that both steps are
                ' reached.
                Dialogs.Expect(Dialogs.Press("UserRoles.xml was not found", "Yes"),
                               Dialogs.Press("User Role Management", "Save"),
                               Dialogs.Press("review user roles", "No"),
                               Dialogs.Press("import Component List.xlsx", "Yes"),
                               Dialogs.Press("Component catalog imported", "OK"),
                               Dialogs.Press("manage component catalog", "Yes"),
                               Dialogs.Press("Component Catalog Management", "Cancel"))
                RibbonControls.Click("AdminToggleButton")
                Dialogs.AssertAllAnswered()
                Assert.True(AddinSession.AddIn.AdminMode)
                ' The role file saved by the editor must list the current user as an identity.
                Assert.Contains("Identity=""" & CurrentUser & """", File.ReadAllText(RoleFiles.FilePath))
                Assert.True(File.Exists(catalog))
                ' SetProvider is visible only in admin mode, so this confirms the ribbon was
                ' refreshed after the toggle.
                Assert.True(RibbonControls.Find(Of RibbonButton)("SetProvider").Visible)

                ' Turning admin mode off shows a notice about the missing connection, and the flag
                ' must still end up False.
                Dialogs.Expect(Dialogs.Press("No Project Online connection", "OK"))
                RibbonControls.Click("AdminToggleButton")
                Dialogs.AssertAllAnswered()
                Assert.False(AddinSession.AddIn.AdminMode)
            End Sub)
    End Sub

    <Fact>
    Public Sub UserRoles_SavedWithComments_NoAdminRefused_LosingAdminHidesAdminControls()
        ' The current user starts as the sole admin, so the toggle skips first-use setup and asks
        ' whether to review the roles.
        WithRoles(RoleFiles.Roles({CurrentUser}),
            Sub()
                ' grids(0) holds the admins and grids(1) the quote-import users, as the saved
                ' elements checked below show. Removing the only admin and saving must be refused.
                ' The second Save adds a mixed-case identity with a comment as admin, and adds
                ' that identity and the wildcard * as quote-import users.
                Dim editRoles = Sub(form As Form)
                                    Dim grids = Dialogs.Find(Of DataGridView)(form)
                                    grids(0).Rows.RemoveAt(0)
                                    Dialogs.Click(form, "Save")
                                    grids(0).Rows.Add("Ann", "Team lead")
                                    grids(1).Rows.Add("ann", "")
                                    grids(1).Rows.Add("*", "")
                                    Dialogs.Click(form, "Save")
                                End Sub
                ' The refusal comes between the two Saves and the editor stays open after it,
                ' which is why the second Save inside editRoles is reached.
                Dialogs.Expect(Dialogs.Press("review user roles", "Yes"),
                               Dialogs.Use("User Role Management", editRoles),
                               Dialogs.Press("At least one admin is required", "OK"),
                               Dialogs.Press("User roles saved", "OK"),
                               Dialogs.Press("import Component List.xlsx", "No"),
                               Dialogs.Press("manage component catalog", "No"))
                RibbonControls.Click("AdminToggleButton")
                Dialogs.AssertAllAnswered()

                Dim saved = XDocument.Load(RoleFiles.FilePath).Root
                ' Only the newly added identity remains an admin, stored lower-cased although it
                ' was typed with a capital.
                Assert.Equal({"ann"}, saved.Element("Admins").Elements("User").Select(Function(u) u.@Identity))
                ' OrderBy makes the check independent of the order the editor writes users in.
                Assert.Equal({"*", "ann"}, saved.Element("QuoteImportUsers").Elements("User").Select(Function(u) u.@Identity).OrderBy(Function(i) i))
                ' The comment typed in the admin grid ends up on the quote-import entry with the
                ' same identity, whose own comment cell was left empty.
                Assert.Equal("Team lead", saved.Element("QuoteImportUsers").Elements("User").Single(Function(u) u.@Identity = "ann").@Comment)
                ' The current user removed themselves as admin, so the admin-only controls are
                ' hidden once the roles are saved.
                Assert.False(RibbonControls.Find(Of RibbonButton)("SetProvider").Visible)
                Assert.False(RibbonControls.Find(Of RibbonButton)("ManageLocksButton").Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub NoAdmin_RefusesAdminModeAndAdminControls()
        ' An empty admin list with the current user only in the second list, so each admin control
        ' must refuse.
        WithRoles(RoleFiles.Roles({}, {CurrentUser}),
            Sub()
                ' One refusal per click: the toggle, the lock manager and the integrated-provider
                ' button each show the same message.
                Dialogs.Expect(Dialogs.Press("not assigned as an admin", "OK"),
                               Dialogs.Press("not assigned as an admin", "OK"),
                               Dialogs.Press("not assigned as an admin", "OK"))
                RibbonControls.Click("AdminToggleButton")
                RibbonControls.Click("ManageLocksButton")
                RibbonControls.Click("SetIntegratedProvider")
                Dialogs.AssertAllAnswered()
                Assert.False(AddinSession.AddIn.AdminMode)
                Assert.False(RibbonControls.Find(Of RibbonToggleButton)("AdminToggleButton").Checked)
                ' The refused provider change leaves the primary provider at its default type.
                Assert.Equal(PlanningProviderType.IBPM, ActiveProfile().PlanningProviders.Single(Function(p) p.IsPrimary).ProviderType)
            End Sub)
    End Sub

    <Fact>
    Public Sub ManageLocks_ListsLockStates_ForceUnlockRemovesOnlyStaleLocks()
        ' The stale lock file is created empty and never opened. The held one is only created and
        ' locked further down, while the manager runs.
        Dim locks = Path.Combine(AddinSession.Root, "locks")
        Directory.CreateDirectory(locks)
        Dim stale = Path.Combine(locks, "ProjectListing.xlsx.lock")
        Dim held = Path.Combine(locks, "ResourceCatalog.xlsx.lock")
        File.WriteAllText(stale, "")
        WithRoles(RoleFiles.Roles({CurrentUser}),
            Sub()
                Dim savedDirectory As Object
                ' CreateSubKey opens the key if it already exists. The earlier value is kept so
                ' the Finally below can put it back, or delete it when there was none.
                Using key = Registry.CurrentUser.CreateSubKey(AddinSession.RegistryKeyPath)
                    savedDirectory = key.GetValue("SharedRepositoryDirectory")
                    key.SetValue("SharedRepositoryDirectory", locks)
                End Using
                Try
                    ' The lock manager refuses until admin mode is on.
                    Dialogs.Expect(Dialogs.Press("Enable Admin Mode before managing locks", "OK"))
                    RibbonControls.Click("ManageLocksButton")
                    Assert.Empty(Dialogs.Unexpected)
                    ' The toggle's follow-up prompts are all declined, so admin mode is switched
                    ' on and nothing else happens.
                    Dialogs.Expect(Dialogs.Press("review user roles", "No"),
                                   Dialogs.Press("import Component List.xlsx", "No"),
                                   Dialogs.Press("manage component catalog", "No"))
                    RibbonControls.Click("AdminToggleButton")

                    Dim states As String() = Nothing
                    ' Records each row as file name (cell 1) = state (cell 3) before acting. It
                    ' then ticks the dialog's only check box and selects only rows whose path
                    ' (cell 2) lies in the test's lock folder, so nothing outside it is unlocked.
                    Dim useLocks = Sub(form As Form)
                                       Dim grid = Dialogs.Find(Of DataGridView)(form).Single()
                                       states = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value) & "=" & CStr(r.Cells(3).Value)).ToArray()
                                       Dialogs.Find(Of CheckBox)(form).Single().Checked = True
                                       For Each row As DataGridViewRow In grid.Rows
                                           If CStr(row.Cells(2).Value).StartsWith(locks) Then row.Cells(0).Value = True
                                       Next
                                       Dialogs.Click(form, "Unlock")
                                       Dialogs.Click(form, "Close")
                                   End Sub
                    ' Opening with FileShare.None keeps the second lock file in use during the
                    ' whole manager run, so it must be reported as an active lock and skipped. The
                    ' Using ends before the checks, so the file can be inspected afterwards.
                    Using other As New FileStream(held, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                        ' Of the two selected lock files, one stale file is removed and one active
                        ' lock is skipped.
                        Dialogs.Expect(Dialogs.Use("Repository Lock Manager", useLocks),
                                       Dialogs.Press("Force unlock deletes only stale lock files", "Yes"),
                                       Dialogs.Press("Removed stale locks: 1" & vbCrLf & "Active locks skipped: 1", "OK"))
                        RibbonControls.Click("ManageLocksButton")
                    End Using
                    Dialogs.AssertAllAnswered()
                    ' The first three rows are expected in this order: stale, absent and active.
                    ' The fourth is checked only by name, since its state depends on the session's
                    ' files.
                    Assert.Equal({"ProjectListing.xlsx=Stale candidate", "ProjectRequirements.xlsx=Not present",
                                  "ResourceCatalog.xlsx=Active lock"}, states.Take(3))
                    Assert.StartsWith("CustomSolutions.xml=", states(3))
                    ' Force unlock deletes only the stale file; the held one survives.
                    Assert.False(File.Exists(stale))
                    Assert.True(File.Exists(held))
                Finally
                    Using key = Registry.CurrentUser.CreateSubKey(AddinSession.RegistryKeyPath)
                        ' DeleteValue with False does not throw when the value is missing.
                        If savedDirectory Is Nothing Then key.DeleteValue("SharedRepositoryDirectory", False) Else key.SetValue("SharedRepositoryDirectory", savedDirectory)
                    End Using
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub DocumentProvider_ShowsLocation_StoresNewOne_TransfersDocuments()
        ' The Finally moves everything back from this folder, so later tests find the repository
        ' where they expect it.
        Dim moved = Path.Combine(AddinSession.Root, "repo-moved")
        WithRoles(RoleFiles.Roles({CurrentUser}),
            Sub()
                ' The marker file shows whether repository content is moved rather than copied.
                File.WriteAllText(Path.Combine(AddinSession.Repository, "Note.txt"), "kept")
                Dim shown As String = Nothing
                ' Captures the text box's prefilled value, which must be the current repository
                ' path, then types the new location.
                Dim typeLocation = Sub(form As Form)
                                       Dim box = Dialogs.Find(Of TextBox)(form).First()
                                       shown = box.Text
                                       box.Text = moved
                                       Dialogs.Click(form, "OK")
                                   End Sub
                Try
                    Dialogs.Expect(Dialogs.Use("Enter the new provider URL or folder path", typeLocation),
                                   Dialogs.Press("transfer existing documents", "Yes"),
                                   Dialogs.Press("Documents were moved", "OK"))
                    RibbonControls.Click("SetProvider")
                    Dialogs.AssertAllAnswered()
                    Assert.Equal(AddinSession.Repository, shown)
                    Assert.Equal(moved, ActiveProfile().Repository.CanonicalLocation)
                    Assert.Equal("kept", File.ReadAllText(Path.Combine(moved, "Note.txt")))
                    ' The marker is in the new folder and gone from the old one, so the transfer
                    ' is a move.
                    Assert.False(File.Exists(Path.Combine(AddinSession.Repository, "Note.txt")))
                    Assert.Contains("(" & moved & ")", LabelText("ProfileDocumentProviderLabel"))
                Finally
                    ' The location is reset through the connection manager before files are copied
                    ' back. Each file keeps its path after the moved folder, so moved\Note.txt
                    ' becomes Repository\Note.txt, and subfolders are recreated first.
                    AddinSession.AddIn.PlatformConnectionManager.SetRepositoryLocation(ActiveProfile().ProfileId, AddinSession.Repository)
                    If Directory.Exists(moved) Then
                        For Each f In Directory.GetFiles(moved, "*", SearchOption.AllDirectories)
                            Dim target = AddinSession.Repository & f.Substring(moved.Length)
                            Directory.CreateDirectory(Path.GetDirectoryName(target))
                            File.Copy(f, target, True)
                        Next
                        Directory.Delete(moved, True)
                    End If
                    ' The loop copied the marker back, and it must not stay in the shared
                    ' repository.
                    File.Delete(Path.Combine(AddinSession.Repository, "Note.txt"))
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub IntegratedProvider_ChosenByNameThenNumber_StoredWithAccount_EmptyChoiceChangesNothing()
        WithRoles(RoleFiles.Roles({CurrentUser}),
            Sub()
                ' The profile file is edited directly to add a second planning provider, so the
                ' chooser offers two entries.
                Dim store As New ConnectionProfileStore(AddinSession.AddIn.PlatformConnectionManager.ProfilesFilePath)
                Dim collection = store.Load()
                Dim profileId = ActiveProfile().ProfileId
                collection.TryGetById(profileId).PlanningProviders.Add(New PlanningProviderConfiguration With {.ProviderType = PlanningProviderType.Jira, .Name = "Jira"})
                store.Save(collection)
                ' Re-reads the active profile on each call, so every check sees what the add-in
                ' last saved.
                Dim primary = Function() ActiveProfile().PlanningProviders.Single(Function(p) p.IsPrimary).ProviderType
                Try
                    ' An empty answer must leave the primary provider unchanged and raise no
                    ' further prompt.
                    Dialogs.Expect(Dialogs.TypeText("Set Integrated Provider", ""))
                    RibbonControls.Click("SetIntegratedProvider")
                    Assert.Empty(Dialogs.Unexpected)
                    Assert.Equal(PlanningProviderType.IBPM, primary())

                    ' The chooser lists the added provider as option 2 and accepts its name typed
                    ' in lower case. Accepting the account prompt asks for a login account, which
                    ' the label then shows beside the provider.
                    Dialogs.Expect(Dialogs.TypeText("2 = Jira", "jira"),
                                   Dialogs.Press("update the provider login account", "Yes"),
                                   Dialogs.TypeText("Enter login email/user account for Jira", "pm@example.com"),
                                   Dialogs.Press("Integrated provider updated for the active profile", "OK"))
                    RibbonControls.Click("SetIntegratedProvider")
                    Dialogs.AssertAllAnswered()
                    Assert.Equal(PlanningProviderType.Jira, primary())
                    Assert.Equal("Integrated Provider: Jira | Account: pm@example.com", LabelText("ProfileIntegratedProviderLabel"))

                    ' Typing the number 1 picks the first entry, the default type. Declining the
                    ' account update gives a label with no account part.
                    Dialogs.Expect(Dialogs.TypeText("Current integrated provider: Jira", "1"),
                                   Dialogs.Press("update the provider login account", "No"),
                                   Dialogs.Press("Integrated provider updated for the active profile", "OK"))
                    RibbonControls.Click("SetIntegratedProvider")
                    Assert.Empty(Dialogs.Unexpected)
                    Assert.Equal(PlanningProviderType.IBPM, primary())
                    Assert.Equal("Integrated Provider: IBPM", LabelText("ProfileIntegratedProviderLabel"))
                Finally
                    ' Reloaded because the add-in has saved the profile file since the earlier
                    ' load. Every non-default provider is removed and the remaining one is made
                    ' primary again.
                    collection = store.Load()
                    Dim profile = collection.TryGetById(profileId)
                    profile.PlanningProviders.RemoveAll(Function(p) p.ProviderType <> PlanningProviderType.IBPM)
                    profile.PlanningProviders.Single().IsPrimary = True
                    store.Save(collection)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub Debug_TogglesFlag_Version_ShowsVersionSubscriptionAndEula()
        ' Needs only a started session, not a role file.
        AddinSession.Ensure()
        ' Turning debug on shows a notice and turning it off shows none, so one prompt is expected
        ' for both clicks.
        Dialogs.Expect(Dialogs.Press("System is in Debug Mode", "OK"))
        RibbonControls.Click("DebugToggleButton")
        Assert.True(AddinSession.AddIn.Gdebug)
        RibbonControls.Click("DebugToggleButton")
        Assert.False(AddinSession.AddIn.Gdebug)

        Dialogs.Expect(Dialogs.Press("You are using IBPM", "OK"))
        RibbonControls.Click("VersionButton")
        Assert.Empty(Dialogs.Unexpected)
        ' The text of the one prompt shown, checked for the version, the subscription state and
        ' the licence path.
        Dim shown = Dialogs.Seen.Single()
        Assert.Contains("Version: 1.0.0.0", shown) ' ApplicationVersion in GarbeBex.vbproj
        Assert.Contains("Active Subscription:  False", shown)
        ' The licence text is expected in a Resources folder next to the test binaries.
        Assert.Contains("EULA: " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "EULA.txt"), shown)
    End Sub
End Class
