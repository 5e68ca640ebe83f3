Imports ClosedXML.Excel

''' <summary>Update Procurement behind the subscription check: the purchasing workbook read through Excel into the plan.</summary>
Public Class ProcurementTests

    ''' <summary>
    ''' This file dialog title is shared by both tests, for the Choose answer and for the Cancel
    ''' answer.
    ''' </summary>
    Private Const FileDialogTitle As String = "Select Oracle Material File"

    ''' <summary>An order export whose extended cost column has a header the code does not know.</summary>
    Private Shared Function OrderExport(ParamArray lines As Object()()) As String
        ' A GUID in the name gives every call a new workbook, so runs never reuse an older export.
        Dim file = Path.Combine(AddinSession.Root, "orders-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using book As New XLWorkbook()
            Dim sheet = book.Worksheets.Add("Sheet1")
            ' The eighth header is "Line Value", so the test answers the Extended Cost prompt with
            ' column letter H.
            sheet.Cell(1, 1).InsertData({({"Sales Order", "Part Number", "Expected Date", "Required Date", "Description", "Unit Cost", "Qty", "Line Value"})})
            ' The data rows start on row 2, one spreadsheet row per array, in the column order of
            ' the header.
            sheet.Cell(2, 1).InsertData(lines)
            book.SaveAs(file)
        End Using
        Return file
    End Function

    Private Shared Function Outline(pj As MSProject.Project) As String()
        ' Each entry reads "level name cost" with the cost as a Double, for example "2 P-100 250".
        Return pj.Tasks.Cast(Of MSProject.Task)().Select(Function(t) t.OutlineLevel & " " & t.Name & " " & CDbl(t.Cost)).ToArray()
    End Function

    <Fact>
    Public Sub UpdateProcurement_RebuildsTheSectionFromRowsOverTheCostLimit()
        ' The procurement section sits between two other top-level tasks, so the checks also show
        ' that its neighbours are left untouched.
        Dim pj = TestProjects.NewProject("Design", "Project Procurement", "Deliverables")
        Dim d = Date.Today
        ' The extended costs are 250, 40, 60 and 500. The rows at 250 and 500 become their own
        ' tasks, while 40 and 60 are folded into one summary costing 100, so the section costs 250
        ' + 500 + 100 = 850.
        Dim file = OrderExport({"SO1", "P-100", d, d.AddDays(9), "Valve", 125, 2, 250},
                               {"SO1", "P-200", d.AddDays(1), d.AddDays(12), "Seal", 4, 10, 40},
                               {"SO2", "P-300", d.AddDays(-2), d.AddDays(14), "Bolt", 1, 60, 60},
                               {"SO2", "P-400", d.AddDays(3), d.AddDays(20), "Pump", 500, 1, 500})

        ' The Extended Cost prompt is answered with the column letter H, the Line Value column.
        Dialogs.Expect(FileDialogs.Choose(FileDialogTitle, file), Dialogs.TypeText("Extended Cost", "H"))
        GarbeBex.AddProcurementService.AddProcurement()

        Dialogs.AssertAllAnswered()
        ' The rows kept as their own tasks come in file order, followed by the summary for the
        ' small rows.
        Assert.Equal({"1 Design 0", "1 Project Procurement 850", "2 P-100 250", "2 P-400 500", "2 C item Summary 100", "1 Deliverables 0"}, Outline(pj))
        Dim small = pj.Tasks("C item Summary")
        ' The summary's start is the earliest expected date of its rows. P-200 gives d+1 and P-300
        ' gives d-2, so it starts at d-2. Its finish is the later required date, d+14.
        Assert.Equal(d.AddDays(-2), CDate(small.Start).Date)
        Assert.Equal(d.AddDays(14), CDate(small.Finish).Date)
        ' A task of its own finishes on its row's required date, which is d+20 for P-400.
        Assert.Equal(d.AddDays(20), CDate(pj.Tasks("P-400").Finish).Date)
        Assert.All({"P-100", "P-400", "C item Summary"}, Sub(n) Assert.Equal(100, CInt(pj.Tasks(n).PercentComplete)))
    End Sub

    <Fact>
    Public Sub UpdateProcurement_CancelledFileDialog_OrUnmappedColumn_LeavesThePlanAsItWas()
        Dim pj = TestProjects.NewProject("Design", "Deliverables")
        Dim file = OrderExport({"SO1", "P-100", Date.Today, Date.Today.AddDays(9), "Valve", 125, 2, 250})

        Dialogs.Expect(Dialogs.Press(FileDialogTitle, "Cancel"))
        GarbeBex.AddProcurementService.AddProcurement()
        ' Cancelling the file dialog leaves the outline exactly as it was created.
        Assert.Equal({"1 Design 0", "1 Deliverables 0"}, Outline(pj))

        ' A file is chosen, but the column prompt is cancelled, and a not-found message follows
        ' and is dismissed.
        Dialogs.Expect(FileDialogs.Choose(FileDialogTitle, file), Dialogs.Press("Extended Cost", "Cancel"), Dialogs.Press("Extended Cost Field Not Found", "OK"))
        GarbeBex.AddProcurementService.AddProcurement()
        Assert.Empty(Dialogs.Unexpected)
        Assert.Equal({"1 Design 0", "1 Deliverables 0"}, Outline(pj))
    End Sub
End Class
