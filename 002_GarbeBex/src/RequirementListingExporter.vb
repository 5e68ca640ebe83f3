' Writes one project's requirement tasks into a shared Excel workbook, ProjectRequirements.xlsx,
' in the repository folder, replacing any rows that project wrote before. It holds a lock file for
' the whole Excel session. Inside the lock it opens or creates the workbook, finds or adds the
' Requirements sheet, rewrites the header row, deletes the project's old rows bottom-up, and
' appends one row per task whose Text1 is "Requirement". The table tblProjectRequirements is then
' stretched over the data, the workbook is saved, Excel is quit, and the COM objects are released.
' An IOException triggers one delayed retry before a recovery message is raised.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports System.Threading
Imports Microsoft.Office.Interop.MSProject

Public Class RequirementListingExporter
  Public Sub UpsertProjectRequirements(project As Microsoft.Office.Interop.MSProject.Project,
                                       repositoryRoot As String)
    ' The public entry allows one automatic retry; the retry itself passes False, so it cannot
    ' recurse further.
    UpsertProjectRequirementsInternal(project, repositoryRoot, allowAutoRecovery:=True)
  End Sub

  Private Sub UpsertProjectRequirementsInternal(project As Microsoft.Office.Interop.MSProject.Project,
                                                repositoryRoot As String,
                                                allowAutoRecovery As Boolean)
    If project Is Nothing Then
      Throw New ArgumentNullException(NameOf(project))
    End If
    If String.IsNullOrWhiteSpace(repositoryRoot) Then
      Throw New ArgumentException("Repository root is required.", NameOf(repositoryRoot))
    End If
    If Not Directory.Exists(repositoryRoot) Then
      Directory.CreateDirectory(repositoryRoot)
    End If

    Dim workbookPath As String = Path.Combine(repositoryRoot, "ProjectRequirements.xlsx")

    Try
      ' The returned lock object is disposed when the Using block ends, whether the export
      ' finishes or throws, so it covers opening, editing and saving; waiting for it is bounded to
      ' 30 seconds.
      Using RepositoryExportFileLock.Acquire(workbookPath & ".lock", TimeSpan.FromSeconds(30))
        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
          excelApp = New Microsoft.Office.Interop.Excel.Application()
          ' Suppresses Excel prompts, such as the overwrite confirmation when SaveAs writes back
          ' to the path the workbook was opened from.
          excelApp.DisplayAlerts = False
          If File.Exists(workbookPath) Then
            workbook = excelApp.Workbooks.Open(workbookPath)
          Else
            workbook = excelApp.Workbooks.Add()
          End If

          worksheet = GetOrCreateRequirementsWorksheet(workbook)
          EnsureHeaders(worksheet)

          ' Rows are keyed by the project file name without its extension, so "Plant.mpp" becomes
          ' "Plant"; an empty name falls back to NewProject so its rows still share one key.
          Dim projectName As String = Path.GetFileNameWithoutExtension(project.Name)
          If String.IsNullOrWhiteSpace(projectName) Then
            projectName = "NewProject"
          End If

          ' Removing first and then appending makes the export an upsert: rerunning it replaces
          ' the project's rows instead of duplicating them, and they end up after every other
          ' project's rows.
          RemoveExistingRowsForProject(worksheet, projectName)

          ' With only the header present the last used row is 1, so writing starts at row 2.
          Dim nextRow As Integer = Math.Max(2, GetLastUsedRow(worksheet) + 1)

          For Each projectTask As Microsoft.Office.Interop.MSProject.Task In project.Tasks
            ' Nothing entries and non-requirement tasks are skipped, as are requirements with
            ' blank names below.
            If projectTask Is Nothing OrElse Not IsRequirementTask(projectTask) Then
              Continue For
            End If

            Dim requirementText As String = SafeToString(projectTask.Name)
            If String.IsNullOrWhiteSpace(requirementText) Then
              Continue For
            End If

            worksheet.Cells(nextRow, 1) = projectName
            worksheet.Cells(nextRow, 2) = requirementText
            worksheet.Cells(nextRow, 3) = BuildLinkedTasksText(projectTask)
            worksheet.Cells(nextRow, 4) = SafeToString(projectTask.Priority)
            worksheet.Cells(nextRow, 5) = SafeDateText(projectTask.Finish)
            nextRow += 1
          Next

          ' Runs after all rows are written so the table reaches the new last row.
          CreateOrRefreshRequirementsTable(worksheet)
          worksheet.Columns("A:E").AutoFit()

          workbook.SaveAs(workbookPath)
          workbook.Close(False)
          excelApp.Quit()
        Catch
          CloseWorkbookAndQuit(workbook, excelApp)
          Throw
        Finally
          ' Release runs whether or not the export succeeded.
          If worksheet IsNot Nothing AndAlso Marshal.IsComObject(worksheet) Then
            Marshal.FinalReleaseComObject(worksheet)
          End If
          If workbook IsNot Nothing AndAlso Marshal.IsComObject(workbook) Then
            Marshal.FinalReleaseComObject(workbook)
          End If
          If excelApp IsNot Nothing AndAlso Marshal.IsComObject(excelApp) Then
            Marshal.FinalReleaseComObject(excelApp)
          End If
        End Try
      End Using
    Catch ex As IOException
      ' The first IOException waits one second and reruns the whole export. If that retry hits
      ' another IOException, its own handler throws the recovery exception, which is not caught
      ' again here.
      If allowAutoRecovery Then
        Thread.Sleep(1000)
        UpsertProjectRequirementsInternal(project, repositoryRoot, allowAutoRecovery:=False)
        Return
      End If

      ' Reached only when the retry itself failed; it wraps the IOException with recovery steps
      ' for the user.
      Throw RepositoryExportFileLock.CreateRecoveryException("ProjectRequirements.xlsx", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Matches the sheet name case-insensitively; a new workbook keeps its default sheets, and
  ''' Requirements is added beside them.
  ''' </summary>
  Private Shared Function GetOrCreateRequirementsWorksheet(workbook As Microsoft.Office.Interop.Excel.Workbook) As Microsoft.Office.Interop.Excel.Worksheet
    For Each worksheet As Microsoft.Office.Interop.Excel.Worksheet In workbook.Worksheets
      If String.Equals(worksheet.Name, "Requirements", StringComparison.OrdinalIgnoreCase) Then
        Return worksheet
      End If
    Next

    Dim createdSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(workbook.Worksheets.Add(), Microsoft.Office.Interop.Excel.Worksheet)
    createdSheet.Name = "Requirements"
    Return createdSheet
  End Function

  ''' <summary>
  ''' Overwritten on every export, so row 1 always holds the table header even if a user edited it.
  ''' </summary>
  Private Shared Sub EnsureHeaders(worksheet As Microsoft.Office.Interop.Excel.Worksheet)
    worksheet.Cells(1, 1) = "ProjectName"
    worksheet.Cells(1, 2) = "Requirement"
    worksheet.Cells(1, 3) = "LinkedTasks"
    worksheet.Cells(1, 4) = "Priority"
    worksheet.Cells(1, 5) = "FinishDate"
  End Sub

  Private Shared Sub RemoveExistingRowsForProject(worksheet As Microsoft.Office.Interop.Excel.Worksheet, projectName As String)
    Dim usedLastRow As Integer = GetLastUsedRow(worksheet)
    ' Walks from the bottom so each deletion only shifts rows already visited. If rows 3 and 4
    ' match, deleting row 4 leaves row 3 where the loop expects it; a top-down loop would skip the
    ' row that moved up.
    For rowIndex As Integer = usedLastRow To 2 Step -1
      Dim existingProjectName As String = SafeToString(worksheet.Cells(rowIndex, 1).Value2)
      If String.Equals(existingProjectName, projectName, StringComparison.OrdinalIgnoreCase) Then
        worksheet.Rows(rowIndex).Delete()
      End If
    Next
  End Sub

  Private Shared Function IsRequirementTask(projectTask As Microsoft.Office.Interop.MSProject.Task) As Boolean
    If projectTask Is Nothing Then
      Return False
    End If

    Return String.Equals(SafeToString(projectTask.Text1), "Requirement", StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Combines the dependency strings. Predecessors "2,3" with no successors gives "Predecessors:
  ''' 2,3", and with successor "7" as well gives "Predecessors: 2,3 | Successors: 7".
  ''' </summary>
  Private Shared Function BuildLinkedTasksText(projectTask As Microsoft.Office.Interop.MSProject.Task) As String
    Dim predecessors As String = SafeToString(projectTask.Predecessors)
    Dim successors As String = SafeToString(projectTask.Successors)

    If String.IsNullOrWhiteSpace(predecessors) AndAlso String.IsNullOrWhiteSpace(successors) Then
      Return String.Empty
    End If

    If String.IsNullOrWhiteSpace(predecessors) Then
      Return "Successors: " & successors
    End If

    If String.IsNullOrWhiteSpace(successors) Then
      Return "Predecessors: " & predecessors
    End If

    Return "Predecessors: " & predecessors & " | Successors: " & successors
  End Function

  Private Shared Sub CreateOrRefreshRequirementsTable(worksheet As Microsoft.Office.Interop.Excel.Worksheet)
    Dim lastRow As Integer = GetLastUsedRow(worksheet)
    ' A header-only sheet gets no table, since the range would hold no data rows.
    If lastRow < 2 Then
      Return
    End If

    Dim tableRange As Microsoft.Office.Interop.Excel.Range = worksheet.Range("A1", "E" & lastRow.ToString(CultureInfo.InvariantCulture))
    Dim existingTable As Microsoft.Office.Interop.Excel.ListObject = Nothing

    For Each list As Microsoft.Office.Interop.Excel.ListObject In worksheet.ListObjects
      If String.Equals(list.Name, "tblProjectRequirements", StringComparison.OrdinalIgnoreCase) Then
        existingTable = list
        Exit For
      End If
    Next

    If existingTable IsNot Nothing Then
      ' The existing table is resized to A1 through E of the last row, for example A1:E7 when the
      ' data ends at row 7, and its style is reapplied.
      existingTable.Resize(tableRange)
      existingTable.TableStyle = "TableStyleMedium2"
      Return
    End If

    ' xlYes marks row 1 as the header row, matching what EnsureHeaders wrote.
    Dim newTable As Microsoft.Office.Interop.Excel.ListObject = worksheet.ListObjects.Add(Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcRange, tableRange, , Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes)
    newTable.Name = "tblProjectRequirements"
    newTable.TableStyle = "TableStyleMedium2"
  End Sub

  Private Shared Function GetLastUsedRow(worksheet As Microsoft.Office.Interop.Excel.Worksheet) As Integer
    Try
      ' Every row holds its project name in column A, which is searched up from the bottom: Excel's
      ' last cell still counts rows just deleted until the workbook is saved.
      Dim lastCell As Microsoft.Office.Interop.Excel.Range = worksheet.Cells(worksheet.Rows.Count, 1).End(Microsoft.Office.Interop.Excel.XlDirection.xlUp)
      ' Clamped to at least 1 so callers can add one to get the first free row; any failure also
      ' reports 1.
      Return Math.Max(1, lastCell.Row)
    Catch
      Return 1
    End Try
  End Function

  Private Shared Function SafeToString(value As Object) As String
    If value Is Nothing Then
      Return String.Empty
    End If

    ' Invariant culture keeps values such as Priority free of locale-specific formatting, and the
    ' text is trimmed before it is compared or written.
    Return Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
  End Function

  Private Shared Function SafeDateText(value As Object) As String
    Try
      If value Is Nothing Then
        Return String.Empty
      End If

      ' Dates are written as yyyy-MM-dd text; a value CDate cannot convert gives an empty cell
      ' instead of aborting the export.
      Return CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    Catch
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' The steps are joined with CRLF so they display on separate lines.
  ''' </summary>
  Public Shared Function BuildRecoveryInstruction(sharedFileName As String) As String
    Return "Recovery steps:" & vbCrLf &
           "1) Wait 10-30 seconds and retry." & vbCrLf &
           "2) Refresh/download the latest shared file ('" & sharedFileName & "')." & vbCrLf &
           "3) Re-open the project or item and retry save/export." & vbCrLf &
           "4) If it keeps failing, ask an admin to verify no stale checkout/lock remains."
  End Function

  Public Shared Function CreateRecoveryException(sharedFileName As String, innerException As Exception) As IOException
    Dim message As String = "Unable to complete update for shared file '" & sharedFileName & "' due to concurrent access." & vbCrLf &
                            BuildRecoveryInstruction(sharedFileName)
    ' Keeps the original exception as InnerException, so its details survive behind the recovery
    ' text.
    Return New IOException(message, innerException)
  End Function
End Class
