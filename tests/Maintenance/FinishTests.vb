''' <summary>Review Finish Changes (not gated), clicked on the ribbon: tasks with a pending finish in Text30.</summary>
Public Class FinishTests
    <Fact>
    Public Sub ReviewFinishChanges_ListsPendingTasks_ApproveSetsFinishAndFlag_RejectClears()
        Dim pj = TestProjects.NewProject("Design", "Build", "Test")
        Dialogs.Expect(Dialogs.Press("no finish date changes pending", "OK"))
        RibbonControls.Click("BtnReviewFinishChanges")
        Assert.True(Dialogs.AllUsed)

        ' Task 1 gets a proposal at 17:00 five days ahead, and task 3 one at midnight nine days
        ' ahead.
        Dim proposed = Today.AddDays(5).AddHours(17)
        pj.Tasks(1).Text30 = proposed.ToString()
        pj.Tasks(3).Text30 = Today.AddDays(9).ToString()
        Dialogs.Expect(Dialogs.Press("Approved finish date change for: Design", "OK"),
                       Dialogs.Press("Rejected finish date change for: Test", "OK"))
        RibbonControls.Click("BtnReviewFinishChanges")
        Using dialog = Application.OpenForms.OfType(Of GarbeBex.FinishApprovalDialog)().Single()
            Dim grid = Dialogs.Find(Of DataGridView)(dialog).Single()
            ' The Where drops any new-row placeholder, and the count of 2 shows the grid has none.
            Assert.Equal({"Design", "Test"}, grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(0).Value)))
            Assert.Equal(2, grid.Rows.Count)
            grid.CurrentCell = grid.Rows(0).Cells(0)
            Dialogs.Click(dialog, "Approve Selected")
            ' Approving removed Design from the grid, so row 0 is now Test.
            grid.CurrentCell = grid.Rows(0).Cells(0)
            Dialogs.Click(dialog, "Reject Selected")
            Dialogs.Click(dialog, "Close")
        End Using
        Dialogs.AssertAllAnswered()
        Assert.Equal(proposed, CDate(pj.Tasks(1).Finish))
        Assert.True(pj.Tasks(1).Flag20)
        ' After rejection, task 3's finish is today at 17:00 and its flag stays off, while both
        ' proposals are cleared from Text30.
        Assert.Equal(Today.AddHours(17), CDate(pj.Tasks(3).Finish))
        Assert.False(pj.Tasks(3).Flag20)
        Assert.Equal({"", "", ""}, pj.Tasks.Cast(Of MSProject.Task)().Select(Function(t) t.Text30))
    End Sub
End Class
