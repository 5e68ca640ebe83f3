Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Runs one pass over a folder-based work queue, moving each workbook and its sidecar JSON from
''' incoming through processing into processed or failed, and recording the outcome. ProcessQueue
''' claims a workbook by renaming it into processing with a fresh GUID prefix. It then claims the
''' sidecar, validates the envelope, compares the workbook's SHA-256 when the envelope gives one,
''' and hands both files to the ingestWorkbook callback. Archive folders are grouped by UTC day and
''' sanitized PM identity, and clashing names get a numeric suffix. Every outcome except a lost
''' claim appends one JSON line to the audit file in manifest, and each workbook found adds one
''' entry to the returned list.
''' </summary>
Public Class TimesheetQueueSyncService

''' <summary>
''' Throws only for a blank root or a null callback. Exceptions thrown by the callback are caught
''' and become a failure entry instead.
''' </summary>
Public Function ProcessQueue(queueRootDirectory As String,
           pmIdentity As String,
           ingestWorkbook As Func(Of String, TimesheetSubmissionEnvelope, TimesheetIngestionResult)) As List(Of TimesheetQueueResult)
If String.IsNullOrWhiteSpace(queueRootDirectory) Then
Throw New ArgumentException("Queue root directory is required.", NameOf(queueRootDirectory))
End If

If ingestWorkbook Is Nothing Then
Throw New ArgumentNullException(NameOf(ingestWorkbook))
End If

Dim incomingDirectory As String = Path.Combine(queueRootDirectory, "incoming")
Dim processingDirectory As String = Path.Combine(queueRootDirectory, "processing")
Dim processedDirectory As String = Path.Combine(queueRootDirectory, "processed")
Dim failedDirectory As String = Path.Combine(queueRootDirectory, "failed")
Dim manifestDirectory As String = Path.Combine(queueRootDirectory, "manifest")

' CreateDirectory does nothing when the folder already exists, so repeated runs on the same root
' work.
Directory.CreateDirectory(incomingDirectory)
Directory.CreateDirectory(processingDirectory)
Directory.CreateDirectory(processedDirectory)
Directory.CreateDirectory(failedDirectory)
Directory.CreateDirectory(manifestDirectory)

' The identity becomes a folder name. Characters other than word characters, '-', '.' and '@'
' become '_', for example "corp\pm1" becomes "corp_pm1", and a blank identity falls back to
' "unknown-pm".
Dim sanitizedPmIdentity As String = SanitizePathSegment(pmIdentity)
If String.IsNullOrWhiteSpace(sanitizedPmIdentity) Then
sanitizedPmIdentity = "unknown-pm"
End If

Dim results As New List(Of TimesheetQueueResult)()
' The file list is taken once, so files that arrive during the pass wait for the next run.
Dim workbooks As List(Of String) = GetIncomingWorkbooks(incomingDirectory)

For Each workbookPath In workbooks
Dim workbookFileName As String = Path.GetFileName(workbookPath)
' The sidecar is expected at the workbook's full name plus ".json", for example "week.xlsx.json".
Dim sidecarPath As String = workbookPath & ".json"
Dim claimTag As String = Guid.NewGuid().ToString("N", CultureInfo.InvariantCulture)
' The GUID prefix keeps processing names distinct even for same-named workbooks, and the original
' name stays recoverable after the "__".
Dim processingWorkbookPath As String = Path.Combine(processingDirectory, claimTag & "__" & workbookFileName)
Dim processingSidecarPath As String = processingWorkbookPath & ".json"

' The move is the claim: once one processor has moved the file out of incoming, another's move
' fails and is reported as already claimed, with no audit line.
If Not TryMove(workbookPath, processingWorkbookPath) Then
  results.Add(New TimesheetQueueResult(workbookPath, sidecarPath, TimesheetQueueStatus.SkippedAlreadyClaimed, "Workbook already claimed by another processor."))
  Continue For
End If
' Only the workbook is archived here, since there is no sidecar to move.
If Not File.Exists(sidecarPath) Then
  Dim missingFailedPath As String = BuildDestinationPath(failedDirectory, sanitizedPmIdentity, workbookFileName)
  File.Move(processingWorkbookPath, missingFailedPath)
  Dim missingMessage As String = "Missing required sidecar JSON file."
  AppendAudit(manifestDirectory,
        CreateAuditRecord(sanitizedPmIdentity,
                workbookFileName,
                missingFailedPath,
                Nothing,
                "FailedMissingSidecar",
                missingMessage))
  results.Add(New TimesheetQueueResult(missingFailedPath, sidecarPath, TimesheetQueueStatus.SkippedInvalidEnvelope, missingMessage))
  Continue For
