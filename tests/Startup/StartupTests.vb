Imports System.Reflection
Imports System.Threading
Imports GarbeBex.Core.Connections
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Win32

''' <summary>
''' Start-up as the host runs it, the host window, and the branches start-up rests on: a first
''' run without a working folder, cancelled profile dialogs, several profiles and an unmapped project's mode.
''' The branches run the add-in's own start-up code on a second ThisAddIn (its 4-argument constructor, then the
''' profile resolution that Startup ends with) against temporary working folders; Startup itself runs once.
''' </summary>
Public Class StartupTests
    ''' <summary>
    ''' These are the registry-backed start-up settings shared by all tests. Tests that change
    ''' LastProfileId or AlwaysPromptForProfile put them back in Finally.
    ''' </summary>
    Private Shared ReadOnly Settings As New RegistryProfileStartupSettings(AddinSession.RegistryKeyPath)

    <Fact>
    Public Sub Start_WorkingFolderEulaGateProjectAndProfile()
        ' Ensure runs the add-in's Startup once for the session. This test only checks what that
        ' run left behind, through the prompts it recorded and its registry, files and project.
        AddinSession.Ensure()
        ' 1: the working folder kept in the registry; the default files copied into it.
        Assert.Equal(AddinSession.WorkingFolder, AddinSession.AddIn.WorkingFolder)
        For Each name In {"CustomSolutions.xml", "Component List.xlsx"}
            Assert.Contains(AddinSession.StartupPrompts, Function(p) p.Contains("Copying default resource file: " & name))
            Assert.True(File.Exists(Path.Combine(AddinSession.WorkingFolder, name)))
        Next
        ' 2: the EULA accepted and recorded; renewal declined, so the gate stays closed and no end date is written.
        Assert.Contains(AddinSession.StartupPrompts, Function(p) p.Contains("Do you want to renew the subscription?"))
        ' Declining the renewal means no "ED" value is written. The EULA flag and a non-empty hash
        ' are still stored.
        Using key = Registry.CurrentUser.OpenSubKey(AddinSession.RegistryKeyPath)
            Assert.True(CBool(key.GetValue("EULA_Accepted")))
            Assert.NotEqual("", CStr(key.GetValue("LastAcceptedEulaHash")))
            Assert.Null(key.GetValue("ED"))
        End Using
        ' Both the field and the method are expected to report the subscription as inactive.
        Assert.False(AddinSession.AddIn.subscriptionActive)
        Assert.False(AddinSession.AddIn.IsSubscriptionActive())
        ' 3: automatic leveling off.
        Assert.False(AddinSession.App.AutoLevel)
        ' 4: the new profile in profiles.json, mapped to the start project, remembered, and stored on the project.
        Dim store = New ConnectionProfileStore(AddinSession.AddIn.PlatformConnectionManager.ProfilesFilePath).Load()
        ' Single fails if no profile, or more than one, is named "Test profile".
        Dim profile = store.Profiles.Single(Function(p) p.ProfileName = "Test profile")
        ' The mapping for the start project is keyed by its name "Project1". The later tests key
        ' by the project's full path.
        Assert.Equal(profile.ProfileId, store.TryGetMappedProfileId("Project1"))
        Assert.Equal(profile.ProfileId, Settings.LastProfileId)
        Dim pj = AddinSession.App.Projects(1)
        ' Late binding through CObj reaches the project's document properties, which hold the
        ' profile ID and the provider mode.
        Assert.Equal(profile.ProfileId, CObj(pj).Properties("IBPMProfileId"))
        Assert.Equal("Standard", CObj(pj).Properties("IBPMProviderMode"))
        ' The profile ID must also be in the saved file, so it was written to disk and is not only
        ' held in memory.
        Assert.Contains(profile.ProfileId, File.ReadAllText(pj.FullName))
    End Sub

    <Fact>
    Public Sub HostWindow_LoadRefreshesRibbonAndLabels_GatedClickShowsSubscriptionMessage()
        Dim pj = TestProjects.NewProject("Task A")
        ' The migration mode stored on the project is what the label below is expected to show as
        ' "(Session)". The link points at a local address.
        CObj(pj).Properties("JiraRoadmapLink") = "http://127.0.0.1:9/jira"
        CObj(pj).Properties("IBPMProviderMode") = "ProjectOnlineMigration"
        pj.SaveAs(Path.Combine(AddinSession.Root, "load-" & Guid.NewGuid().ToString("N") & ".mpp"))
        Dim context = SynchronizationContext.Current
        ' A Windows Forms context is installed so that work posted back during the window's Load
        ' runs when the test pumps messages. The old context is restored in Finally.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim window As New ProjectHost.HostWindow(AddinSession.App, AddinSession.Ribbon)
        Try
            RoleFiles.WithRoles(Nothing, Sub()
                                             ' 5: showing the window raises Load; its refreshes end with the admin-only controls.
                                             Dim loaded = False
                                             ' The flag is set when the admin-only button's layout
                                             ' changes, which marks the end of Load's refreshes,
                                             ' and the pump below waits up to 30 seconds for it.
                                             AddHandler RibbonControls.Find(Of RibbonButton)("ManageLocksButton").LayoutChanged, Sub() loaded = True
                                             ' No roles file exists for this run, and answering No
                                             ' is expected to leave the admin-only controls
                                             ' hidden.
                                             Dialogs.Expect(Dialogs.Press("UserRoles.xml was not found", "No"))
                                             window.Show()
                                             Assert.True(Dialogs.PumpUntil(Function() loaded, TimeSpan.FromSeconds(30)))
                                             Assert.Empty(Dialogs.Unexpected)
                                             For Each name In {"ManageLocksButton", "SetProvider", "SetIntegratedProvider", "ImportComponentListButton", "ImportCustomSolutionsButton"}
                                                 Assert.False(RibbonControls.Find(Of RibbonButton)(name).Visible)
                                             Next
                                             Assert.False(RibbonControls.Find(Of RibbonButton)("ImportMarginButton").Enabled)
                                             ' In the migration mode, this button's label changes
                                             ' to "Transfer Project Files".
                                             Assert.Equal("Transfer Project Files", RibbonControls.Find(Of RibbonButton)("CreatePWAProject").Label)
                                             ' 41: profile, mode (the project's own), provider and repository.
                                             Assert.Equal("Profile: Test profile | Mode: Project Online Migration (Session)", RibbonControls.Find(Of RibbonLabel)("ProfileSummaryLabel").Label)
                                             Assert.Equal("Integrated Provider: IBPM", RibbonControls.Find(Of RibbonLabel)("ProfileIntegratedProviderLabel").Label)
                                             Assert.Equal("Document Provider: FileSystem (" & AddinSession.Repository & ")", RibbonControls.Find(Of RibbonLabel)("ProfileDocumentProviderLabel").Label)

                                             Dim tabs = Dialogs.Find(Of TabControl)(window).Single()

                                             ' A click on a shown button raises the control's Click: a gated one shows the code's own message.
                                             tabs.SelectedIndex = 0
                                             ' Pumps messages so the selected tab's buttons exist
                                             ' before the search below.
                                             Application.DoEvents()
                                             Dialogs.Expect(Dialogs.Press("Subscription Required", "OK"))
                                             Dialogs.Find(Of Button)(tabs.SelectedTab).Single(Function(b) b.Text = "Add Requirement").PerformClick()
                                             ' The subscription was declined at start-up, so the
                                             ' gated button shows exactly one message, and it must
                                             ' be this text.
                                             Assert.Contains("Your subscription is not active. Please activate your subscription to use this feature.", Dialogs.Seen.Single())
                                         End Sub)
        Finally
            window.Hide()
            SynchronizationContext.SetSynchronizationContext(context)
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
            ' Refreshes the labels after the project is closed, so later tests do not see this
            ' project's summary.
            AddinSession.Ribbon.RefreshProfileSummaryDisplay()
        End Try
    End Sub

    ''' <summary>
    ''' With the WorkingFolder registry value removed, the add-in's constructor asks for a folder
    ''' itself. Each file prompt is answered No, yet the test still expects both files in the chosen
    ''' folder, with CustomSolutions.xml matching the embedded resource text.
    ''' </summary>
    <Fact>
    Public Sub FirstRun_WithoutWorkingFolder_AsksForIt_CancelStops()
        AddinSession.Ensure()
        Dim chosen = NewFolder("first-run")
        Try
            SetWorkingFolderValue(Nothing)
            Dialogs.Expect(Dialogs.Use("Select the working folder for the add-in", Sub(f) PickFolder(f, chosen)),
                           Dialogs.Press("CustomSolutions.xml", "No"),
                           Dialogs.Press("Component List.xlsx", "No"))
            Dim addIn = NewAddIn()
            Assert.Empty(Dialogs.Unexpected)
            Assert.Equal(chosen, addIn.WorkingFolder)
            Assert.Equal(chosen, WorkingFolderValue())
            Using resource = GetType(GarbeBex.ThisAddIn).Assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xml"),
                  reader As New StreamReader(resource)
                Assert.Equal(reader.ReadToEnd(), File.ReadAllText(Path.Combine(chosen, "CustomSolutions.xml")))
            End Using
            Assert.True(File.Exists(Path.Combine(chosen, "Component List.xlsx")))

            SetWorkingFolderValue(Nothing)
            ' Cancelling the folder dialog makes the constructor throw and leaves the registry
            ' value absent.
            Dialogs.Expect(Dialogs.Press("Select the working folder for the add-in", "Cancel"))
            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() NewAddIn())
            Assert.Equal("Working folder must be selected to continue.", ex.Message)
            Assert.Null(WorkingFolderValue())
        Finally
            ' Restores the session's folder so that later add-ins created in this run find it.
            SetWorkingFolderValue(AddinSession.WorkingFolder)
        End Try
    End Sub

    <Fact>
    Public Sub CancelledProfileDialogs_StopStartup_StoreNothing()
        AddinSession.Ensure()
        ' No profile yet: the new-profile dialog is cancelled.
        Dim empty = NewFolder("no-profile")
        ' With no profiles at all, cancelling the new-profile dialog must surface as
        ' InvalidOperationException wrapping the cancellation, with nothing saved.
        Dialogs.Expect(Dialogs.Press("Connection Profile", "Cancel"))
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() ResolveProfile(empty))
        Assert.Equal("A connection profile is required to continue.", ex.Message)
        Assert.IsType(Of OperationCanceledException)(ex.InnerException)
        Assert.Empty(New ConnectionManager(empty).GetAllProfiles())

        ' A profile, but the unmapped project's mode question is cancelled: nothing is mapped or stored on it.
        Dim one = NewFolder("one-profile")
        Dim pj = ProjectWithProfiles(one, "Only")
        Try
            Dialogs.Expect(Dialogs.Press("Project Mode Selection", "Cancel"))
            Assert.Throws(Of InvalidOperationException)(Sub() ResolveProfile(one))
            Assert.Empty(Dialogs.Unexpected)
            Assert.Null(New ConnectionProfileStore(New ConnectionManager(one).ProfilesFilePath).Load().TryGetMappedProfileId(pj.FullName))
            ' Saved staying True shows that no property was written to the project after the mode
            ' question was cancelled.
            Assert.True(pj.Saved)
        Finally
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        End Try
    End Sub

    <Fact>
    Public Sub SeveralProfiles_SelectedAndModeChosen_StoredInProfilesAndOnProject()
        AddinSession.Ensure()
        Dim folder = NewFolder("two-profiles")
        Dim pj = ProjectWithProfiles(folder, "First", "Second")
        Dim file = pj.FullName
        Dim lastProfileId = Settings.LastProfileId
        ' Forces the selection dialog even though a last profile is remembered. The dialog's
        ' single check box is unchecked in ChooseProfile, which the test then expects to switch
        ' this setting off.
        Settings.AlwaysPromptForProfile = True
        Try
            Dialogs.Expect(Dialogs.Use("Select Connection Profile", Sub(f) ChooseProfile(f, "Second")),
                           Dialogs.Press("This project is not mapped to a connection profile yet", "Yes"))
            ResolveProfile(folder)
            Assert.Empty(Dialogs.Unexpected)
            Dim store = New ConnectionProfileStore(New ConnectionManager(folder).ProfilesFilePath).Load()
            Dim second = store.Profiles.Single(Function(p) p.ProfileName = "Second")
            Assert.Equal(second.ProfileId, store.TryGetMappedProfileId(file))
            Assert.Equal(second.ProfileId, store.SelectedProfileId)
            Assert.True(second.ProjectOnlineMigrationMode)
            Assert.False(store.Profiles.Single(Function(p) p.ProfileName = "First").ProjectOnlineMigrationMode)
            Assert.Equal(second.ProfileId, Settings.LastProfileId)
            Assert.False(Settings.AlwaysPromptForProfile)

            ' Stored on the project and saved in its file.
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
            ' Reopening from disk proves the mode and profile ID were saved into the file, not
            ' only set on the open project.
            AddinSession.App.FileOpen(file)
            Assert.Equal("ProjectOnlineMigration", CObj(AddinSession.App.ActiveProject).Properties("IBPMProviderMode"))
            Assert.Equal(second.ProfileId, CObj(AddinSession.App.ActiveProject).Properties("IBPMProfileId"))
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        Finally
            Settings.AlwaysPromptForProfile = False
            Settings.LastProfileId = lastProfileId
        End Try
    End Sub

    ''' <summary>
    ''' No dialogs are expected, so any prompt ends up in Unexpected. The project carries its
    ''' profile ID and mode, and resolution must map it to that profile without asking.
    ''' </summary>
    <Fact>
    Public Sub UnmappedProject_TakesTheProfileItCarries()
        AddinSession.Ensure()
        Dim folder = NewFolder("project-profile")
        Dim pj = ProjectWithProfiles(folder, "First", "Second")
        Dim store As New ConnectionProfileStore(New ConnectionManager(folder).ProfilesFilePath)
        Dim second = store.Load().Profiles.Single(Function(p) p.ProfileName = "Second")
        CObj(pj).Properties("IBPMProfileId") = second.ProfileId
        CObj(pj).Properties("IBPMProviderMode") = "Standard"
        Dim lastProfileId = Settings.LastProfileId
        Try
            ResolveProfile(folder)
            Assert.Empty(Dialogs.Unexpected)
            Assert.Equal(second.ProfileId, store.Load().TryGetMappedProfileId(pj.FullName))
        Finally
            Settings.LastProfileId = lastProfileId
            AddinSession.App.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)
        End Try
    End Sub

    <Fact>
    Public Sub ProfilesFileHeldByAnotherWriter_IsNotReadAsNoProfiles()
        Dim file = New ConnectionManager(NewFolder("held-profiles")).ProfilesFilePath
        Dim profiles As New ConnectionProfileCollection()
        profiles.Upsert(New ConnectionProfile With {.ProfileName = "Only"})
        Call New ConnectionProfileStore(file).Save(profiles)
        ' FileShare.None locks the file, and loading it must throw an IOException, not return an
        ' empty collection.
        Using held As New FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.ThrowsAny(Of IOException)(Function() New ConnectionProfileStore(file).Load())
        End Using
    End Sub

    Private Shared Function NewFolder(name As String) As String
        ' A GUID suffix gives each test its own folder, so profiles.json and Plan.mpp are never
        ' shared between tests.
        Dim folder = Path.Combine(AddinSession.Root, name & "-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A ThisAddIn made as the host makes one (its 4-argument constructor), without Startup.</summary>
    Private Shared Function NewAddIn() As GarbeBex.ThisAddIn
        ' The constructor alone already runs the working-folder lookup, which is why FirstRun can
        ' assert on its prompts and on its exception.
        Return New GarbeBex.ThisAddIn(New Microsoft.Office.Tools.Factory(), Nothing, "AddIn", "ThisAddIn")
    End Function

    ''' <summary>Resolves the active project's profile as Startup's last step does, for a working folder.</summary>
    Private Shared Sub ResolveProfile(workingFolder As String)
        Dim addIn = NewAddIn()
        addIn.WorkingFolder = workingFolder
        Try
            ' The method is private, so it is called by reflection on a new add-in whose working
            ' folder was set first.
            GetType(GarbeBex.ThisAddIn).GetMethod("InitializeConnectionManager", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(addIn, Nothing)
        Catch ex As TargetInvocationException
            ' Reflection wraps any exception in TargetInvocationException. Rethrowing the inner
            ' one through ExceptionDispatchInfo keeps its type, message and stack, so the tests'
            ' Assert.Throws checks see the add-in's own exception.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    ''' <summary>Profiles with these names in the folder's profiles.json, and a new saved project as the active one.</summary>
    Private Shared Function ProjectWithProfiles(folder As String, ParamArray names As String()) As MSProject.Project
        Dim manager As New ConnectionManager(folder)
        Dim profiles As New ConnectionProfileCollection()
        For Each name In names
            ' Each name gets a new profile through Upsert, and the collection is saved to the
            ' folder's profiles.json.
            profiles.Upsert(New ConnectionProfile With {.ProfileName = name})
        Next
        Call New ConnectionProfileStore(manager.ProfilesFilePath).Save(profiles)
        Dim pj = TestProjects.NewProject("Task A")
        ' Saving gives the project a full path for the mapping to be keyed by, and leaves Saved
        ' True, which CancelledProfileDialogs relies on.
        pj.SaveAs(Path.Combine(folder, "Plan.mpp"))
        Return pj
    End Function

    Private Shared Sub ChooseProfile(form As Form, name As String)
        Dim list = Dialogs.Find(Of ListBox)(form).Single()
        ' FindStringExact returns -1 when the name is absent, which leaves nothing selected.
        list.SelectedIndex = list.FindStringExact(name)
        ' Unchecking the dialog's only check box is what turns AlwaysPromptForProfile off in
        ' SeveralProfiles.
        Dialogs.Find(Of CheckBox)(form).Single().Checked = False
        Dialogs.Click(form, "OK")
    End Sub

    ''' <summary>Chooses a folder in Mono's folder browser (its form's owner is the FolderBrowserDialog) and presses OK.</summary>
    Private Shared Sub PickFolder(form As Form, folder As String)
        ' The path is set on the dialog itself before OK, so the dialog returns that folder as its
        ' selection.
        Dim dialog = DirectCast(form.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), FolderBrowserDialog)
        dialog.SelectedPath = folder
        Dialogs.Click(form, "OK")
    End Sub

    Private Shared Function WorkingFolderValue() As String
        Using key = Registry.CurrentUser.OpenSubKey(AddinSession.RegistryKeyPath)
            ' CStr of a missing value gives Nothing, which FirstRun asserts after a cancelled
            ' folder dialog.
            Return CStr(key.GetValue("WorkingFolder"))
        End Using
    End Function

    Private Shared Sub SetWorkingFolderValue(folder As String)
        Using key = Registry.CurrentUser.CreateSubKey(AddinSession.RegistryKeyPath)
            ' CreateSubKey opens the key for writing, or creates it. Passing False lets
            ' DeleteValue run when the value is already absent.
            If folder Is Nothing Then key.DeleteValue("WorkingFolder", False) Else key.SetValue("WorkingFolder", folder)
        End Using
    End Sub
End Class
