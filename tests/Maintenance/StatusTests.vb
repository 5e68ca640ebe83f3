''' <summary>Update Status behind the subscription check: procurement progress, then the plan rolled to this week's Monday.</summary>
Public Class StatusTests

    <Fact>
    Public Sub UpdateStatus_AsksForStartedOverdueParts_ThenReschedulesFromMonday()
        Dim pj = TestProjects.NewProject("Order valves", "Order pumps", "Order motors", "Build", "Install")
        For Each t As MSProject.Task In pj.Tasks
            t.Start = Date.Today.AddDays(-20)
            t.Finish = Date.Today.AddDays(-17)
            If t.Name.StartsWith("Order") Then t.Text1 = "Proc" : t.ResourceNames = "Material_Procurement"
        Next
        pj.Tasks(1).PercentComplete = 50
        pj.Tasks(2).PercentComplete = 20
        Dim monday = Date.Today.AddDays(-((Date.Today.DayOfWeek + 6) Mod 7))
        ' Install began the Friday before and its done part (4 of 5 days) ends after Monday, so it stays as it is.
        Dim install = pj.Tasks(5)
        install.Start = monday.AddDays(-3).AddHours(8)
        install.Duration = "5d"
        install.PercentComplete = 80
        Dim installFinish = CDate(install.Finish)

        Dialogs.Expect(Dialogs.Press("Order valves arrived", "Yes"),
                       Dialogs.Press("Order pumps arrived", "No"),
                       Dialogs.Press("Procurement Tasks have been updated", "OK"),
                       Dialogs.Press("updated To the current week", "OK"))
        GarbeBex.ProjectAppContext.Instance.UpdateStatus()

        Dialogs.AssertAllAnswered()
        Assert.Equal(100, CInt(pj.Tasks(1).PercentComplete))
        Assert.InRange(CInt(pj.Tasks(2).PercentComplete), 80, 99)
        Assert.Equal(installFinish, CDate(install.Finish))
        For Each notStarted In {pj.Tasks(3), pj.Tasks(4)}
            Assert.Equal(0, CInt(notStarted.PercentComplete))
            Assert.Equal(monday, CDate(notStarted.Start).Date)
        Next
        Assert.Equal(Date.Today, CDate(pj.StatusDate).Date)
    End Sub
End Class