End If

' When this move fails, the sidecar stays in incoming while the workbook goes to failed.
If Not TryMove(sidecarPath, processingSidecarPath) Then
  Dim sidecarClaimFailedPath As String = BuildDestinationPath(failedDirectory, sanitizedPmIdentity, workbookFileName)
  File.Move(processingWorkbookPath, sidecarClaimFailedPath)
  Dim claimFailMessage As String = "Sidecar could not be claimed."
  AppendAudit(manifestDirectory,
        CreateAuditRecord(sanitizedPmIdentity,
                workbookFileName,
                sidecarClaimFailedPath,
                Nothing,
                "FailedSidecarClaim",
                claimFailMessage))
  results.Add(New TimesheetQueueResult(sidecarClaimFailedPath, sidecarPath, TimesheetQueueStatus.SkippedInvalidEnvelope, claimFailMessage))
  Continue For
End If

Dim envelope As TimesheetSubmissionEnvelope = Nothing
Dim envelopeError As String = String.Empty
If Not TryReadEnvelope(processingSidecarPath, envelope, envelopeError) Then
  Dim invalidFailedPath As String = BuildDestinationPath(failedDirectory, sanitizedPmIdentity, workbookFileName)
  ' From here on the sidecar is archived as the workbook's final path plus ".json", so a suffixed
  ' workbook keeps its matching pair.
  Dim invalidSidecarFailedPath As String = invalidFailedPath & ".json"
  File.Move(processingWorkbookPath, invalidFailedPath)
  File.Move(processingSidecarPath, invalidSidecarFailedPath)
  AppendAudit(manifestDirectory,
        CreateAuditRecord(sanitizedPmIdentity,
                workbookFileName,
                invalidFailedPath,
                Nothing,
                "FailedEnvelopeValidation",
                envelopeError))
  results.Add(New TimesheetQueueResult(invalidFailedPath, invalidSidecarFailedPath, TimesheetQueueStatus.SkippedInvalidEnvelope, envelopeError))
  Continue For
End If

' The hash is always computed, even when the envelope gives none, so later audit lines carry it.
' The comparison trims and ignores case, so uppercase hex in the sidecar still matches.
Dim workbookSha256 As String = ComputeSha256(processingWorkbookPath)
If Not String.IsNullOrWhiteSpace(envelope.ContentSha256) Then
  If Not String.Equals(envelope.ContentSha256.Trim(), workbookSha256, StringComparison.OrdinalIgnoreCase) Then
    Dim hashFailPath As String = BuildDestinationPath(failedDirectory, sanitizedPmIdentity, workbookFileName)
    Dim hashSidecarFailPath As String = hashFailPath & ".json"
    File.Move(processingWorkbookPath, hashFailPath)
    File.Move(processingSidecarPath, hashSidecarFailPath)
    Dim hashErrorMessage As String = "Content SHA256 mismatch between workbook and sidecar."
    AppendAudit(manifestDirectory,
          CreateAuditRecord(sanitizedPmIdentity,
                  workbookFileName,
                  hashFailPath,
                  envelope,
                  "FailedHashMismatch",
                  hashErrorMessage,
                  workbookSha256))
    results.Add(New TimesheetQueueResult(hashFailPath, hashSidecarFailPath, TimesheetQueueStatus.SkippedInvalidEnvelope, hashErrorMessage))
    Continue For
  End If
End If

Dim ingestMessage As String = String.Empty
Dim ingestionResult As TimesheetIngestionResult = Nothing
Dim hadPartialSuccess As Boolean = False
Dim ok As Boolean
' Success means at least one row was ingested. For example, 3 ingested and 1 rejected archives as
' partially ingested, 4 and 0 as fully ingested, and 0 ingested goes to failed.
Try
  ingestionResult = ingestWorkbook(processingWorkbookPath, envelope)
  If ingestionResult Is Nothing Then
    ok = False
    ingestMessage = "Ingestion callback returned no result."
  Else
    ok = ingestionResult.IngestedRows > 0
    hadPartialSuccess = ingestionResult.IngestedRows > 0 AndAlso ingestionResult.RejectedRows > 0
    ingestMessage = If(ingestionResult.Message, String.Empty)
  End If
Catch ex As Exception
  ok = False
  ingestMessage = ex.Message
End Try

