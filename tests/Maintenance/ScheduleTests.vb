''' <summary>Check Schedule behind the subscription check: summary assignments go, OR-Tools CP-SAT solves the lags, the delays are applied.</summary>
Public Class ScheduleTests
    <Fact>
    Public Sub CheckSchedule_DropsSummaryAssignments_KeepsSolvedDelay_MovesLateWorkToThisWeek()
        Dim pj = TestProjects.NewProject("Phase", "Late", "Delayed", "Later")
        Dim ann = pj.Resources.Add("Ann")
        pj.Tasks(1).Assignments.Add(ResourceID:=ann.ID)
        For i = 2 To 4
            pj.Tasks(i).OutlineLevel = 2
            pj.Tasks(i).ResourceNames = "Ann"
            pj.Tasks(i).Work = 480
        Next
        pj.Tasks(2).Start = Today.AddDays(-14).AddHours(8)
        pj.Tasks(3).LevelingDelay = 240
        pj.Tasks(4).LevelingDelay = 600 ' with task 3's 240, over the 730 that one lag may hold
        Assert.Equal(1, pj.Tasks(1).Assignments.Count)
        Dim monday = Today.AddDays(-((CInt(Today.DayOfWeek) + 6) Mod 7))

        ' The lag box comes only from a solved CP-SAT model.
        Dialogs.Expect(Dialogs.Press("Delayed with id:3 has lag adjusted to: 240", "OK"),
                       Dialogs.Press("Later with id:4 has lag adjusted to: 600", "OK"),
                       Dialogs.Press("leveling and optimization complete", "OK"),
                       Dialogs.Press("The schedule has been checked", "OK"))
        GarbeBex.ProjectAppContext.Instance.CheckSchedule()
        Dialogs.AssertAllAnswered()
        Assert.Equal(0, pj.Tasks(1).Assignments.Count)
        Assert.Equal("Ann", pj.Tasks(2).ResourceNames)
        Assert.True(CDate(pj.Tasks(2).Start) >= monday)
        Assert.Equal(240.0, pj.Tasks(3).LevelingDelay)
        Assert.Equal(Today.AddHours(8), CDate(pj.Tasks(3).Start))
    End Sub
End Class
