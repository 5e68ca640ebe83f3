Imports System.Security.Cryptography
Imports System.Text.Json
Imports GarbeBex.TimesheetSync.Core

''' <summary>
''' Each test gets its own instance, so each one works in its own temporary queue root, and Dispose
''' deletes that root afterwards.
''' </summary>
Public Class TimesheetQueueTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "tsq-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _ingestion As New TimesheetIngestionService()

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' Writes a workbook into the incoming folder and returns its path. A sidecar is written beside
    ''' it as workbook &amp; ".json": a typed envelope is serialised, a String is written verbatim
    ''' (used for malformed JSON), and Nothing writes no sidecar.
    ''' </summary>
    Private Function Submit(fileName As String, content As String, envelope As Object, Optional hash As String = Nothing) As String
        Dim incoming = Path.Combine(_root, "incoming")
        Directory.CreateDirectory(incoming)
        Dim workbook = Path.Combine(incoming, fileName)
        File.WriteAllText(workbook, content)
        If envelope IsNot Nothing Then
            If TypeOf envelope Is TimesheetSubmissionEnvelope Then
                ' The hash is taken after the workbook is written, so it matches unless the caller
                ' passes one, as the hash-mismatch case does with "00ff".
                DirectCast(envelope, TimesheetSubmissionEnvelope).ContentSha256 = If(hash, HashOf(workbook))
            End If
            File.WriteAllText(workbook & ".json", If(TypeOf envelope Is String, CStr(envelope), JsonSerializer.Serialize(envelope)))
        End If
        Return workbook
    End Function

    ''' <summary>
    ''' Returns the SHA-256 of the file's bytes as lowercase hex, two characters per byte, 64 in
    ''' all.
    ''' </summary>
    Private Shared Function HashOf(filePath As String) As String
        Using sha = SHA256.Create()
            Return String.Concat(sha.ComputeHash(File.ReadAllBytes(filePath)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Shared Function Envelope(ParamArray rows As TimesheetSubmissionTaskRow()) As TimesheetSubmissionEnvelope
        Return New TimesheetSubmissionEnvelope With {.SubmissionId = "S1", .ResourceEmail = "dev@example.com",
            .ProjectOwnerIdentity = "pm@example.com", .Rows = rows.ToList()}
    End Function

    Private Shared Function Row(taskId As String, Optional owner As String = Nothing) As TimesheetSubmissionTaskRow
        Return New TimesheetSubmissionTaskRow With {.ProjectName = "Alpha", .TaskId = taskId, .OwnerIdentity = owner}
    End Function

    Private Function Process() As List(Of TimesheetQueueResult)
        Return New TimesheetQueueSyncService().ProcessQueue(_root, "PM@example.com",
            Function(path, env) _ingestion.IngestSubmissionWorkbook(path, env, "pm@example.com"))
    End Function

    ''' <summary>
    ''' The audit file holds one JSON record per line, and this returns their statuses in file
    ''' order.
    ''' </summary>
    Private Function AuditStatuses() As List(Of String)
        Dim auditPath = Path.Combine(_root, "manifest", "timesheet-ingestion-audit.jsonl")
        Return File.ReadAllLines(auditPath).Select(Function(l) JsonSerializer.Deserialize(Of TimesheetIngestionAuditRecord)(l).Status).ToList()
    End Function

    <Fact>
    Public Sub ProcessQueue_IngestsAndArchivesEachWorkbookByDateAndPm()
        Submit("a.xlsx", "workbook-a", Envelope(Row("1"), Row("2")))
        ' The quoted "Gamma, Inc" checks that a comma inside quotes stays part of the field rather
        ' than splitting the row.
        Submit("b.csv", "ProjectName,TaskID" & vbLf & "Beta,7" & vbLf & """Gamma, Inc"",8", Envelope())

        Dim results = Process()

        Assert.Equal("IngestedAndArchived,IngestedAndArchived", String.Join(",", results.Select(Function(r) r.Status)))
        ' The archive path is processed, then the UTC date as yyyyMMdd, then the PM identity as
        ' passed to ProcessQueue.
        Dim expectedFolder = Path.Combine(_root, "processed", DateTime.UtcNow.ToString("yyyyMMdd"), "PM@example.com")
        Assert.Equal(expectedFolder, Path.GetDirectoryName(results(0).WorkbookPath))
        Assert.True(File.Exists(results(0).SidecarPath))
        ' The ingestion result is stored beside the archived workbook with the suffix
        ' .ingestion.json.
        Dim csvResult = JsonSerializer.Deserialize(Of TimesheetIngestionResult)(File.ReadAllText(results(1).WorkbookPath & ".ingestion.json"))
        Assert.Equal({"7", "8"}, csvResult.TaskResults.Select(Function(t) t.TaskId))
        Assert.Equal("Gamma, Inc", csvResult.TaskResults(1).ProjectName)
        ' After a run, nothing is left in either the incoming folder or the processing folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(_root, "incoming")))
        Assert.Empty(Directory.GetFiles(Path.Combine(_root, "processing")))
        Assert.Equal({"IngestedAndArchived", "IngestedAndArchived"}, AuditStatuses())
    End Sub

    <Fact>
    Public Sub ProcessQueue_SendsBadSubmissionsToFailed()
        ' The numeric prefixes fix the file-name order. The assertions below index results and
        ' audit lines by that order.
        Submit("1-nosidecar.xlsx", "x", Nothing)
        Submit("2-badjson.xlsx", "x", "{ not json")
        Submit("3-noresource.xlsx", "x", "{""SubmissionId"":""S9""}")
        Submit("4-hash.xlsx", "x", Envelope(Row("1")), hash:="00ff")
        Submit("5-throws.xlsx", "x", Envelope(Row("1")))
        Submit("6-allrejected.xlsx", "x", Envelope(Row("1", owner:="other@example.com")))

        Dim results = New TimesheetQueueSyncService().ProcessQueue(_root, "pm@example.com",
            Function(path, env)
                If path.EndsWith("5-throws.xlsx") Then Throw New InvalidOperationException("boom")
                Return _ingestion.IngestSubmissionWorkbook(path, env, "pm@example.com")
            End Function)

        ' Hash mismatch counts as an invalid envelope and is skipped. A throwing ingest, and one
        ' where every row is rejected, both end as FailedAndArchived.
        Assert.Equal("SkippedInvalidEnvelope,SkippedInvalidEnvelope,SkippedInvalidEnvelope,SkippedInvalidEnvelope,FailedAndArchived,FailedAndArchived",
                     String.Join(",", results.Select(Function(r) r.Status)))
        Assert.Equal("Missing required sidecar JSON file.", results(0).Message)
        Assert.StartsWith("Invalid sidecar JSON format", results(1).Message)
        Assert.Equal("ResourceEmail is required.", results(2).Message)
        Assert.Equal("boom", results(4).Message)
        ' Every outcome in this test, skipped ones included, ends up under the failed folder.
        Assert.All(results, Sub(r) Assert.Contains(Path.Combine(_root, "failed"), r.WorkbookPath))
        Assert.True(File.Exists(results(5).WorkbookPath & ".ingestion.json"))
        ' The audit keeps finer reasons than the result statuses: missing sidecar, bad JSON or
        ' missing ResourceEmail, and hash mismatch are told apart.
        Assert.Equal({"FailedMissingSidecar", "FailedEnvelopeValidation", "FailedEnvelopeValidation", "FailedHashMismatch",
                      "FailedAndArchived", "FailedAndArchived"}, AuditStatuses())
    End Sub

    <Fact>
    Public Sub ProcessQueue_SkipsAWorkbookItCannotClaim()
        ' The claim tag makes the processing name 34 characters longer than the longest name the file system takes.
        Dim workbook = Submit(New String("w"c, 250) & ".csv", "ProjectName,TaskID", Nothing)

        ' When the claim fails, the workbook stays in incoming and the result reports it as
        ' already claimed.
        Dim result = Process().Single()

        Assert.Equal(TimesheetQueueStatus.SkippedAlreadyClaimed, result.Status)
        Assert.True(File.Exists(workbook))
    End Sub

    <Fact>
    Public Sub ProcessQueue_MarksPartlyIngestedWorkbooks()
        ' Row 1 falls back to the envelope owner, which matches, while row 2 names a different
        ' owner and is rejected. This gives a partial status.
        Submit("a.xlsx", "x", Envelope(Row("1"), Row("2", owner:="other@example.com")))

        Dim result = Process().Single()

        Assert.Equal(TimesheetQueueStatus.PartiallyIngestedAndArchived, result.Status)
        Assert.Contains(Path.Combine(_root, "processed"), result.WorkbookPath)
        ' The message counts all rows, then ingested rows, then rejected rows.
        Assert.Equal("Rows=2, Ingested=1, Rejected=1", result.Message)
    End Sub

    <Fact>
    Public Sub ProcessQueue_KeepsBothWorkbooksWhenNamesCollide()
        ' The same file name is submitted twice on the same day for the same PM. The second
        ' archive gets a distinct path, and the first file is not overwritten.
        Submit("a.xlsx", "first", Envelope(Row("1")))
        Dim first = Process().Single()
        Submit("a.xlsx", "second", Envelope(Row("1")))
        Dim second = Process().Single()

        Assert.NotEqual(first.WorkbookPath, second.WorkbookPath)
        Assert.Equal("second", File.ReadAllText(second.WorkbookPath))
    End Sub

    <Fact>
    Public Sub IngestSubmissionWorkbook_AuthorisesEachRowAgainstThePm()
        Dim workbook = Submit("a.xlsx", "x", Nothing)
        ' Row 1 resolves its owner through ProjectOwnerMap by project name. Row("") has an empty
        ' TaskId, the GUID-only row has no project name for the map lookup, and the TaskId-only
        ' row names no project at all.
        Dim env = Envelope(Row("1"), Row("2", owner:="other@example.com"), Row(""),
                           New TimesheetSubmissionTaskRow With {.ProjectGuid = "G1", .TaskGuid = "T1"},
                           New TimesheetSubmissionTaskRow With {.TaskId = "3"})
        env.ProjectOwnerIdentity = Nothing
        env.ProjectOwnerMap = New Dictionary(Of String, String) From {{"Alpha", " PM@Example.com "}}

        Dim result = _ingestion.IngestSubmissionWorkbook(workbook, env, "pm@example.com")

        Assert.Equal("Ingested,RejectedUnauthorized,RejectedValidation,RejectedValidation,RejectedValidation",
                     String.Join(",", result.TaskResults.Select(Function(t) t.Status)))
        Assert.Equal("Unable to resolve project owner identity for row authorization.", result.TaskResults(3).Message)
        Assert.Equal("ProjectGuid or ProjectName is required.", result.TaskResults(4).Message)
        Assert.Equal("Rows=5, Ingested=1, Rejected=4", result.Message)
    End Sub

    <Fact>
    Public Sub IngestSubmissionWorkbook_NeedsRowsAndANonEmptyFile()
        ' An empty CSV fails before any row is read. A non-empty workbook given an envelope with
        ' no rows fails for lack of task rows instead.
        Dim emptyCsv = Submit("empty.csv", "", Nothing)
        Dim noRows = Submit("a.xlsx", "x", Nothing)

        Assert.Equal("Workbook is empty.", _ingestion.IngestSubmissionWorkbook(emptyCsv, Envelope(), "pm").Message)
        Assert.StartsWith("No task rows were found. For .xlsx", _ingestion.IngestSubmissionWorkbook(noRows, Envelope(), "pm").Message)
        ' A path that was never written is reported as missing, rather than raising an exception.
        Assert.Equal("Workbook file does not exist.", _ingestion.IngestSubmissionWorkbook(noRows & ".gone", Envelope(), "pm").Message)
    End Sub
End Class