If ok Then
  Dim processedPath As String = BuildDestinationPath(processedDirectory, sanitizedPmIdentity, workbookFileName)
  Dim processedSidecarPath As String = processedPath & ".json"
  File.Move(processingWorkbookPath, processedPath)
  File.Move(processingSidecarPath, processedSidecarPath)
  ' Writes the row-level result beside the archived workbook as its name plus ".ingestion.json".
  WriteIngestionResultArtifact(processedPath, ingestionResult)
  Dim resultStatus As TimesheetQueueStatus = If(hadPartialSuccess, TimesheetQueueStatus.PartiallyIngestedAndArchived, TimesheetQueueStatus.IngestedAndArchived)
  Dim auditStatus As String = If(hadPartialSuccess, "PartiallyIngestedAndArchived", "IngestedAndArchived")
  AppendAudit(manifestDirectory,
        CreateAuditRecord(sanitizedPmIdentity,
                workbookFileName,
                processedPath,
                envelope,
                auditStatus,
                ingestMessage,
                workbookSha256))
  results.Add(New TimesheetQueueResult(processedPath, processedSidecarPath, resultStatus, ingestMessage))
  Continue For
End If

' Reached for a null result, zero ingested rows or a callback exception. With a null result,
' WriteIngestionResultArtifact writes nothing.
Dim failedPath As String = BuildDestinationPath(failedDirectory, sanitizedPmIdentity, workbookFileName)
Dim failedSidecarPath As String = failedPath & ".json"
File.Move(processingWorkbookPath, failedPath)
File.Move(processingSidecarPath, failedSidecarPath)
WriteIngestionResultArtifact(failedPath, ingestionResult)
AppendAudit(manifestDirectory,
      CreateAuditRecord(sanitizedPmIdentity,
              workbookFileName,
              failedPath,
              envelope,
              "FailedAndArchived",
              ingestMessage,
              workbookSha256))
results.Add(New TimesheetQueueResult(failedPath, failedSidecarPath, TimesheetQueueStatus.FailedAndArchived, ingestMessage))
Next

