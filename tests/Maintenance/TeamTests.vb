Imports ClosedXML.Excel
Imports Microsoft.Win32

''' <summary>Update Team (SendUpdates) behind the subscription check: the save and export, then the provider push.</summary>
Public Class TeamTests

    ''' <summary>The rows of a sheet as text, header row first.</summary>
    Private Shared Function ReadSheet(file As String, sheet As String) As List(Of String())
        ' Each used row is read from column 1 through its own last used cell. A blank cell inside
        ' the row is kept as an empty string, so the index positions match the sheet's columns.
        ' ToList runs while the workbook is still open.
        Using book As New XLWorkbook(file)
            Return book.Worksheet(sheet).RowsUsed().Select(Function(r) r.Cells(1, r.LastCellUsed().Address.ColumnNumber).Select(Function(c) c.GetFormattedString()).ToArray()).ToList()
        End Using
    End Function

    <Fact>
    Public Sub UpdateTeam_SavesIntoRepository_ImportsCatalogPeople_UpsertsSharedWorkbooks_AndPushes()
        ' The shared repository is a fresh folder for each run, so every workbook checked below
        ' was written by this test.
        Dim repo = Path.Combine(AddinSession.Root, "shared-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(repo)
        Using book As New XLWorkbook()
            Dim sheet = book.Worksheets.Add("Resources")
            ' The catalog has two people, one of whom is in group QA. The header row's column
            ' order fixes Email as the eighth cell.
            sheet.Cell(1, 1).InsertData({({"Name", "Initials", "MaxUnits", "StandardRate", "OvertimeRate", "Type", "Group", "Email"}),
                                         ({"Ann", "A", "1", "50", "0", "0", "", "ann@example.com"}),
                                         ({"Cy", "C", "1", "60", "0", "0", "QA", "cy@example.com"})})
            book.SaveAs(Path.Combine(repo, "ResourceCatalog.xlsx"))
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(AddinSession.RegistryKeyPath)
            ' Removing the stored directory makes the add-in ask for it, which the Shared
            ' Repository Directory answer below relies on. False means a missing value is not an
            ' error.
            key.DeleteValue("SharedRepositoryDirectory", False)
        End Using
        Dim timesheetFolder = Path.Combine(AddinSession.Repository, "timesheet")
        ' The timesheet folder is deleted first, so the final check shows that this run created
        ' it.
        If Directory.Exists(timesheetFolder) Then Directory.Delete(timesheetFolder, True)

        Dim pj = TestProjects.NewProject("Spec", "Build")
        ' The project's name is the stem of every file name that the export writes.
        Dim stem = pj.Name
        pj.Tasks(1).Text1 = "Requirement"
        GarbeBex.ProjectAppContext.Instance.RenameCustomFields() ' as a deliverable's import names them
        ' These are set after the fields are renamed and come back as 7 and 2 in the first weekly
        ' row.
        pj.Tasks(1).Number1 = 7 : pj.Tasks(1).Number3 = 2
        ' Making task 1 a predecessor of task 2 shows up in the requirements sheet as "Successors:
        ' 2" on Spec's row.
        pj.Tasks(2).Predecessors = "1"
        Dim ann = pj.Resources.Add("Ann") : ann.EMailAddress = "ann@example.com"
        Dim bob = pj.Resources.Add("Bob") : bob.EMailAddress = "bob@example.com"
        ' 480 minutes of work each, which the weekly sheet reports as 8 hours.
        pj.Tasks(1).Work = 480 : pj.Tasks(2).Work = 480
        pj.Tasks(1).Assignments.Add(ResourceID:=ann.ID)
        pj.Tasks(2).Assignments.Add(ResourceID:=bob.ID)

        ' The directory form is filled through its first ComboBox and then confirmed with OK.
        Dialogs.Expect(Dialogs.Use("Shared Repository Directory", Sub(form)
                                                                       Dialogs.Find(Of ComboBox)(form).First().Text = repo
                                                                       Dialogs.Click(form, "OK")
                                                                   End Sub),
                       Dialogs.Press("shared resource catalog", "Yes"),
                       Dialogs.Press("IBPM provider is active", "OK"))
        Dim result = New GarbeBex.RepositoryExportCoordinator().SaveAndExportActiveProject(AddinSession.App, False)
        ' SendUpdates then awaits the same push as the ungated Push to Provider control.
        RibbonControls.Click("BtnSyncToJira")

        Dialogs.AssertAllAnswered()
        ' The project is saved under repo/Projects as stem.mpp and stays open under that path.
        Assert.Equal(Path.Combine(repo, "Projects", stem & ".mpp"), result.ProjectPath)
        Assert.Equal(result.ProjectPath, pj.FullName)
        ' The catalog-only person's address is found in the saved file, so the import ran before
        ' the save.
        Assert.Contains("cy@example.com", File.ReadAllText(result.ProjectPath))
        ' Only one person is counted as imported. That is the catalog person the project lacked,
        ' since the other catalog person was already a resource.
        Assert.Equal(1, result.ResourceImportResult.Imported)
        Assert.Equal("QA", pj.Resources("Cy").Group)

        ' Single requires exactly one weekly assignments workbook for this project in the
        ' Assignments folder.
        Dim weekly = Directory.GetFiles(Path.Combine(repo, "Assignments"), stem & "__*__Assignments.xlsx").Single()
        ' Cells 4, 5, 6, 10 and 13 hold the task name, Number1, Number3, the resource email and
        ' the hours. For example, Spec shows 7, 2 and 8 (480 minutes).
        Assert.Equal({"Spec|7|2|ann@example.com|8", "Build|0|0|bob@example.com|8"},
                     ReadSheet(weekly, "WeeklyAssignments").Skip(1).Select(Function(r) String.Join("|", r(4), r(5), r(6), r(10), r(13))))
        ' Index 1 is the first data row after the header.
        Assert.Equal(stem, ReadSheet(Path.Combine(repo, "ProjectListing.xlsx"), "Projects")(1)(0))
        Assert.Equal({stem, "Spec", "Successors: 2"}, ReadSheet(Path.Combine(repo, "ProjectRequirements.xlsx"), "Requirements")(1).Take(3))
        ' The upsert keeps the catalog's existing rows in order and appends the project's new
        ' resource at the end. Index 7 is the Email column.
        Assert.Equal({"ann@example.com", "cy@example.com", "bob@example.com"},
                     ReadSheet(Path.Combine(repo, "ResourceCatalog.xlsx"), "Resources").Skip(1).Select(Function(r) r(7)))
        Assert.True(Directory.Exists(timesheetFolder))
    End Sub
End Class
