Public Class StartupTests
    <Fact>
    Public Sub Start_AcceptsEulaDeclinesRenewalCopiesDefaultsAndCreatesProfile()
        AddinSession.Ensure()
        Assert.Empty(Dialogs.Unexpected)
        Assert.False(AddinSession.AddIn.subscriptionActive)
        Assert.True(File.Exists(Path.Combine(AddinSession.WorkingFolder, "CustomSolutions.xml")))
        Assert.Contains("Test profile", File.ReadAllText(Path.Combine(AddinSession.WorkingFolder, "Connections", "profiles.json")))
    End Sub
End Class
