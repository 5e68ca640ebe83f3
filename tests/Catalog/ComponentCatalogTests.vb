Imports GarbeBex
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Manage Components, Refresh Hours, Import Catalog and Import Solutions, from the code the ribbon
''' handlers run once the admin role check passes.
''' </summary>
Public Class ComponentCatalogTests
    ''' <summary>
    ''' Both files are in the session's working folder. Catalog is what CatalogValue reads, and
    ''' LocalSolutions is the local custom-solutions file the dataset import replaces.
    ''' </summary>
    Private Shared ReadOnly Catalog As String = Path.Combine(AddinSession.WorkingFolder, "ComponentCatalog.xml")
    Private Shared ReadOnly LocalSolutions As String = Path.Combine(AddinSession.WorkingFolder, "CustomSolutions.xml")

    ''' <summary>The text of one field of a catalog component (a task hour when taskHours is True).</summary>
    Private Shared Function CatalogValue(id As Integer, field As String) As String
        ' Takes the first Component whose ID element equals id. The two-argument If returns the
        ' direct child named field, or else the child of that name under TaskHours, and .Value
        ' throws if neither exists. For example, CatalogValue(3, "Build") reads component 3's
        ' Build task hour.
        Dim doc = System.Xml.Linq.XDocument.Load(Catalog)
        Dim component = doc.Root.Element("Components").Elements("Component").First(Function(c) c.Element("ID").Value = CStr(id))
        Return If(component.Element(field), component.Element("TaskHours").Element(field)).Value
    End Function

    Private Shared Sub WriteWorkbook(path As String, rows As Object()())
        ' Builds the workbook through Excel automation. rows(0) is the header row, and each value
        ' goes to the 1-based cell (r + 1, c + 1), so rows(1)(0) lands in A2.
        Dim xl As New Excel.Application()
        Dim book = xl.Workbooks.Add()
        ' Declared Object, so the Cells and Value2 calls below are late bound.
        Dim sheet As Object = book.Worksheets(1)
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                sheet.Cells(r + 1, c + 1).Value2 = rows(r)(c)
            Next
        Next
        book.SaveAs(path)
        ' The file is already written by SaveAs. Closing without saving and quitting ends the
        ' Excel instance this helper started.
        book.Close(False)
        xl.Quit()
    End Sub

    ''' <summary>The current user as the only admin in UserRoles.xml, unless already an admin.</summary>
    Private Shared Sub MakeCurrentUserAdmin()
        ' Writes a role file only when the current user is not yet admin, and unlike the admin
        ' tests leaves it changed.
        If Not New UserRoleManager().IsCurrentUserAdmin() Then File.WriteAllText(RoleFiles.FilePath, RoleFiles.Roles({Environment.UserName.ToLowerInvariant()}))
    End Sub

    <Fact>
    Public Sub ManageComponents_SavesAddedComponentsOnceNamedAndUnlocked()
        AddinSession.Ensure()
        Dim result As DialogResult
        Dim ids As New List(Of Integer)()
        ' Two rows are added and filled in except for their names, and Save is tried at each
        ' stage. Without names it is refused. With names but the catalog lock held exclusively, it
        ' is refused as in use. The last Save, after the lock is released, succeeds.
        Dialogs.Expect(Dialogs.Use("Component Catalog Management", Sub(f)
                                                                      Dim grid = Dialogs.Find(Of DataGridView)(f)(0)
                                                                      Dialogs.Click(f, "Add")
                                                                      Dialogs.Click(f, "Add")
                                                                      ' The last two rows are the ones just added. Their
                                                                      ' bound objects are edited late bound, so the grid
                                                                      ' picks up the values through its binding.
                                                                      Dim added = grid.Rows.Cast(Of DataGridViewRow)().Skip(grid.Rows.Count - 2).Select(Function(r) r.DataBoundItem).ToList()
                                                                      added.ForEach(Sub(c As Object)
                                                                                        ids.Add(c.ID)
                                                                                        c.Part_Number = "CAT-" & c.ID
                                                                                        c.Component_Type = "HW"
                                                                                        c.Build = 3
                                                                                    End Sub)
                                                                      Dialogs.Click(f, "Save")
                                                                      added(0).Component_Name = "Control Valve"
                                                                      added(1).Component_Name = "Pressure Switch"
                                                                      Using New FileStream(Path.Combine(AddinSession.WorkingFolder, "ComponentCatalog.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                                                                          Dialogs.Click(f, "Save")
                                                                      End Using
                                                                      Dialogs.Click(f, "Save")
                                                                  End Sub),
                       Dialogs.Press("Component_Name is required for ID", "OK"),
                       Dialogs.Press("currently in use by another process", "OK"))
        ' Counting backups before the dialog lets the test show that only one of the three Saves
        ' wrote the catalog.
        Dim backups = Directory.GetFiles(AddinSession.WorkingFolder, "ComponentCatalog_*.xml", SearchOption.AllDirectories).Length
        Using dialog As New ComponentCatalogManagementDialog()
            result = dialog.ShowDialog()
        End Using

        Dialogs.AssertAllAnswered()
        Assert.Equal(DialogResult.OK, result)
        ' Each Add takes the next ID, so the two new IDs are consecutive.
        Assert.Equal(ids(0) + 1, ids(1))
        Assert.Equal("Control Valve", CatalogValue(ids(0), "Component_Name"))
        Assert.Equal("Pressure Switch", CatalogValue(ids(1), "Component_Name"))
        Assert.Equal("3", CatalogValue(ids(1), "Build"))
        ' A successful save also copies the catalog to the repository unchanged.
        Assert.Equal(File.ReadAllText(Catalog), File.ReadAllText(Path.Combine(AddinSession.Repository, "ComponentCatalog.xml")))
        Assert.Equal(backups + 1, Directory.GetFiles(AddinSession.WorkingFolder, "ComponentCatalog_*.xml", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub RefreshHours_AppliesMedianOfExportsToCatalogAndCustomSolution()
        AddinSession.Ensure()
        ' The refresh rewrites the session's Custom Solutions file; other tests build from its sample hours.
        Dim solutions = Path.Combine(AddinSession.WorkingFolder, "CustomSolutions.xml")
        ' Read before the refresh and written back in Finally, even when a check fails.
        Dim sampleSolutions = File.ReadAllText(solutions)
        Try
            RefreshHoursAndCheck()
        Finally
            File.WriteAllText(solutions, sampleSolutions)
        End Try
    End Sub

    Private Sub RefreshHoursAndCheck()
        Dialogs.Expect(Dialogs.Press("imported from Component List.xlsx", "OK"))
        ' Reimporting the workbook sets known starting hours, which the audit checks below bear
        ' out: component 3's Build is 2 before the refresh.
        Assert.True(ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook())
        Dim exports = Path.Combine(AddinSession.Root, "exports")
        Directory.CreateDirectory(exports)
        ' The two exports use different ID headers, CSComponentID and ID, and both are read as the
        ' component ID. Component 3 has Build values 6, 7 and 6 and Testing values 1 and 1.
        ' Component 1 has a single Build value of 9.
        WriteWorkbook(Path.Combine(exports, "week1.xlsx"), {New Object() {"CSComponentID", "Build", "Testing"}, New Object() {3, 6, 1}, New Object() {3, 7, 1}})
        WriteWorkbook(Path.Combine(exports, "week2.xlsx"), {New Object() {"ID", "Build"}, New Object() {3, 6}, New Object() {1, 9}})
        Dim audit = Path.Combine(AddinSession.WorkingFolder, "ComponentHoursRefreshAudit.log")
        ' Counts existing audit lines so that only the lines this refresh appends are checked.
        Dim auditLines = If(File.Exists(audit), File.ReadAllLines(audit).Length, 0)
        Dim summary As String = Nothing

        ' Refresh Hours opens the refresh dialog. The Save on the catalog editor runs only after
        ' that dialog and both confirmations have closed.
        Dialogs.Expect(Dialogs.Use("Component Catalog Management", Sub(f)
                                                                      Dialogs.Click(f, "Refresh Hours")
                                                                      Dialogs.Click(f, "Save")
                                                                  End Sub),
                       Dialogs.Use("Component Hours Refresh", Sub(f)
                                                                  Dialogs.Find(Of TextBox)(f)(0).Text = exports
                                                                  ' With the number set to 3, only component 3's
                                                                  ' Build, which has three values with median 6, leads
                                                                  ' to an update. Component 1's single value leaves
                                                                  ' its 4 unchanged.
                                                                  Dialogs.Find(Of NumericUpDown)(f)(0).Value = 3
                                                                  Dialogs.Click(f, "Preview Changes")
                                                                  summary = Dialogs.Find(Of Label)(f).First(Function(l) l.Text.StartsWith("Files:")).Text
                                                                  Dialogs.Click(f, "Execute Update")
                                                              End Sub),
                       Dialogs.Press("Apply 1 task-hour updates", "Yes"),
                       Dialogs.Press("Applied 1 component-catalog task-hour updates. Updated 1 custom-solution task entries.", "OK"))
        Using dialog As New ComponentCatalogManagementDialog()
            dialog.ShowDialog()
        End Using

        Dialogs.AssertAllAnswered()
        ' Four data rows from two files give three component-and-field pairs, and only one of them
        ' changes a value.
        Assert.Equal("Files: 2 | Rows Read: 4 | Proposals: 3 | Updates: 1", summary)
        ' Build goes from 2 to the median 6; Testing stays at 1.
        Assert.Equal("6", CatalogValue(3, "Build"))
        Assert.Equal("1", CatalogValue(3, "Testing"))
        Assert.Equal("4", CatalogValue(1, "Build"))
        ' Component 3's custom solution stores its Build task in minutes, so 6 hours is 360,
        ' matching the 240 to 360 audit line.
        Dim fitDisplay = New CustomSolutionsManager().LoadCustomSolutions(3)(0).CSTasks(0)
        Assert.Equal(6 * 60, fitDisplay.TaskWork)
        Dim lines = File.ReadAllLines(audit).Skip(auditLines).ToList()
        Assert.Equal(2, lines.Count)
        Assert.Contains("|ComponentCatalog|", lines(0))
        Assert.Contains("|3|Level Switch|Build|2|6|3|6|", lines(0))
        Assert.Contains("|CustomSolutions|", lines(1))
        Assert.Contains("|Build|240|360|", lines(1))
    End Sub

    <Fact>
    Public Sub ImportComponentList_RebuildsCatalogUnlessLocked_AndAuditsBoth()
        AddinSession.Ensure()
        Dim audit = Path.Combine(AddinSession.WorkingFolder, "ComponentCatalogImportAudit.log")
        Dim auditLines = If(File.Exists(audit), File.ReadAllLines(audit).Length, 0)
        ' Holding the catalog lock exclusively makes the import fail, and the failure is still
        ' audited.
        Using New FileStream(Path.Combine(AddinSession.WorkingFolder, "ComponentCatalog.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Dialogs.Expect(Dialogs.Press("import failed: Component catalog is currently in use", "OK"))
            Assert.False(ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook())
        End Using
        Dialogs.Expect(Dialogs.Press("Imported rows: 4", "OK"))
        ' With the lock released, the same import succeeds and rebuilds the catalog with IDs 1 to
        ' 4.
        Assert.True(ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook())

        Assert.Empty(Dialogs.Unexpected)
        Dim doc = System.Xml.Linq.XDocument.Load(Catalog)
        Assert.Equal({"1", "2", "3", "4"}, doc.Root.Element("Components").Elements("Component").Select(Function(c) c.Element("ID").Value))
        Assert.Equal("HMI Screen Package", CatalogValue(4, "Component_Name"))
        Assert.Equal("16", CatalogValue(4, "Software_Implementation"))
        Assert.Equal("false", CatalogValue(4, "IsObsolete"))
        Assert.Equal(File.ReadAllText(Catalog), File.ReadAllText(Path.Combine(AddinSession.Repository, "ComponentCatalog.xml")))
        Dim lines = File.ReadAllLines(audit).Skip(auditLines).ToList()
        Assert.Equal(2, lines.Count)
        Assert.Contains("|Failed|", lines(0))
        Assert.Contains("|Success|", lines(1))
        ' The success line ends with the workbook name and the imported count of 4.
        Assert.EndsWith("Component List.xlsx|4|0|", lines(1))

        ' A workbook that gives two rows one ID: the second takes the next free ID.
        Dim workbook = Path.Combine(AddinSession.WorkingFolder, "Component List.xlsx")
        Dim original = File.ReadAllBytes(workbook)
        Try
            Using book As New ClosedXML.Excel.XLWorkbook(workbook)
                ' Sets the second data row's ID to 1, repeating the first row's ID. After the
                ' duplicate prompt is accepted, the sorted IDs must again be 1 to 4, so the
                ' repeated ID is replaced by the one left unused.
                book.Worksheet(1).Cell(3, 1).Value = 1
                book.Save()
            End Using
            Dialogs.Expect(Dialogs.Press("duplicate component IDs", "Yes"), Dialogs.Press("Imported rows: 4", "OK"))
            Assert.True(ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook())
            Assert.Equal({"1", "2", "3", "4"}, System.Xml.Linq.XDocument.Load(Catalog).Root.Element("Components").Elements("Component").Select(Function(c) c.Element("ID").Value).OrderBy(Function(id) id))
        Finally
            ' The workbook bytes are restored because later tests import the same file.
            File.WriteAllBytes(workbook, original)
        End Try
    End Sub

    <Fact>
    Public Sub ImportSolutions_ValidatesBacksUpReplacesAndSyncs()
        AddinSession.Ensure()
        MakeCurrentUserAdmin()
        Dim dataset = Path.Combine(AddinSession.Root, "solutions-dataset.xml")
        ' The dataset is the current local file with one extra CustomSolution added before the
        ' closing tag, so it keeps the existing entries' form.
        File.WriteAllText(dataset, File.ReadAllText(LocalSolutions).Replace("</CustomSolutions>",
            "<CustomSolution><CS_ComponentID>90</CS_ComponentID><ComponentName>Imported Skid</ComponentName><ComponentCost>1</ComponentCost>" &
            "<ComponentDescription></ComponentDescription><ComponentOption>false</ComponentOption><ComponentType>Hardware</ComponentType>" &
            "<LeadTime>1</LeadTime><ModelID>90</ModelID><OptionGroupName></OptionGroupName><PartNumber>IS-90</PartNumber></CustomSolution></CustomSolutions>"))
        ' Counts every child of the root, the existing entries plus the new one, and the
        ' confirmation prompt must report that number.
        Dim records = System.Xml.Linq.XDocument.Load(dataset).Root.Elements().Count()
        Dim backups = Directory.GetFiles(AddinSession.WorkingFolder, "Backup_CustomSolutions_*.xml").Length
        Dialogs.Expect(FileDialogs.Choose("Select CustomSolutions dataset", dataset), Dialogs.Press("Imported records: " & records, "Yes"))

        Assert.True(CustomSolutionsImportWorkflow.ImportFromDataset())
        Assert.Empty(Dialogs.Unexpected)
        ' The local file is replaced by the dataset text exactly, the repository copy matches it,
        ' and one backup of the old file is added.
        Assert.Equal(File.ReadAllText(dataset), File.ReadAllText(LocalSolutions))
        Assert.Equal(File.ReadAllText(dataset), File.ReadAllText(Path.Combine(AddinSession.Repository, "CustomSolutions.xml")))
        Assert.Equal(backups + 1, Directory.GetFiles(AddinSession.WorkingFolder, "Backup_CustomSolutions_*.xml").Length)
    End Sub

    <Fact>
    Public Sub ImportSolutions_KeepsFileWhenDatasetFailsSchemaOrDialogIsCancelled()
        AddinSession.Ensure()
        MakeCurrentUserAdmin()
        Dim before = File.ReadAllText(LocalSolutions)
        Dim dataset = Path.Combine(AddinSession.Root, "bad-dataset.xml")
        ' A namespaced document with a non-numeric component ID, which the validation rejects.
        File.WriteAllText(dataset, "<CustomSolutions xmlns=""http://www.example.com/CustomSolutions""><CustomSolution><CS_ComponentID>x</CS_ComponentID></CustomSolution></CustomSolutions>")
        Dialogs.Expect(FileDialogs.Choose("Select CustomSolutions dataset", dataset), Dialogs.Press("Dataset failed validation", "OK"))
        Assert.False(CustomSolutionsImportWorkflow.ImportFromDataset())
        Assert.True(Dialogs.AllUsed)

        ' Cancelling the file dialog ends the import with False and no further prompt.
        Dialogs.Expect(Dialogs.Use("Select CustomSolutions dataset", Sub(f) Dialogs.Click(f, "Cancel")))
        Assert.False(CustomSolutionsImportWorkflow.ImportFromDataset())
        Assert.Empty(Dialogs.Unexpected)
        ' Neither the failed nor the cancelled import changed the local file.
        Assert.Equal(before, File.ReadAllText(LocalSolutions))
    End Sub
End Class
