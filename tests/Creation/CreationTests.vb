Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Win32
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The Creation Tools jobs (Add Requirement, Add Deliverable, Edit Skills, Edit WorkTypes, Create Project), each run
''' from the code its ribbon handler runs once the subscription check passes; Create Project has no check and is clicked.
''' </summary>
Public Class CreationTests

    ''' <summary>
    ''' Controls.Find with True also searches nested containers. Indexing (0) throws when no control
    ''' has the name, so a renamed control fails the test at this call; with duplicate names the
    ''' first one found is taken.
    ''' </summary>
    Private Shared Function Ctl(Of T As System.Windows.Forms.Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Selects the named entry of the form's combo box.</summary>
    Private Shared Sub Choose(form As Form, combo As String, item As String)
        Dim box = Ctl(Of ComboBox)(form, combo)
        ' FindStringExact needs the whole item text, unlike the prefix match of FindString. A
        ' missing item gives -1, which leaves the combo with no selection.
        box.SelectedIndex = box.FindStringExact(item)
    End Sub

    ''' <summary>On the AddItem or ItemAddForm dialog: picks the item, sets its quantity, presses Create.</summary>
    Private Shared Function Pick(form As String, combo As String, item As String, qtyBox As String, qty As Integer) As Dialogs.Answer
        ' Used for both the catalog AddItem form and the custom ItemAddForm, whose combo boxes and
        ' quantity boxes have different names.
        Return Dialogs.Use(form, Sub(f)
                                     Choose(f, combo, item)
                                     Ctl(Of NumericUpDown)(f, qtyBox).Value = qty
                                     Dialogs.Click(f, "Create")
                                 End Sub)
    End Function

    Private Shared Function ItemType(optionName As String, Optional dontAsk As Boolean = False) As Dialogs.Answer
        Return Dialogs.Use("ItemType", Sub(f)
                                           Ctl(Of RadioButton)(f, optionName).Checked = True
                                           ' ChkDontAsk is set on every call, so it is cleared
                                           ' unless dontAsk is True.
                                           Ctl(Of CheckBox)(f, "ChkDontAsk").Checked = dontAsk
                                           Dialogs.Click(f, "OK")
                                       End Sub)
    End Function

    ''' <summary>
    ''' Each top-level task as "name ComponentID/CSComponentID xQTY PartNumber:" and its tasks as "name/WorkType work",
    ''' each of which must carry its deliverable's ids and quantity.
    ''' </summary>
    Private Shared Function Deliverables(pj As MSProject.Project) As List(Of String)
        ' A task below level 1 is appended to the line of the last level-1 task seen, so the
        ' project must start with a level-1 task. Otherwise top is still Nothing when the first
        ' subtask is checked. A top task with no numbers and no part number gives "Kickoff 0/0 x0
        ' :", where the space before the colon comes from the empty Text2.
        Dim result As New List(Of String), top As MSProject.Task = Nothing
        For Each t As MSProject.Task In pj.Tasks
            If t.OutlineLevel = 1 Then
                top = t
                result.Add($"{t.Name} {t.Number1}/{t.Number3} x{t.Number2} {t.Text2}:")
            Else
                ' Each subtask must repeat its deliverable's Number1, Number3 and Number2 exactly.
                Assert.Equal({top.Number1, top.Number3, top.Number2}, {t.Number1, t.Number3, t.Number2})
                result(result.Count - 1) &= $" {t.Name}/{t.Text1} {t.Work}"
            End If
        Next
        Return result
    End Function

    <Fact>
    Public Sub AddRequirement_AddsRequirementsTheListingExports_AndAnEmptyOneAddsNothing()
        ' The two non-blank answers each return True and add a task, taking the project from two
        ' tasks to four. The blank answer returns False and adds nothing.
        Dim pj = TestProjects.NewProject("Design", "Build")
        Dialogs.Expect(Dialogs.TypeText("enter the requirement", "Pump runs unattended"),
                       Dialogs.TypeText("enter the requirement", " Panel meets UL 508A "),
                       Dialogs.TypeText("enter the requirement", " "))
        Assert.True(GarbeBex.Add_dev_item.AddReq())
        Assert.True(GarbeBex.Add_dev_item.AddReq())
        Assert.False(GarbeBex.Add_dev_item.AddReq())
        Assert.Empty(Dialogs.Unexpected)
        Assert.Equal(4, pj.Tasks.Count)
        ' Tasks are numbered from 1, so after Design and Build, task 3 is the first requirement.
        ' Its link to task 1 is what the listing should show.
        pj.Tasks(3).Predecessors = "1"

        Dim root = Path.Combine(AddinSession.Root, "requirements")
        ' Call lets the statement begin with New.
        Call New GarbeBex.RequirementListingExporter().UpsertProjectRequirements(pj, root)
        Dim book = New Excel.Application().Workbooks.Open(Path.Combine(root, "ProjectRequirements.xlsx"))
        Dim sheet = book.Worksheets("Requirements")
        ' Reads rows 2 to 4 and columns 2 to 4 of the sheet, joining each row's cell texts with
        ' "|". The all-empty third row "||" shows the blank answer left no entry, and the second
        ' requirement appears trimmed.
        Dim rows = Enumerable.Range(2, 3).Select(Function(r) String.Join("|", Enumerable.Range(2, 3).Select(Function(c) CStr(sheet.Cells(r, c).Text)))).ToList()
        Assert.Equal({"Pump runs unattended|Predecessors: 1|500", "Panel meets UL 508A||500", "||"}, rows)
        ' Closes the workbook without saving it.
        book.Close(False)
    End Sub

    <Fact>
    Public Sub AddDeliverable_BuildsCatalogComponentsAndCustomSolutionsAtTheNextClins()
        Dim pj = TestProjects.NewProject("Kickoff")
        ' With DontAsk False, the first Add_item asks for the item type.
        AddinSession.AddIn.DontAsk = False
        AddinSession.SeedDefault("WorkTypes.xml")
        AddinSession.SeedDefault("Skills.xml")
        Dialogs.Expect(Dialogs.Press("Component Catalog Import", "OK"))
        GarbeBex.ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook()
        Dim lastClin As String = Nothing
        ' "Don't ask again" keeps the component dialog coming until it is cancelled; Create without a pick is refused.
        Dialogs.Expect(ItemType("OptAutomation", dontAsk:=True),
                       Dialogs.Use("AddItem", Sub(f)
                                                  Dialogs.Click(f, "Create")
                                                  Choose(f, "ComponentIDCMB", "Flow Meter")
                                                  Ctl(Of NumericUpDown)(f, "NumericUpDown1").Value = 2
                                                  Dialogs.Click(f, "Create")
                                              End Sub),
                       Dialogs.Press("Please Select a Component", "OK"),
                       Pick("AddItem", "ComponentIDCMB", "Level Switch", "NumericUpDown1", 3),
                       Dialogs.Use("AddItem", Sub(f)
                                                  ' The CLIN label the form shows for the next item,
                                                  ' read before Cancel ends the repeating component
                                                  ' dialog.
                                                  lastClin = Ctl(Of Label)(f, "TxtIndexNum").Text
                                                  Dialogs.Click(f, "Cancel")
                                              End Sub))
        GarbeBex.Add_dev_item.Add_item()
        Assert.Empty(Dialogs.Unexpected)
        Assert.Equal("002", lastClin)

        ' A custom solution item, then one of its model's options, each from the Custom Solutions file.
        Dim desc As String = Nothing
        ' Three Add_item calls, each opening with the server notice: a custom solution, then an
        ' option of its model, then Cancel at the item-type dialog, which adds nothing.
        Dialogs.Expect(Dialogs.Press("No Project Online", "OK"), ItemType("OptCustom"),
                       Dialogs.Use("ItemAddForm", Sub(f)
                                                      Choose(f, "ItemCMB", "Control Panel")
                                                      ' Read after the choice, so it holds the description
                                                      ' the form filled in for Control Panel.
                                                      desc = Ctl(Of TextBox)(f, "TxtDesc").Text
                                                      Ctl(Of NumericUpDown)(f, "ItemQtyNumericUpDown").Value = 4
                                                      Dialogs.Click(f, "Create")
                                                  End Sub),
                       Dialogs.Press("No Project Online", "OK"), ItemType("OptCSOption"),
                       Dialogs.Use("ItemAddForm", Sub(f)
                                                      Choose(f, "OptionGroupComboBox", "Displays")
                                                      Choose(f, "OptionCMB", "Remote Display")
                                                      Dialogs.Click(f, "Create")
                                                  End Sub),
                       Dialogs.Press("No Project Online", "OK"), Dialogs.Use("ItemType", Sub(f) Dialogs.Click(f, "Cancel")))
        GarbeBex.Add_dev_item.Add_item()
        GarbeBex.Add_dev_item.Add_item()
        GarbeBex.Add_dev_item.Add_item()
        Dialogs.AssertAllAnswered()
        Assert.Equal("Control panel with controller", desc)

        ' Catalog components carry their id in Number1 and 0 in Number3, and custom items the
        ' reverse; for example, Control Panel is 0/1 with quantity 4 and part number CS-0001.
        ' Catalog subtasks take their work type's name as task name, while custom subtasks keep
        ' their own names.
        Assert.Equal({"Kickoff 0/0 x0 :",
                      "Flow Meter 2/0 x2 FM-200: Architecture Design/Architecture Design 120 Documentation/Documentation 60 HW Design/HW Design 240" &
                      " Procurement/Procurement 120 Build/Build 240 Testing/Testing 120 Engineering Release/Engineering Release 60 Integration/Integration 120",
                      "Level Switch 3/0 x3 LS-300: Architecture Design/Architecture Design 60 Documentation/Documentation 60 HW Design/HW Design 120" &
                      " Procurement/Procurement 60 Build/Build 120 Testing/Testing 60 Engineering Release/Engineering Release 60 Integration/Integration 60",
                      "Control Panel 0/1 x4 CS-0001: Design control panel/Design 960 Build control panel/Build 1440 Test control panel/Test 480",
                      "Remote Display 0/3 x1 CS-0003: Fit remote display/Build 240"}, Deliverables(pj))
        ' Counting from the Flow Meter row: +1 is Architecture Design, +2 Documentation, +3 HW
        ' Design and +4 Procurement, which is the task given the procurement resource.
        Assert.Equal("Material_Procurement[1]", pj.Tasks(pj.Tasks("Flow Meter").ID + 4).ResourceNames)
        Dim panel = pj.Tasks("Control Panel").ID
        ' The three Control Panel tasks are chained. With the panel at ID 20, tasks 21, 22 and 23
        ' have predecessors "", "21" and "22".
        Assert.Equal({"", (panel + 1).ToString(), (panel + 2).ToString()}, Enumerable.Range(panel + 1, 3).Select(Function(i) pj.Tasks(i).Predecessors))
        Assert.Equal("Engineer 1", pj.Tasks(panel + 1).ResourceNames)
    End Sub

    <Fact>
    Public Sub EditSkillsAndWorkTypes_BringTheRepositoryCopyOrTheDefault_AndTakeTheEditBack()
        Dim files As New GarbeBex.TemplateFileManager()
        Dim localSkills = Path.Combine(AddinSession.WorkingFolder, "Skills.xml")
        Dim sharedSkills = Path.Combine(AddinSession.Repository, "Skills.xml")
        AddinSession.SeedDefault("Skills.xml")
        ' Skills: the repository copy is newer, so it replaces the working one, and the confirmed edit goes back.
        File.WriteAllText(sharedSkills, File.ReadAllText(localSkills).Replace("</Skills>", "<Skill><SkillID>7</SkillID><SkillName>Welder</SkillName><SkillDescription>Welding</SkillDescription></Skill></Skills>"))
        ' The repository file was just written, so moving the working copy an hour back makes the
        ' repository copy the newer one.
        File.SetLastWriteTimeUtc(localSkills, Date.UtcNow.AddHours(-1))
        files.SyncFileFromRepository("Skills.xml")
        Assert.Contains("Welder", File.ReadAllText(localSkills))
        File.WriteAllText(localSkills, File.ReadAllText(localSkills).Replace("Welding", "Welding and brazing"))
        ' Pushing after a local edit carries the changed description to the repository.
        files.SyncFileToRepository("Skills.xml")
        Assert.Contains("Welding and brazing", File.ReadAllText(sharedSkills))
        ' GetSkillSets reads the working list, which now includes the Welder entry brought from
        ' the repository.
        Assert.Contains(New GarbeBex.CustomSolutionsManager().GetSkillSets(), Function(s) s.SkillName = "Welder")
        ' A working copy newer than the repository's is kept.
        File.SetLastWriteTimeUtc(sharedSkills, Date.UtcNow.AddHours(-1))
        File.WriteAllText(localSkills, File.ReadAllText(localSkills).Replace("Welder", "Pipe welder"))
        files.SyncFileFromRepository("Skills.xml")
        Assert.Contains("Pipe welder", File.ReadAllText(localSkills))

        ' WorkTypes: in neither place, so the embedded default is copied in, then taken to the repository.
        Dim localTypes = Path.Combine(AddinSession.WorkingFolder, "WorkTypes.xml")
        ' Both copies are deleted, so the sync has nothing to bring.
        File.Delete(localTypes)
        File.Delete(Path.Combine(AddinSession.Repository, "WorkTypes.xml"))
        files.SyncFileFromRepository("WorkTypes.xml")
        AddinSession.SeedDefault("WorkTypes.xml")
        files.SyncFileToRepository("WorkTypes.xml")
        ' After the push, the repository copy equals the working one and contains the Design work
        ' type.
        Assert.Equal(File.ReadAllText(localTypes), File.ReadAllText(Path.Combine(AddinSession.Repository, "WorkTypes.xml")))
        Assert.Contains("<WorkTypeName>Design</WorkTypeName>", File.ReadAllText(localTypes))
        Assert.Empty(Dialogs.Unexpected)
    End Sub

    <Fact>
    Public Sub CreateProject_StandardModeCreatesAndExportsIntoTheRepository_MigrationModeTransfersAndSwitchesBack()
        Dim first = TestProjects.NewProject("Design", "Build")
        ' File > New: the new project is the active one; the one the add-in saw first stays open.
        Dim pj As MSProject.Project = AddinSession.App.Projects.Add()
        pj.Activate()
        ' The button is found by name. Single fails unless exactly one ribbon group holds it, and
        ' that group must be labelled Creation Tools.
        Dim button = RibbonControls.Find(Of RibbonButton)("CreatePWAProject")
        Assert.Equal("Creation Tools", AddinSession.Ribbon.Tabs.SelectMany(Function(t) t.Groups).Single(Function(g) g.Items.Contains(button)).Label)
        Dim repository = Path.Combine(AddinSession.Root, "shared-creation")
        Dim settings As New GarbeBex.RepositoryDirectorySettings()
        Dim previous = settings.GetRepositoryDirectory()
        ' Points the repository setting at a test folder. Finally restores the earlier value by
        ' writing the registry directly, and deletes the value when the earlier one was empty.
        settings.SaveRepositoryDirectory(repository)
        Try
            ' Cancel at the action question creates nothing, not even the Projects folder.
            Dialogs.Expect(Dialogs.Press("Project Actions", "Cancel"))
            button.PerformClick()
            Assert.False(Directory.Exists(Path.Combine(repository, "Projects")))

            ' Standard: a CR number that is not a number and a customer name with an illegal character are asked again.
            Dialogs.Expect(Dialogs.Press("Project Actions", "No"),
                           Dialogs.TypeText("CR number", "4a"), Dialogs.Press("must enter a number", "OK"),
                           Dialogs.TypeText("CR number", "42"),
                           Dialogs.TypeText("Customer Name for CR-00042", "Acme;Inc"), Dialogs.Press("illegal characters", "OK"),
                           Dialogs.TypeText("Customer Name for CR-00042", "Acme"),
                           Dialogs.Press("saved locally", "OK"))
            button.PerformClick()
            ' Removes any copy with that name in the current directory, which is where a relative
            ' path resolves.
            File.Delete(Path.GetFullPath("CR-00042 Acme.mpp"))
            Assert.Empty(Dialogs.Unexpected)
            Assert.Equal(Path.Combine(repository, "Projects", "CR-00042 Acme.mpp"), pj.FullName)
            Assert.True(File.Exists(pj.FullName))
            ' Exactly one assignments workbook, whose name begins with the project name followed
            ' by two underscores.
            Assert.Single(Directory.GetFiles(Path.Combine(repository, "Assignments"), "CR-00042 Acme__*.xlsx"))
            Assert.True(File.Exists(Path.Combine(repository, "ProjectListing.xlsx")))
            ' After a Standard run the label stays the Standard one.
            Assert.Equal("Create + Save + Refresh Capacity", button.Label)

            ' Migration: the Custom Solutions file goes to the profile's repository (no Project Online here to fetch it
            ' from first); a second click transfers again and, confirmed, switches back to Standard.
            File.Delete(Path.Combine(AddinSession.Repository, "CustomSolutions.xml"))
            ' Yes chooses Migration: the label becomes Transfer Project Files and the profile
            ' summary names Migration.
            Dialogs.Expect(Dialogs.Press("Project Actions", "Yes"), Dialogs.Press("No Project Online", "OK"))
            button.PerformClick()
            Assert.Equal("Transfer Project Files", button.Label)
            Assert.Contains("Migration", RibbonControls.Find(Of RibbonLabel)("ProfileSummaryLabel").Label)
            Assert.Equal(File.ReadAllText(Path.Combine(AddinSession.WorkingFolder, "CustomSolutions.xml")),
                         File.ReadAllText(Path.Combine(AddinSession.Repository, "CustomSolutions.xml")))
            ' A click in Migration transfers again, and Yes to the completion question returns to
            ' Standard, restoring the label and the summary.
            Dialogs.Expect(Dialogs.Press("No Project Online", "OK"), Dialogs.Press("Transfer complete", "Yes"))
            button.PerformClick()
            Dialogs.AssertAllAnswered()
            Assert.Equal("Create + Save + Refresh Capacity", button.Label)
            Assert.Contains("Mode: Standard", RibbonControls.Find(Of RibbonLabel)("ProfileSummaryLabel").Label)
        Finally
            Using key = Registry.CurrentUser.CreateSubKey(AddinSession.RegistryKeyPath)
                If previous = "" Then key.DeleteValue("SharedRepositoryDirectory", False) Else key.SetValue("SharedRepositoryDirectory", previous)
            End Using
        End Try
    End Sub
End Class
