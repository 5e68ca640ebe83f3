''' <summary>Archive and Restore Archive behind the subscription check.</summary>
Public Class ArchiveTests
    <Fact>
    Public Sub ArchiveThenRestore_KeepsRemainingWorkInNumber10AndBringsItBack()
        Dim pj = TestProjects.NewProject("Phase", "Done", "Half", "Later", "Phase2", "Idle")
        ' Tasks 1 and 5 stay at level 1 as summaries. The other four become subtasks with 960
        ' minutes of work each; task 2 is then finished and task 3 half done.
        For Each i In {2, 3, 4, 6}
            pj.Tasks(i).OutlineLevel = 2
            pj.Tasks(i).ResourceNames = "Ann"
            pj.Tasks(i).Work = 960
        Next
        pj.Tasks(2).PercentComplete = 100
        pj.Tasks(3).PercentComplete = 50

        Dialogs.Expect(Dialogs.Press("Archive setup updated 5 task(s)", "OK"),
                       Dialogs.Press("Tasks reactivated: 3" & vbCrLf & "Tasks with remaining work restored from Number10: 1", "OK"))
        GarbeBex.ProjectAppContext.Instance.Archive()
        Assert.False(pj.Tasks(2).IsPublished)
        Assert.False(pj.Tasks(3).IsPublished)
        ' Half of 960 minutes leaves 480, which is kept in Number10 as 8 hours while RemainingWork
        ' drops to 0. Task 3 stays active with task 1 and task 2, while tasks 4 to 6 are
        ' deactivated.
        Assert.Equal(8.0, pj.Tasks(3).Number10)
        Assert.Equal(0.0, CDbl(pj.Tasks(3).RemainingWork))
        Assert.Equal({True, True, True, False, False, False}, pj.Tasks.Cast(Of MSProject.Task)().Select(Function(t) t.Active))

        GarbeBex.ProjectAppContext.Instance.RestoreArchive()
        Dialogs.AssertAllAnswered()
        Assert.True(pj.Tasks.Cast(Of MSProject.Task)().All(Function(t) t.Active))
        ' Restore puts the 480 minutes back and sets Number10 to zero.
        Assert.Equal(480.0, CDbl(pj.Tasks(3).RemainingWork))
        Assert.Equal(0.0, pj.Tasks(3).Number10)
    End Sub

    <Fact>
    Public Sub Archive_ProjectWithNothingToArchive_SaysSo()
        TestProjects.NewProject()
        Dialogs.Expect(Dialogs.Press("No tasks needed to be changed", "OK"))
        GarbeBex.ProjectAppContext.Instance.Archive()
        Dialogs.AssertAllAnswered()
    End Sub
End Class
