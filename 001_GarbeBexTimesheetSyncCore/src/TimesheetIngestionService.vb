Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Checks a timesheet submission, gathers its task rows and decides, row by row, whether the given
''' project manager may ingest each one. IngestSubmissionWorkbook checks the path, the envelope and
''' the file first. BuildRows then takes rows from envelope.Rows when that list is non-empty,
''' otherwise parses a .csv file, otherwise yields none. Each row goes through EvaluateRow, which
''' requires project and task identifiers and then compares the owner found by ResolveExpectedOwner
''' with pmIdentity, both passed through NormalizeIdentity. A rejected row is recorded in the result
''' and does not stop the rows after it. All helpers are Shared and keep no state between calls.
''' </summary>
Public Class TimesheetIngestionService

''' <summary>
''' Each early check returns a result with only Message set and no task results. The order matters
''' because later steps read envelope fields and open the file.
''' </summary>
Public Function IngestSubmissionWorkbook(workbookPath As String, envelope As TimesheetSubmissionEnvelope, pmIdentity As String) As TimesheetIngestionResult
Dim result As New TimesheetIngestionResult()

If String.IsNullOrWhiteSpace(workbookPath) Then
result.Message = "Workbook path is required."
Return result
End If

If envelope Is Nothing Then
result.Message = "Submission envelope is required."
Return result
End If

' Repeats the checks that TimesheetQueueSyncService.TryReadEnvelope makes, so a direct call that
' does not go through the queue is held to the same rule.
If String.IsNullOrWhiteSpace(envelope.SubmissionId) OrElse String.IsNullOrWhiteSpace(envelope.ResourceEmail) Then
result.Message = "SubmissionId and ResourceEmail are required."
Return result
End If

If Not File.Exists(workbookPath) Then
result.Message = "Workbook file does not exist."
Return result
End If

Dim fileInfo As New FileInfo(workbookPath)
' This check runs before BuildRows, so a zero-byte file is refused even when envelope.Rows would
' have supplied every row.
If fileInfo.Length <= 0 Then
result.Message = "Workbook is empty."
Return result
End If

Dim rows As List(Of TimesheetSubmissionTaskRow) = BuildRows(workbookPath, envelope)

If rows.Count = 0 Then
' An empty list for .xlsx/.xlsm means the sidecar carried no Rows, because BuildRows never reads
' Excel content itself.
If IsExcelWorkbookExtension(workbookPath) Then
  result.Message = "No task rows were found. For .xlsx/.xlsm submissions, include row data in sidecar JSON using envelope.Rows (preferred path)."
Else
  result.Message = "No task rows were found in submission."
End If
Return result
End If

' Rows are evaluated one at a time in list order, and each produces exactly one task result,
' including rejections.
For Each row In rows
Dim taskResult As TimesheetTaskIngestionResult = EvaluateRow(row, envelope, pmIdentity)
result.TaskResults.Add(taskResult)
Next

' For example, 5 rows with 3 ingested and 2 rejected gives "Rows=5, Ingested=3, Rejected=2".
' Invariant culture keeps the digits independent of the machine locale.
result.Message = "Rows=" & result.TotalRows.ToString(CultureInfo.InvariantCulture) & ", Ingested=" & result.IngestedRows.ToString(CultureInfo.InvariantCulture) & ", Rejected=" & result.RejectedRows.ToString(CultureInfo.InvariantCulture)
Return result
End Function
    Private Shared Function EvaluateRow(row As TimesheetSubmissionTaskRow, envelope As TimesheetSubmissionEnvelope, pmIdentity As String) As TimesheetTaskIngestionResult
        ' Identifiers are copied before the null check, so a rejected row still reports what it
        ' had, and a null row reports empty strings.
        Dim result As New TimesheetTaskIngestionResult() With {
            .ProjectGuid = If(row?.ProjectGuid, String.Empty),
            .ProjectName = If(row?.ProjectName, String.Empty),
            .TaskGuid = If(row?.TaskGuid, String.Empty),
            .TaskId = If(row?.TaskId, String.Empty)
        }

        If row Is Nothing Then
            result.Status = TimesheetTaskIngestionStatus.RejectedValidation
            result.Message = "Row is missing."
            Return result
        End If

        ' Only one identifier from each pair is needed. For example, a row with ProjectName
        ' "Alpha" and a blank ProjectGuid passes.
        If String.IsNullOrWhiteSpace(row.ProjectGuid) AndAlso String.IsNullOrWhiteSpace(row.ProjectName) Then
            result.Status = TimesheetTaskIngestionStatus.RejectedValidation
            result.Message = "ProjectGuid or ProjectName is required."
            Return result
        End If

        If String.IsNullOrWhiteSpace(row.TaskGuid) AndAlso String.IsNullOrWhiteSpace(row.TaskId) Then
            result.Status = TimesheetTaskIngestionStatus.RejectedValidation
            result.Message = "TaskGuid or TaskId is required."
            Return result
        End If

        ' Ownership is checked only after the identifier checks pass, so a row missing identifiers
        ' is reported as a validation failure, never as unauthorized.
        Dim expectedOwnerIdentity As String = ResolveExpectedOwner(row, envelope)
        If String.IsNullOrWhiteSpace(expectedOwnerIdentity) Then
            result.Status = TimesheetTaskIngestionStatus.RejectedValidation
            result.Message = "Unable to resolve project owner identity for row authorization."
            Return result
        End If

        If Not String.Equals(NormalizeIdentity(expectedOwnerIdentity), NormalizeIdentity(pmIdentity), StringComparison.OrdinalIgnoreCase) Then
            result.Status = TimesheetTaskIngestionStatus.RejectedUnauthorized
            result.Message = "Current user is not the owner of this project row."
            Return result
        End If

        result.Status = TimesheetTaskIngestionStatus.Ingested
        result.Message = String.Empty
        Return result
    End Function

    ''' <summary>
    ''' Precedence is the row's own OwnerIdentity, then the map entry for the trimmed ProjectGuid,
    ''' then the entry for the trimmed ProjectName, then envelope.ProjectOwnerIdentity, then empty.
    ''' Key matching follows the map's own comparer.
    ''' </summary>
    Private Shared Function ResolveExpectedOwner(row As TimesheetSubmissionTaskRow, envelope As TimesheetSubmissionEnvelope) As String
        If row IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(row.OwnerIdentity) Then
            Return row.OwnerIdentity.Trim()
        End If

        If envelope IsNot Nothing AndAlso envelope.ProjectOwnerMap IsNot Nothing Then
            If row IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(row.ProjectGuid) Then
                Dim projectGuidKey As String = row.ProjectGuid.Trim()
                ' A key that is present with a null value returns empty and ends the search, so
                ' the row is rejected rather than falling back to the name or the envelope-wide
                ' owner.
                If envelope.ProjectOwnerMap.ContainsKey(projectGuidKey) Then
                    Return If(envelope.ProjectOwnerMap(projectGuidKey), String.Empty)
                End If
            End If

            If row IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(row.ProjectName) Then
                Dim projectNameKey As String = row.ProjectName.Trim()
                If envelope.ProjectOwnerMap.ContainsKey(projectNameKey) Then
                    Return If(envelope.ProjectOwnerMap(projectNameKey), String.Empty)
                End If
            End If
        End If

        Return If(envelope IsNot Nothing, If(envelope.ProjectOwnerIdentity, String.Empty), String.Empty)
    End Function

    ''' <summary>
    ''' A non-empty envelope.Rows wins even for a .csv file, and that same list is returned, so
    ''' evaluation reads the envelope's own row objects.
    ''' </summary>
    Private Shared Function BuildRows(workbookPath As String, envelope As TimesheetSubmissionEnvelope) As List(Of TimesheetSubmissionTaskRow)
        If envelope IsNot Nothing AndAlso envelope.Rows IsNot Nothing AndAlso envelope.Rows.Count > 0 Then
            Return envelope.Rows
        End If

        Dim extension As String = Path.GetExtension(workbookPath)
        If String.Equals(extension, ".csv", StringComparison.OrdinalIgnoreCase) Then
            Return ReadRowsFromCsv(workbookPath)
        End If

        ' Every other extension, .xlsx and .xlsm included, gives an empty list here.
        Return New List(Of TimesheetSubmissionTaskRow)()
    End Function

    Private Shared Function ReadRowsFromCsv(csvPath As String) As List(Of TimesheetSubmissionTaskRow)
        Dim rows As New List(Of TimesheetSubmissionTaskRow)()
        Dim lines As String() = File.ReadAllLines(csvPath)
        If lines.Length = 0 Then
            Return rows
        End If

        ' The first line is the header. Names are trimmed and matched case-insensitively, and for
        ' a duplicated header the first column wins.
        Dim headers As List(Of String) = SplitCsvLine(lines(0))
        Dim headerIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For index As Integer = 0 To headers.Count - 1
            Dim key As String = headers(index).Trim()
            If Not headerIndex.ContainsKey(key) Then
                headerIndex.Add(key, index)
            End If
        Next

        ' Only whitespace-only lines are skipped. A line of empty cells still becomes a row and is
        ' rejected later by EvaluateRow.
        For lineIndex As Integer = 1 To lines.Length - 1
            If String.IsNullOrWhiteSpace(lines(lineIndex)) Then
                Continue For
            End If

            Dim values As List(Of String) = SplitCsvLine(lines(lineIndex))
            Dim newRow As New TimesheetSubmissionTaskRow()
            newRow.ProjectGuid = GetCsvValue(values, headerIndex, "ProjectGuid")
            newRow.ProjectName = GetCsvValue(values, headerIndex, "ProjectName")
            newRow.TaskGuid = GetCsvValue(values, headerIndex, "TaskGuid")
            newRow.TaskId = GetCsvValue(values, headerIndex, "TaskID", "TaskId")
            ' Alternatives are tried in the listed order, so ProjectOwnerIdentity is preferred
            ' over OwnerIdentity when both columns exist.
            newRow.OwnerIdentity = GetCsvValue(values, headerIndex, "ProjectOwnerIdentity", "OwnerIdentity")
            rows.Add(newRow)
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Returns the trimmed value for the first listed header whose column exists on this line. A
    ''' line shorter than the header falls through to the next alternative, then to empty.
    ''' </summary>
    Private Shared Function GetCsvValue(values As List(Of String), headerIndex As Dictionary(Of String, Integer), ParamArray possibleHeaders As String()) As String
        For Each header In possibleHeaders
            Dim index As Integer
            If headerIndex.TryGetValue(header, index) Then
                If index >= 0 AndAlso index < values.Count Then
                    Return values(index).Trim()
                End If
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Splits on commas outside quotes and drops the quote marks; a doubled quote inside quotes
    ''' becomes one literal quote. For example, a,"b,""c""",d gives a, then b,"c", then d. Spaces
    ''' around fields are kept here and trimmed by GetCsvValue.
    ''' </summary>
    Private Shared Function SplitCsvLine(line As String) As List(Of String)
        Dim values As New List(Of String)()
        Dim builder As New StringBuilder()
        Dim inQuotes As Boolean = False

        For index As Integer = 0 To line.Length - 1
            Dim current As Char = line.Chars(index)
            If current = """"c Then
                If inQuotes AndAlso index + 1 < line.Length AndAlso line.Chars(index + 1) = """"c Then
                    builder.Append(""""c)
                    index += 1
                Else
                    inQuotes = Not inQuotes
                End If
            ElseIf current = ","c AndAlso Not inQuotes Then
                values.Add(builder.ToString())
                builder.Clear()
            Else
                builder.Append(current)
            End If
        Next

        ' The last field is added after the loop, so N unquoted commas always give N+1 values, and
        ' an empty line gives one empty value.
        values.Add(builder.ToString())
        Return values
    End Function

    ''' <summary>
    ''' Null or whitespace becomes empty, so it can never equal a non-blank owner.
    ''' </summary>
    Private Shared Function NormalizeIdentity(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Return value.Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Only .xlsx and .xlsm count, compared without regard to case; .csv and everything else return
    ''' False.
    ''' </summary>
    Private Shared Function IsExcelWorkbookExtension(workbookPath As String) As Boolean
        Dim extension As String = Path.GetExtension(workbookPath)
        Return String.Equals(extension, ".xlsx", StringComparison.OrdinalIgnoreCase) OrElse
   String.Equals(extension, ".xlsm", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
