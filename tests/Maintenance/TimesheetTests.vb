''' <summary>Sync Timesheets behind the subscription check: the profile repository's queue processed by 001.</summary>
Public Class TimesheetTests

    ''' <summary>
    ''' The queue is the timesheet folder under the session's repository, which is not the shared
    ''' folder of the other tests.
    ''' </summary>
    Private Shared ReadOnly Queue As String = Path.Combine(AddinSession.Repository, "timesheet")

    ''' <summary>A CSV submission in the queue's incoming folder, with its sidecar envelope unless sidecar is False.</summary>
    Private Shared Sub Submit(name As String, owners As String(), Optional sidecar As Boolean = True)
        Dim incoming = Path.Combine(Queue, "incoming")
        Directory.CreateDirectory(incoming)
        ' Each owner becomes one row of project Alpha, with TaskID as the owner's one-based
        ' position. For example, owners {"x","y"} give rows "Alpha,1,x" and "Alpha,2,y".
        Dim lines = {"ProjectName,TaskID,OwnerIdentity"}.Concat(owners.Select(Function(o, i) "Alpha," & (i + 1) & "," & o))
        File.WriteAllLines(Path.Combine(incoming, name), lines)
        ' The sidecar sits beside the CSV as name.json and carries the submission id and a
        ' resource email.
        If sidecar Then File.WriteAllText(Path.Combine(incoming, name & ".json"), "{""SubmissionId"":""" & name & """,""ResourceEmail"":""dev@example.com""}")
    End Sub

    Private Shared Function Summary() As String
        ' Single throws unless exactly one seen dialog begins with "Sync Timesheets".
        Return Dialogs.Seen.Single(Function(s) s.StartsWith("Sync Timesheets"))
    End Function

    Private Shared Function Archived(folder As String) As String()
        Dim root = Path.Combine(Queue, folder)
        ' Each archived CSV is returned as "parentfolder/file.csv", sorted so that the comparison
        ' does not depend on enumeration order.
        Return Directory.GetFiles(root, "*.csv", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(Path.GetDirectoryName(f)) & "/" & Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub SyncTimesheets_AuthorisesRowsAgainstThePm_ArchivesAndCounts()
        TestProjects.NewProject("Alpha task")
        ' Deleting the queue makes the first cycle start from nothing, which lets it prove that
        ' the folders get created.
        If Directory.Exists(Queue) Then Directory.Delete(Queue, True)

        ' An empty queue: the folders are made and nothing is counted.
        Dialogs.Expect(Dialogs.Press("Sync Timesheets", "OK"))
        GarbeBex.ProjectAppContext.Instance.RunTimesheetIngestionCycle("pm.lead")
        Assert.Contains("Queue: " & Queue, Summary())
        ' Removing carriage returns lets the vbLf-joined expectation match the summary whatever
        ' its line endings.
        Assert.Contains("Processed: 0" & vbLf & "Failed: 0" & vbLf & "Skipped: 0", Summary().Replace(vbCr, ""))
        Assert.True(Directory.Exists(Path.Combine(Queue, "manifest")))

        ' In a.csv, "PM.Lead" is accepted for pm.lead (Ingested=1 below), so owner matching
        ' ignores case, while other.pm is rejected.
        Submit("a.csv", {"PM.Lead", "other.pm"})
        Submit("b.csv", {"pm.lead", "pm.lead"})
        Submit("c.csv", {"other.pm", "other.pm"})
        ' Between them, c.csv (with no matching owner) and d.csv (with no sidecar) account for the
        ' one Failed and the one Skipped, and both are archived under failed.
        Submit("d.csv", {"pm.lead"}, sidecar:=False)
        Dialogs.Expect(Dialogs.Press("Sync Timesheets", "OK"))
        GarbeBex.ProjectAppContext.Instance.RunTimesheetIngestionCycle("pm.lead")

        Assert.Empty(Dialogs.Unexpected)
        Assert.Contains("Processed: 2" & vbLf & "Failed: 1" & vbLf & "Skipped: 1", Summary().Replace(vbCr, ""))
        ' Archived files are grouped under a folder named after the identity passed to the cycle.
        Assert.Equal({"pm.lead/a.csv", "pm.lead/b.csv"}, Archived("processed"))
        Assert.Equal({"pm.lead/c.csv", "pm.lead/d.csv"}, Archived("failed"))
        ' The incoming folder ends up empty, so the sidecars are moved out along with the CSVs.
        Assert.Empty(Directory.GetFiles(Path.Combine(Queue, "incoming")))
        Dim result = File.ReadAllText(Directory.GetFiles(Path.Combine(Queue, "processed"), "*a.csv.ingestion.json", SearchOption.AllDirectories).Single())
        ' For a.csv: of its 2 rows, 1 is ingested and 1 rejected, matching its two owners.
        Assert.Contains("Rows=2, Ingested=1, Rejected=1", result)
    End Sub
End Class
