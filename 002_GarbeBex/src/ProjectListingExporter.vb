' Copies summary figures from a Microsoft Project plan into a row keyed by project name on the
' Projects sheet of ProjectListing.xlsx, driving Excel through COM automation. The whole open,
' edit and save sequence runs while an exclusive lock file next to the workbook is held. An
' IOException from locking or writing causes one retry after a second. A second failure becomes an
' IOException carrying recovery steps. Work, remaining and actual work are read from the project
' summary task and converted to hours, and every COM object is released in the Finally block even
' when the export fails.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel
Imports MSP = Microsoft.Office.Interop.MSProject

' Upserts one row per project into the shared ProjectListing.xlsx file.
Public Class ProjectListingExporter
    ''' <summary>
    ''' Passes True so that a failed attempt is retried once internally before any error reaches the
    ''' caller.
    ''' </summary>
    Public Sub UpsertProjectSummary(ByVal project As MSP.Project, ByVal repositoryRoot As String)
        UpsertProjectSummaryInternal(project, repositoryRoot, True)
    End Sub

    ''' <summary>
    ''' The retry call passes False for allowAutoRecovery, so recursion stops after one extra
    ''' attempt.
    ''' </summary>
    Private Sub UpsertProjectSummaryInternal(ByVal project As MSP.Project, ByVal repositoryRoot As String, ByVal allowAutoRecovery As Boolean)
        If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))
        If String.IsNullOrWhiteSpace(repositoryRoot) Then Throw New ArgumentException("Repository root is required.", NameOf(repositoryRoot))
        ' Creating the folder first lets both the lock file and SaveAs succeed on an empty
        ' repository.
        If Not Directory.Exists(repositoryRoot) Then Directory.CreateDirectory(repositoryRoot)

        Dim listingPath As String = Path.Combine(repositoryRoot, "ProjectListing.xlsx")
        Try
            ' The Using disposes the lock stream before the outer Catch runs, so the retry below
            ' can acquire the same lock again. The lock file itself stays on disk; only its open
            ' handle is the lock.
            Using RepositoryExportFileLock.Acquire(listingPath & ".lock", TimeSpan.FromSeconds(30))
                Dim excelApp As Excel.Application = Nothing
                Dim workbook As Excel.Workbook = Nothing
                Dim worksheet As Excel.Worksheet = Nothing

                Try
                    excelApp = New Excel.Application()
                    ' With alerts off, SaveAs over the existing listing and any other prompt
                    ' cannot block the invisible Excel instance.
                    excelApp.DisplayAlerts = False

                    If File.Exists(listingPath) Then
                        workbook = excelApp.Workbooks.Open(listingPath)
                    Else
                        workbook = excelApp.Workbooks.Add()
                    End If

                    ' Headers are rewritten on every run, so row 1 always matches the column order
                    ' written below.
                    worksheet = GetOrCreateProjectsWorksheet(workbook)
                    EnsureHeaders(worksheet)

                    ' The row key is the file name without extension and is compared
                    ' case-insensitively. Two plans with the same name in different folders
                    ' therefore share one row.
                    Dim projectName As String = Path.GetFileNameWithoutExtension(project.Name)
                    If String.IsNullOrWhiteSpace(projectName) Then projectName = "NewProject"
                    Dim projectFile As String = SafeToString(project.FullName)

                    Dim projectStart As String = SafeDateText(project.ProjectStart)
                    Dim projectFinish As String = SafeDateText(project.ProjectFinish)
                    Dim statusDate As String = SafeDateText(project.StatusDate)

                    Dim projectSummaryTask As MSP.Task = Nothing
                    ' Reading the summary task can throw. The error is swallowed and the four
                    ' figures stay at 0.
                    Try
                        projectSummaryTask = project.ProjectSummaryTask
                    Catch
                    End Try

                    Dim percentComplete As Double = 0.0
                    Dim workHours As Double = 0.0
                    Dim remainingWorkHours As Double = 0.0
                    Dim actualWorkHours As Double = 0.0

                    If projectSummaryTask IsNot Nothing Then
                        percentComplete = SafeToDouble(projectSummaryTask.PercentComplete)
                        workHours = ParseDurationToHours(projectSummaryTask.Work)
                        remainingWorkHours = ParseDurationToHours(projectSummaryTask.RemainingWork)
                        actualWorkHours = ParseDurationToHours(projectSummaryTask.ActualWork)
                    End If

                    ' The export time is recorded in UTC with a literal Z, independent of the
                    ' machine's culture.
                    Dim dataAsOfUtc As String = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)

                    ' Upsert row by ProjectName.
                    Dim targetRow As Integer = FindProjectRow(worksheet, projectName)
                    ' Columns 1 to 10 must stay in the same order as EnsureHeaders, or values land
                    ' under the wrong headings.
                    worksheet.Cells(targetRow, 1) = projectName
                    worksheet.Cells(targetRow, 2) = projectFile
                    worksheet.Cells(targetRow, 3) = projectStart
                    worksheet.Cells(targetRow, 4) = projectFinish
                    worksheet.Cells(targetRow, 5) = statusDate
                    worksheet.Cells(targetRow, 6) = percentComplete
                    worksheet.Cells(targetRow, 7) = workHours
                    worksheet.Cells(targetRow, 8) = remainingWorkHours
                    worksheet.Cells(targetRow, 9) = actualWorkHours
                    worksheet.Cells(targetRow, 10) = dataAsOfUtc

                    ' The table is sized after the row is written, so a newly appended row falls
                    ' inside it.
                    CreateOrRefreshTable(worksheet)
                    worksheet.Columns("A:J").AutoFit()

                    ' SaveAs to the same path overwrites an opened file and gives a new workbook
                    ' its first save.
                    workbook.SaveAs(listingPath)
                    workbook.Close(False)
                    excelApp.Quit()

                Catch
                    ' On failure the workbook is closed unsaved and Excel quits before the
                    ' exception is rethrown to the recovery handler.
                    CloseWorkbookAndQuit(workbook, excelApp)
                    Throw
                Finally
                    ' References are released from innermost to outermost object.
                    If worksheet IsNot Nothing AndAlso Marshal.IsComObject(worksheet) Then Marshal.FinalReleaseComObject(worksheet)
                    If workbook IsNot Nothing AndAlso Marshal.IsComObject(workbook) Then Marshal.FinalReleaseComObject(workbook)
                    If excelApp IsNot Nothing AndAlso Marshal.IsComObject(excelApp) Then Marshal.FinalReleaseComObject(excelApp)
                End Try
            End Using
        Catch ex As IOException
            ' Sleeping lets another writer finish before the single retry.
            If allowAutoRecovery Then
                Thread.Sleep(1000)
                UpsertProjectSummaryInternal(project, repositoryRoot, False)
            Else
                ' The original IOException is kept as the inner exception.
                Throw RepositoryExportFileLock.CreateRecoveryException("ProjectListing.xlsx", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A sheet named "projects" in any letter case is reused rather than duplicated.
    ''' </summary>
    Private Shared Function GetOrCreateProjectsWorksheet(ByVal workbook As Excel.Workbook) As Excel.Worksheet
        For Each sheet As Excel.Worksheet In workbook.Worksheets
            If String.Equals(sheet.Name, "Projects", StringComparison.OrdinalIgnoreCase) Then
                Return sheet
            End If
        Next

        Dim created As Excel.Worksheet = CType(workbook.Worksheets.Add(), Excel.Worksheet)
        created.Name = "Projects"
        Return created
    End Function

    Private Shared Sub EnsureHeaders(ByVal worksheet As Excel.Worksheet)
        worksheet.Cells(1, 1) = "ProjectName"
        worksheet.Cells(1, 2) = "ProjectFile"
        worksheet.Cells(1, 3) = "ProjectStart"
        worksheet.Cells(1, 4) = "ProjectFinish"
        worksheet.Cells(1, 5) = "StatusDate"
        worksheet.Cells(1, 6) = "PercentComplete"
        worksheet.Cells(1, 7) = "Work"
        worksheet.Cells(1, 8) = "RemainingWork"
        worksheet.Cells(1, 9) = "ActualWork"
        worksheet.Cells(1, 10) = "DataAsOfUtc"
    End Sub

    ''' <summary>
    ''' Returns the row to overwrite or append. For example, with a last used row of 5 and no name
    ''' match, the result is 6. With only the header row present, lastRow is 1 and row 2 is
    ''' returned.
    ''' </summary>
    Private Shared Function FindProjectRow(ByVal worksheet As Excel.Worksheet, ByVal projectName As String) As Integer
        Dim lastRow As Integer = GetLastUsedRow(worksheet)
        If lastRow < 2 Then
            Return 2
        End If

        For rowIndex As Integer = 2 To lastRow
            ' Column A is read through SafeToString, so blank cells compare as empty and
            ' surrounding spaces are ignored.
            Dim existing As String = SafeToString(worksheet.Cells(rowIndex, 1).Value2)
            If String.Equals(existing, projectName, StringComparison.OrdinalIgnoreCase) Then
                Return rowIndex
            End If
        Next

        Return lastRow + 1
    End Function

    Private Shared Function GetLastUsedRow(ByVal worksheet As Excel.Worksheet) As Integer
        ' The last-cell lookup can point below the real data when cells were once used and
        ' cleared, so a search may scan blank rows and append after them. Math.Max keeps the
        ' result at 1 or more.
        Dim lastCell As Excel.Range = worksheet.Cells.SpecialCells(Excel.XlCellType.xlCellTypeLastCell)
        Return Math.Max(1, lastCell.Row)
    End Function

    Private Shared Sub CreateOrRefreshTable(ByVal worksheet As Excel.Worksheet)
        Dim lastRow As Integer = GetLastUsedRow(worksheet)
        ' When the sheet has no data rows there is nothing to cover, so no table is created.
        If lastRow < 2 Then Return

        Dim dataRange As Excel.Range = worksheet.Range("A1", "J" & lastRow.ToString(CultureInfo.InvariantCulture))

        Dim existingTable As Excel.ListObject = Nothing
        For Each listObject As Excel.ListObject In worksheet.ListObjects
            If String.Equals(listObject.Name, "tblProjectListing", StringComparison.OrdinalIgnoreCase) Then
                existingTable = listObject
                Exit For
            End If
        Next

        If existingTable IsNot Nothing Then
            ' An existing table is stretched to A1:J{lastRow} instead of being recreated, which
            ' keeps its name.
            existingTable.Resize(dataRange)
            existingTable.TableStyle = "TableStyleMedium2"
        Else
            ' xlYes makes row 1 the table's header row rather than data.
            Dim listObj As Excel.ListObject = worksheet.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, dataRange, , Excel.XlYesNoGuess.xlYes)
            listObj.Name = "tblProjectListing"
            listObj.TableStyle = "TableStyleMedium2"
        End If
    End Sub

    Private Shared Function SafeToString(ByVal value As Object) As String
        If value Is Nothing Then Return String.Empty
        ' Trimming lets values with stray spaces still match in FindProjectRow.
        Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function SafeDateText(ByVal value As Object) As String
        Try
            If value Is Nothing Then Return String.Empty
            ' Any value CDate cannot convert yields an empty cell instead of an error.
            Return CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Function SafeToDouble(ByVal value As Object) As Double
        Try
            ' Nothing converts to 0, and unconvertible values also fall back to 0.
            Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Takes the first number in the text and treats it as hours if the text contains an "h"
    ''' anywhere, otherwise as minutes. For example, "12.5h" gives 12.5, "1,5 hrs" gives 1.5, and
    ''' 480 gives 480 / 60 = 8. Results are rounded to two decimals.
    ''' </summary>
    Private Shared Function ParseDurationToHours(ByVal value As Object) As Double
        If value Is Nothing Then Return 0.0

        Dim raw As String = SafeToString(value).ToLowerInvariant()
        If String.IsNullOrWhiteSpace(raw) Then Return 0.0

        Dim match As Match = Regex.Match(raw, "-?\d+([.,]\d+)?")
        If Not match.Success Then Return 0.0

        ' A decimal comma becomes a point so that the invariant-culture parse accepts it.
        Dim numberText As String = match.Value.Replace(",", ".")
        Dim amount As Double
        If Not Double.TryParse(numberText, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, amount) Then
            Return 0.0
        End If

        If raw.Contains("h") Then
            Return Math.Round(amount, 2)
        End If

        Return Math.Round(amount / 60.0, 2)
    End Function
End Class

Friend NotInheritable Class RepositoryExportFileLock
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Polls every 250 ms for an exclusive handle on the lock file. At least one attempt is made
    ''' even with a zero timeout. The caller owns the returned stream and must dispose it to release
    ''' the lock.
    ''' </summary>
    Public Shared Function Acquire(ByVal lockPath As String, ByVal timeout As TimeSpan) As FileStream
        Dim started As DateTime = DateTime.UtcNow

        While True
            Try
                ' FileShare.None makes any second opener fail with IOException or
                ' UnauthorizedAccessException. Both exceptions are swallowed so the loop keeps
                ' waiting.
                Return New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try

            If (DateTime.UtcNow - started) >= timeout Then
                ' Raising an IOException here lets the exporter's recovery handler treat a lock
                ' timeout like any other sharing failure.
                Throw New IOException("Timed out waiting for an exclusive lock on export file: " & lockPath)
            End If

            Thread.Sleep(250)
        End While
    End Function

    ''' <summary>
    ''' The shared file name is inserted into the text, and each step is placed on its own line with
    ''' CRLF.
    ''' </summary>
    Public Shared Function BuildRecoveryInstruction(ByVal sharedFileName As String) As String
        Return "Recovery steps:" & vbCrLf &
               "1) Wait 10-30 seconds and retry." & vbCrLf &
               "2) Refresh/download the latest shared file ('" & sharedFileName & "')." & vbCrLf &
               "3) Re-open the project or item and retry save/export." & vbCrLf &
               "4) If it keeps failing, ask an admin to verify no stale checkout/lock remains."
    End Function

    Public Shared Function CreateRecoveryException(ByVal sharedFileName As String, ByVal innerException As Exception) As IOException
        Dim message As String = "Unable to complete update for shared file '" & sharedFileName & "' due to concurrent access." & vbCrLf &
                               BuildRecoveryInstruction(sharedFileName)
        ' Returns rather than throws, so the caller decides where the exception is raised.
        Return New IOException(message, innerException)
    End Function
End Class

''' <summary>
''' Closes the workbook unsaved and quits Excel, each only if it was created and ignoring a failure
''' of either, so an export that fails part way leaves no hidden Excel running.
''' </summary>
Friend Module ExcelExportCleanup
    ''' <summary>
    ''' The caller's Finally still releases the COM references after this call.
    ''' </summary>
    Friend Sub CloseWorkbookAndQuit(workbook As Excel.Workbook, excelApp As Excel.Application)
        Try
            If workbook IsNot Nothing Then workbook.Close(False)
        Catch
        End Try
        Try
            If excelApp IsNot Nothing Then excelApp.Quit()
        Catch
        End Try
    End Sub
End Module