Return results
End Function
    ''' <summary>
    ''' Only top-level files matching these three patterns are taken. A case-insensitive sort gives
    ''' one fixed processing order across all extensions.
    ''' </summary>
    Private Shared Function GetIncomingWorkbooks(incomingDirectory As String) As List(Of String)
        Dim workbooks As New List(Of String)()
        workbooks.AddRange(Directory.GetFiles(incomingDirectory, "*.xlsx", SearchOption.TopDirectoryOnly))
        workbooks.AddRange(Directory.GetFiles(incomingDirectory, "*.xlsm", SearchOption.TopDirectoryOnly))
        workbooks.AddRange(Directory.GetFiles(incomingDirectory, "*.csv", SearchOption.TopDirectoryOnly))
        workbooks.Sort(StringComparer.OrdinalIgnoreCase)
        Return workbooks
    End Function

    ''' <summary>
    ''' Only I/O and access errors become False; any other exception from File.Move propagates to
    ''' the caller.
    ''' </summary>
    Private Shared Function TryMove(sourcePath As String, destinationPath As String) As Boolean
        Try
            File.Move(sourcePath, destinationPath)
            Return True
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds base\yyyyMMdd\pm\fileName using the UTC day at the moment of the call, and creates
    ''' the folder as needed.
    ''' </summary>
    Private Shared Function BuildDestinationPath(baseDirectory As String, pmIdentity As String, fileName As String) As String
        Dim destinationDirectory As String = Path.Combine(baseDirectory, DateTime.UtcNow.ToString("yyyyMMdd", CultureInfo.InvariantCulture), pmIdentity)
        Directory.CreateDirectory(destinationDirectory)
        Return GetUniquePath(destinationDirectory, fileName)
    End Function

    ''' <summary>
    ''' Adds _1, _2 and so on before the extension until the name is free, so "week.xlsx" becomes
    ''' "week_1.xlsx". Only the workbook name is tested, because sidecar and artifact names are
    ''' derived from it.
    ''' </summary>
    Private Shared Function GetUniquePath(directoryPath As String, fileName As String) As String
        Dim fileStem As String = Path.GetFileNameWithoutExtension(fileName)
        Dim extension As String = Path.GetExtension(fileName)
        Dim candidate As String = Path.Combine(directoryPath, fileName)
        Dim suffix As Integer = 1
        While File.Exists(candidate)
            candidate = Path.Combine(directoryPath, fileStem & "_" & suffix.ToString(CultureInfo.InvariantCulture) & extension)
            suffix += 1
        End While
        Return candidate
    End Function

    ''' <summary>
    ''' The outputs are reset first, so every False return leaves envelope as Nothing. A JSON null
    ''' literal deserializes to Nothing and is reported as empty.
    ''' </summary>
    Private Shared Function TryReadEnvelope(sidecarPath As String, ByRef envelope As TimesheetSubmissionEnvelope, ByRef errorMessage As String) As Boolean
        envelope = Nothing
        errorMessage = String.Empty

        Try
            Dim json As String = File.ReadAllText(sidecarPath, Encoding.UTF8)
            envelope = JsonSerializer.Deserialize(Of TimesheetSubmissionEnvelope)(json)
        Catch ex As Exception
            errorMessage = "Invalid sidecar JSON format: " & ex.Message
            Return False
        End Try

        If envelope Is Nothing Then
            errorMessage = "Sidecar JSON is empty."
            Return False
        End If

        If String.IsNullOrWhiteSpace(envelope.SubmissionId) Then
            errorMessage = "SubmissionId is required."
            Return False
        End If

        If String.IsNullOrWhiteSpace(envelope.ResourceEmail) Then
            errorMessage = "ResourceEmail is required."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns lowercase hex of 64 characters, two per hash byte.
    ''' </summary>
    Private Shared Function ComputeSha256(filePath As String) As String
        Using sha As SHA256 = SHA256.Create()
            Using stream As FileStream = File.OpenRead(filePath)
                Dim hash As Byte() = sha.ComputeHash(stream)
                Dim builder As New StringBuilder(hash.Length * 2)
                For Each value In hash
                    builder.Append(value.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return builder.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Without an envelope, SubmissionId and ResourceEmail are blank. When no hash is passed, it is
    ''' computed from the archived file if that file exists, so early failures still record one.
    ''' </summary>
    Private Shared Function CreateAuditRecord(pmIdentity As String,
                          workbookFileName As String,
                          workbookPath As String,
                          envelope As TimesheetSubmissionEnvelope,
                          status As String,
                          message As String,
                          Optional workbookSha256 As String = "") As TimesheetIngestionAuditRecord
        Dim submissionId As String = String.Empty
        Dim resourceEmail As String = String.Empty
        If envelope IsNot Nothing Then
            submissionId = If(envelope.SubmissionId, String.Empty)
            resourceEmail = If(envelope.ResourceEmail, String.Empty)
        End If

        If String.IsNullOrWhiteSpace(workbookSha256) AndAlso File.Exists(workbookPath) Then
            workbookSha256 = ComputeSha256(workbookPath)
        End If

        Return New TimesheetIngestionAuditRecord() With {
    .ProcessedUtc = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture),
    .SubmissionId = submissionId,
    .ResourceEmail = resourceEmail,
    .PmIdentity = pmIdentity,
    .WorkbookFileName = workbookFileName,
    .WorkbookSha256 = workbookSha256,
    .Status = status,
    .Message = message
}
    End Function

    ''' <summary>
    ''' Each record is one JSON object per line. The SyncLock on the type serializes appends only
    ''' among threads of this process.
    ''' </summary>
    Private Shared Sub AppendAudit(manifestDirectory As String, record As TimesheetIngestionAuditRecord)
        Dim auditPath As String = Path.Combine(manifestDirectory, "timesheet-ingestion-audit.jsonl")
        Dim line As String = JsonSerializer.Serialize(record)
        SyncLock GetType(TimesheetQueueSyncService)
            File.AppendAllText(auditPath, line & Environment.NewLine, Encoding.UTF8)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A null result or a blank path writes nothing. An existing file at the path is overwritten.
    ''' </summary>
    Private Shared Sub WriteIngestionResultArtifact(workbookPath As String, result As TimesheetIngestionResult)
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(workbookPath) Then
            Return
        End If

        Dim resultPath As String = workbookPath & ".ingestion.json"
        Dim options As New JsonSerializerOptions() With {.WriteIndented = True}
        Dim json As String = JsonSerializer.Serialize(result, options)
        File.WriteAllText(resultPath, json, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Trims first, then replaces each character outside \w, '-', '.' and '@' with '_'. In .NET, \w
    ''' includes Unicode letters, digits and underscore.
    ''' </summary>
    Private Shared Function SanitizePathSegment(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim result As String = value.Trim()
        result = Regex.Replace(result, "[^\w\-.@]", "_")
        Return result
    End Function

End Class
