' Saves the active Microsoft Project plan into a shared repository folder and then writes derived
' data next to it. The coordinator resolves the repository root, makes sure the Projects and
' Assignments subfolders exist, optionally creates a project, offers a resource import and saves
' the .mpp with FileSaveAs. It then passes the same active project to four further export and sync
' steps and gathers two of their results into an ExportRunResult. The capacity exporter drives
' Excel through COM, splits each assignment's work and actual work into weekly timescale slices,
' and writes one row per assignment and week into a table in an .xlsx named after the project and
' its GUID. Its helpers read task and resource fields defensively, so a failed read becomes an
' empty string or zero instead of an exception.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject

''' <summary>
''' Runs the whole save-and-export sequence for one Project application instance; it keeps no state
''' between calls, and each step gets a new helper object.
''' </summary>
Public Class RepositoryExportCoordinator

    ''' <summary>
    ''' The order matters: the resource import runs before the save, so any changes it makes to the
    ''' active project are in the saved file, and the exporters run after the save, so they read the
    ''' project under its repository name and path.
    ''' </summary>
    Public Function SaveAndExportActiveProject(ByVal app As Microsoft.Office.Interop.MSProject.Application, ByVal createIfMissing As Boolean) As ExportRunResult
        If app Is Nothing OrElse app.ActiveProject Is Nothing Then
            Throw New InvalidOperationException("No active project is available.")
        End If

        ' A blank or whitespace root stops the run before any folder is created or any file is
        ' written.
        Dim rootDirectorySettings As New RepositoryDirectorySettings()
        Dim repositoryRoot As String = rootDirectorySettings.GetOrPromptRepositoryDirectory()
        If String.IsNullOrWhiteSpace(repositoryRoot) Then
            Throw New InvalidOperationException("A shared repository directory is required.")
        End If

        Dim projectsDirectory As String = Path.Combine(repositoryRoot, "Projects")
        Dim assignmentsDirectory As String = Path.Combine(repositoryRoot, "Assignments")
        ' CreateDirectory also creates a missing repository root, so only the root path itself has
        ' to be valid.
        If Not Directory.Exists(projectsDirectory) Then
            Directory.CreateDirectory(projectsDirectory)
        End If

        If Not Directory.Exists(assignmentsDirectory) Then
            Directory.CreateDirectory(assignmentsDirectory)
        End If

        Dim projectName As String = app.ActiveProject.Name
        If String.IsNullOrWhiteSpace(projectName) Then
            projectName = "NewProject"
        End If

        ' The extension check ignores case, so "Plan" becomes "Plan.mpp" while "Plan.MPP" stays as
        ' it is.
        If Not projectName.EndsWith(".mpp", StringComparison.OrdinalIgnoreCase) Then
            projectName &= ".mpp"
        End If

        Dim projectPath As String = Path.Combine(projectsDirectory, projectName)
        ' Captured before any project is created, so ProjectAlreadyExisted reports the state at
        ' the start of the run and not after creation.
        Dim projectExists As Boolean = File.Exists(projectPath)
        ' When the file is missing and createIfMissing is False, the active project is still saved
        ' as a new file at projectPath; only the creation step is skipped.
        If Not projectExists AndAlso createIfMissing Then
            Dim createMod As New Create_mod()
            createMod.CreateProject()
            ' CreateProject saves the project as "CR-nnnnn Customer", the name its repository copy takes.
            projectPath = Path.Combine(projectsDirectory, Path.GetFileNameWithoutExtension(app.ActiveProject.Name) & ".mpp")
        End If

        Dim resourceImportPromptService As New ResourceImportPromptService()
        Dim resourceImportResult As ResourceCatalogImportResult = resourceImportPromptService.PromptAndImportMissingResources(app.ActiveProject, repositoryRoot)

        ' All optional FileSaveAs arguments are passed as Type.Missing, so Project uses its
        ' defaults and only the path and the native .mpp format are set explicitly.
        app.FileSaveAs(
            projectPath,
            PjFileFormat.pjMPP,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing,
            Type.Missing)

        Dim resourceCapacityPlanExporter As New GarbeBex.ResourceCapacityPlanExporter()
        ' Weekly assignments go into the Assignments subfolder, while the listing and catalog
        ' steps below get the repository root and pick their own locations beneath it.
        resourceCapacityPlanExporter.ExportWeeklyAssignments(app.ActiveProject, assignmentsDirectory)

        Dim projectListingExporter As New ProjectListingExporter()
        projectListingExporter.UpsertProjectSummary(app.ActiveProject, repositoryRoot)

        Dim requirementListingExporter As New RequirementListingExporter()
        requirementListingExporter.UpsertProjectRequirements(app.ActiveProject, repositoryRoot)

        Dim resourceCatalogService As New ResourceCatalogService()
        Dim catalogSyncResult As ResourceCatalogSyncResult = resourceCatalogService.UpsertFromProject(app.ActiveProject, repositoryRoot)

        Return New ExportRunResult() With {
            .ProjectPath = projectPath,
            .ProjectAlreadyExisted = projectExists,
            .ResourceImportResult = resourceImportResult,
            .CatalogSyncResult = catalogSyncResult
        }
    End Function

End Class

''' <summary>
''' Carries the outcome of one SaveAndExportActiveProject call: the final .mpp path, whether that
''' file existed before the run, and the results returned by the resource import and catalog sync
''' steps.
''' </summary>
Public Class ExportRunResult
    Public Property ProjectPath As String
    Public Property ProjectAlreadyExisted As Boolean
    Public Property ResourceImportResult As ResourceCatalogImportResult
    Public Property CatalogSyncResult As ResourceCatalogSyncResult
End Class

Public Class ResourceCapacityPlanExporter

    ''' <summary>
    ''' Produces one workbook per project. Rows are grouped by assignment in the order
    ''' project.Assignments returns them, and within an assignment they are sorted by week start.
    ''' </summary>
    Public Sub ExportWeeklyAssignments(ByVal project As Microsoft.Office.Interop.MSProject.Project, ByVal outputDirectory As String)
        If project Is Nothing Then
            Throw New ArgumentNullException(NameOf(project))
        End If

        If String.IsNullOrWhiteSpace(outputDirectory) Then
            Throw New ArgumentException("Output directory is required.", NameOf(outputDirectory))
        End If

        If Not Directory.Exists(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        Dim projectNameStem As String = System.IO.Path.GetFileNameWithoutExtension(project.Name)
        If String.IsNullOrWhiteSpace(projectNameStem) Then
            projectNameStem = "NewProject"
        End If

        ' For example, a project named "Alpha.mpp" with a readable GUID gives
        ' "Alpha__<guid>__Assignments.xlsx". Without a GUID the double-underscore GUID part is
        ' dropped and the name becomes "Alpha__Assignments.xlsx".
        projectNameStem = SanitizeFileName(projectNameStem)
        Dim projectGuid As String = SanitizeFileName(GetProjectGuid(project))
        Dim exportFileStem As String = projectNameStem
        If Not String.IsNullOrWhiteSpace(projectGuid) Then
            exportFileStem &= "__" & projectGuid
        End If

        Dim outputPath As String = System.IO.Path.Combine(outputDirectory, exportFileStem & "__Assignments.xlsx")

        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            excelApp = New Microsoft.Office.Interop.Excel.Application()
            ' With alerts off, Excel does not prompt, so the SaveAs below overwrites an existing
            ' export from an earlier run without asking.
            excelApp.DisplayAlerts = False
            workbook = excelApp.Workbooks.Add()
            ' Excel collections are 1-based, so index 1 is the first sheet of the new workbook.
            worksheet = CType(workbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            worksheet.Name = "WeeklyAssignments"

            ' Taken once before the loop, so every row in one export has the same timestamp.
            Dim dataAsOfUtc As String = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)

            ' These 19 headers fix the column order A through S that the row writes and the table
            ' range below depend on; adding a column means changing the headers, the row writes,
            ' the "S" range end and the AutoFit span together.
            worksheet.Cells(1, 1) = "ProjectGuid"
            worksheet.Cells(1, 2) = "ProjectName"
            worksheet.Cells(1, 3) = "TaskID"
            worksheet.Cells(1, 4) = "TaskGuid"
            worksheet.Cells(1, 5) = "TaskName"
            worksheet.Cells(1, 6) = "ComponentID"
            worksheet.Cells(1, 7) = "CSComponentID"
            worksheet.Cells(1, 8) = "QTY"
            worksheet.Cells(1, 9) = "WorkType"
            worksheet.Cells(1, 10) = "SkillSet"
            worksheet.Cells(1, 11) = "Email"
            worksheet.Cells(1, 12) = "ResourceSkillSets"
            worksheet.Cells(1, 13) = "ResourcePerformanceRating"
            worksheet.Cells(1, 14) = "Work"
            worksheet.Cells(1, 15) = "RemainingWork"
            worksheet.Cells(1, 16) = "ActualWork"
            worksheet.Cells(1, 17) = "WeekNum"
            worksheet.Cells(1, 18) = "StartDateOfWeek"
            worksheet.Cells(1, 19) = "DataAsOfUtc"

            ' Unlike the file stem, this display name is not sanitized, so the ProjectName column
            ' keeps characters that are invalid in file names.
            Dim projectName As String = System.IO.Path.GetFileNameWithoutExtension(project.Name)
            If String.IsNullOrWhiteSpace(projectName) Then
                projectName = "NewProject"
            End If

            Dim projectGuidForRows As String = GetProjectGuid(project)
            Dim rowIndex As Integer = 2
            For Each assignment As Microsoft.Office.Interop.MSProject.Assignment In project.Assignments
                ' Assignments whose task cannot be read are skipped and produce no rows.
                If assignment Is Nothing OrElse assignment.Task Is Nothing Then
                    Continue For
                End If

                Dim task As Microsoft.Office.Interop.MSProject.Task = assignment.Task
                Dim taskId As Integer = task.ID
                ' Task-level values are read once per assignment and repeated on each of its
                ' weekly rows.
                Dim taskGuid As String = GetTaskGuid(project, task)
                Dim taskName As String = Convert.ToString(task.Name, CultureInfo.InvariantCulture)
                Dim componentId As String = GetTaskFieldValue(project, task, "ComponentID")
                Dim csComponentId As String = GetTaskFieldValue(project, task, "CSComponentID")
                Dim qty As String = GetTaskFieldValue(project, task, "QTY")
                Dim workType As String = GetTaskFieldValue(project, task, "Worktype")
                Dim skillSet As String = GetTaskFieldValue(project, task, "SkillSet")
                Dim resourceEmail As String = GetResourceEmailAddress(assignment)
                Dim resourceSkillSets As String = GetResourceSkillSets(assignment)
                Dim resourcePerformanceRating As String = GetResourcePerformanceRating(assignment)

                Dim assignmentStart As Date = CDate(assignment.Start)
                Dim assignmentFinish As Date = CDate(assignment.Finish)

                ' An assignment whose finish is before its start is skipped entirely, so
                ' TimeScaleData is never called with a reversed range.
                If assignmentFinish < assignmentStart Then
                    Continue For
                End If

                Dim workMinutesByWeek As Dictionary(Of Date, Double) = GetWeeklyMinutesByStartDate(assignment, assignmentStart, assignmentFinish, PjAssignmentTimescaledData.pjAssignmentTimescaledWork)
                Dim actualWorkMinutesByWeek As Dictionary(Of Date, Double) = GetWeeklyMinutesByStartDate(assignment, assignmentStart, assignmentFinish, PjAssignmentTimescaledData.pjAssignmentTimescaledActualWork)

                ' The week list is the union of the keys of both dictionaries, so a week that has
                ' only actual work, or only planned work, still gets a row. Sorting puts each
                ' assignment's rows in ascending date order.
                Dim weekStarts As New List(Of Date)()

                For Each weekKey As Date In workMinutesByWeek.Keys
                    If Not weekStarts.Contains(weekKey) Then
                        weekStarts.Add(weekKey)
                    End If
                Next

                For Each weekKey As Date In actualWorkMinutesByWeek.Keys
                    If Not weekStarts.Contains(weekKey) Then
                        weekStarts.Add(weekKey)
                    End If
                Next

                weekStarts.Sort()

                For Each weekStart As Date In weekStarts
                    Dim weekWorkMinutes As Double = 0
                    Dim weekActualWorkMinutes As Double = 0
                    If workMinutesByWeek.ContainsKey(weekStart) Then
                        weekWorkMinutes = workMinutesByWeek(weekStart)
                    End If

                    If actualWorkMinutesByWeek.ContainsKey(weekStart) Then
                        weekActualWorkMinutes = actualWorkMinutesByWeek(weekStart)
                    End If

                    ' Remaining work is derived per week and clamped at zero. For example, planned
                    ' 600 minutes and actual 720 give max(0, -120) = 0, not a negative value.
                    Dim remainingWorkMinutes As Double = Math.Max(0, weekWorkMinutes - weekActualWorkMinutes)

                    ' A week is dropped only when planned, remaining and actual are all zero or
                    ' below; a week with 0 planned and 120 actual minutes is still written.
                    If weekWorkMinutes <= 0 AndAlso remainingWorkMinutes <= 0 AndAlso weekActualWorkMinutes <= 0 Then
                        Continue For
                    End If

                    ' Minutes become hours rounded to two places, so 150 becomes 2.5 and 100
                    ' becomes 1.67.
                    Dim workHours As Double = Math.Round(weekWorkMinutes / 60.0R, 2)
                    Dim remainingWorkHours As Double = Math.Round(remainingWorkMinutes / 60.0R, 2)
                    Dim actualWorkHours As Double = Math.Round(weekActualWorkMinutes / 60.0R, 2)
                    Dim weekNumber As Integer = GetIsoLikeWeekOfYear(weekStart)

                    worksheet.Cells(rowIndex, 1) = projectGuidForRows
                    worksheet.Cells(rowIndex, 2) = projectName
                    worksheet.Cells(rowIndex, 3) = taskId
                    worksheet.Cells(rowIndex, 4) = taskGuid
                    worksheet.Cells(rowIndex, 5) = taskName
                    worksheet.Cells(rowIndex, 6) = componentId
                    worksheet.Cells(rowIndex, 7) = csComponentId
                    worksheet.Cells(rowIndex, 8) = qty
                    worksheet.Cells(rowIndex, 9) = workType
                    worksheet.Cells(rowIndex, 10) = skillSet
                    worksheet.Cells(rowIndex, 11) = resourceEmail
                    worksheet.Cells(rowIndex, 12) = resourceSkillSets
                    worksheet.Cells(rowIndex, 13) = resourcePerformanceRating
                    worksheet.Cells(rowIndex, 14) = workHours
                    worksheet.Cells(rowIndex, 15) = remainingWorkHours
                    worksheet.Cells(rowIndex, 16) = actualWorkHours
                    worksheet.Cells(rowIndex, 17) = weekNumber
                    worksheet.Cells(rowIndex, 18) = weekStart.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                    worksheet.Cells(rowIndex, 19) = dataAsOfUtc

                    rowIndex += 1
                Next

            Next

            ' rowIndex has moved one past the last row written, so lastDataRow = 1 means only the
            ' header row exists. In that case no table is created, and the workbook is still saved
            ' with headers only.
            Dim lastDataRow As Integer = rowIndex - 1
            If lastDataRow >= 2 Then
                Dim dataRange As Microsoft.Office.Interop.Excel.Range = worksheet.Range("A1", "S" & lastDataRow.ToString(CultureInfo.InvariantCulture))
                ' xlYes marks row 1 of A1:S{lastDataRow} as the header row, so the table takes its
                ' column names from the headers written above.
                Dim resourceTable As Microsoft.Office.Interop.Excel.ListObject = worksheet.ListObjects.Add(
                    Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcRange,
                    dataRange,
                    Type.Missing,
                    Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes,
                    Type.Missing)
                resourceTable.Name = "tblResourceCapacity"
                resourceTable.TableStyle = "TableStyleMedium2"
            End If

            worksheet.Columns("A:S").AutoFit()

            workbook.SaveAs(outputPath)
        Finally
            ' Called before the COM objects are released, while the workbook and application
            ' references it receives are still live.
            CloseWorkbookAndQuit(workbook, excelApp)

            ' Releases go from worksheet to workbook to application. They run in Finally, so the
            ' references are released even when a step above throws.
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
    End Sub

    ''' <summary>
    ''' Converts a timescale value to minutes. Double, Integer and Decimal values are taken as
    ''' minutes as they are. Any other value is lowercased text: its first number is taken with
    ''' comma or dot as the decimal mark, and the result is multiplied by 60 if an "h" appears
    ''' anywhere. For example, "2,5h" gives token "2.5" and 150 minutes, "480m" gives 480, and text
    ''' with no digits gives 0.
    ''' </summary>
    Private Shared Function ParseMinutes(ByVal rawValue As Object) As Double
        If rawValue Is Nothing Then
            Return 0
        End If

        If TypeOf rawValue Is Double OrElse TypeOf rawValue Is Integer OrElse TypeOf rawValue Is Decimal Then
            Return Convert.ToDouble(rawValue, CultureInfo.InvariantCulture)
        End If

        Dim raw As String = rawValue.ToString().Trim().ToLowerInvariant()
        If String.IsNullOrWhiteSpace(raw) Then
            Return 0
        End If

        Dim numberMatch As Match = Regex.Match(raw, "-?\d+([.,]\d+)?")
        If Not numberMatch.Success Then
            Return 0
        End If

        Dim token As String = numberMatch.Value.Replace(",", ".")
        Dim value As Double
        If Not Double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return 0
        End If

        If raw.Contains("h") Then
            Return value * 60.0R
        End If

        Return value
    End Function

    ''' <summary>
    ''' Reads GUID late-bound through CallByName. Any failure or a blank value gives an empty
    ''' string, which leaves the file name without a GUID part and column A blank.
    ''' </summary>
    Private Shared Function GetProjectGuid(ByVal project As Microsoft.Office.Interop.MSProject.Project) As String
        If project Is Nothing Then
            Return String.Empty
        End If

        Try
            Dim projectGuidValue As Object = CallByName(project, "GUID", CallType.Get)
            Dim projectGuid As String = Convert.ToString(projectGuidValue, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(projectGuid) Then
                Return projectGuid.Trim()
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Tries three sources in order: the task's GUID property read late-bound, then a task field
    ''' named "GUID" through GetTaskFieldValue, then UniqueID if it is positive. The first non-blank
    ''' value wins, and an empty string means none was available.
    ''' </summary>
    Private Shared Function GetTaskGuid(ByVal project As Microsoft.Office.Interop.MSProject.Project, ByVal task As Microsoft.Office.Interop.MSProject.Task) As String
        If task Is Nothing Then
            Return String.Empty
        End If

        Try
            Dim taskGuidValue As Object = CallByName(task, "GUID", CallType.Get)
            Dim taskGuid As String = Convert.ToString(taskGuidValue, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(taskGuid) Then
                Return taskGuid.Trim()
            End If
        Catch
        End Try

        If project IsNot Nothing Then
            Dim taskGuidFromFields As String = GetTaskFieldValue(project, task, "GUID")
            If Not String.IsNullOrWhiteSpace(taskGuidFromFields) Then
                Return taskGuidFromFields
            End If
        End If

        Try
            Dim taskUniqueId As Integer = task.UniqueID
            If taskUniqueId > 0 Then
                Return taskUniqueId.ToString(CultureInfo.InvariantCulture)
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Every character that is invalid in a file name becomes an underscore, and the result is
    ''' trimmed, so an input that is entirely invalid characters becomes a run of underscores rather
    ''' than an empty string.
    ''' </summary>
    Private Shared Function SanitizeFileName(ByVal value As String) As String
        Dim sanitized As String = value
        For Each c As Char In Path.GetInvalidFileNameChars()
            sanitized = sanitized.Replace(c, "_"c)
        Next

        Return sanitized.Trim()
    End Function

    Private Shared Function GetResourceEmailAddress(ByVal assignment As Microsoft.Office.Interop.MSProject.Assignment) As String
        If assignment Is Nothing OrElse assignment.Resource Is Nothing Then
            Return String.Empty
        End If

        Dim resource As Microsoft.Office.Interop.MSProject.Resource = assignment.Resource

        Try
            ' EMailAddress is read late-bound. When it is blank or fails, the Email column falls back
            ' to initials and then to the resource name, so it may not hold an address.
            Dim reflectedEmail As String = Convert.ToString(CObj(resource).EMailAddress, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(reflectedEmail) Then
                Return reflectedEmail.Trim()
            End If
        Catch
        End Try

        Try
            Dim initials As String = Convert.ToString(resource.Initials, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(initials) Then
                Return initials.Trim()
            End If
        Catch
        End Try

        Try
            Dim resourceName As String = Convert.ToString(resource.Name, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(resourceName) Then
                Return resourceName.Trim()
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    Private Shared Function GetResourceSkillSets(ByVal assignment As Microsoft.Office.Interop.MSProject.Assignment) As String
        If assignment Is Nothing OrElse assignment.Resource Is Nothing Then
            Return String.Empty
        End If

        Try
            ' The resource's Text2 field supplies the ResourceSkillSets column; a blank value or a
            ' failed read gives an empty cell.
            Dim skillsetText As String = Convert.ToString(assignment.Resource.Text2, CultureInfo.InvariantCulture)
            If Not String.IsNullOrWhiteSpace(skillsetText) Then
                Return skillsetText.Trim()
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    Private Shared Function GetResourcePerformanceRating(ByVal assignment As Microsoft.Office.Interop.MSProject.Assignment) As String
        If assignment Is Nothing OrElse assignment.Resource Is Nothing Then
            Return String.Empty
        End If

        Try
            ' CInt rounds half to even, so 2.5 becomes 2 and 2.6 becomes 3. Only results from 1 to
            ' 3 are written, so 0, 3.5 (which rounds to 4) or a failed read leave the cell empty.
            Dim rating As Integer = CInt(Convert.ToDouble(assignment.Resource.Number1, CultureInfo.InvariantCulture))
            If rating >= 1 AndAlso rating <= 3 Then
                Return rating.ToString(CultureInfo.InvariantCulture)
            End If
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the invariant calendar with weeks starting Monday and week 1 being the first week with
    ''' at least four days in the new year. For example, Monday 2024-01-08 gives week 2.
    ''' </summary>
    Private Shared Function GetIsoLikeWeekOfYear(ByVal value As Date) As Integer
        Dim calendar As System.Globalization.Calendar = CultureInfo.InvariantCulture.Calendar
        Return calendar.GetWeekOfYear(value, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
    End Function

    Private Shared Function GetTaskFieldValue(ByVal project As Microsoft.Office.Interop.MSProject.Project,
                                              ByVal task As Microsoft.Office.Interop.MSProject.Task,
                                              ByVal fieldDisplayName As String) As String
        If project Is Nothing OrElse task Is Nothing OrElse String.IsNullOrWhiteSpace(fieldDisplayName) Then
            Return String.Empty
        End If

        Try
            ' Maps a field display name to its Project field constant. A name Project does not
            ' know makes the call throw, which the Catch turns into an empty string, as it does
            ' for a constant of zero or below.
            Dim fieldId As Integer = CInt(project.Application.FieldNameToFieldConstant(fieldDisplayName, PjFieldType.pjTask))
            If fieldId <= 0 Then
                Return String.Empty
            End If

            Dim value As String = task.GetField(CType(fieldId, PjField))
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Return value.Trim()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Asks Project for one-week slices between the assignment's start and finish and keys them by
    ''' each slice's start date with the time part removed. Slices landing on the same date are
    ''' summed instead of overwriting each other.
    ''' </summary>
    Private Shared Function GetWeeklyMinutesByStartDate(ByVal assignment As Microsoft.Office.Interop.MSProject.Assignment,
                                                        ByVal startDate As Date,
                                                        ByVal finishDate As Date,
                                                        ByVal dataType As PjAssignmentTimescaledData) As Dictionary(Of Date, Double)
        Dim minutesByWeek As New Dictionary(Of Date, Double)()
        Dim timeScaleValues As TimeScaleValues = assignment.TimeScaleData(startDate, finishDate, dataType, PjTimescaleUnit.pjTimescaleWeeks, 1)

        For Each timeScaleValue As TimeScaleValue In timeScaleValues
            Dim weekStart As Date = CDate(timeScaleValue.StartDate).Date
            ' Empty slices come back as Nothing or blank text, and ParseMinutes counts those as 0
            ' minutes.
            Dim minutes As Double = ParseMinutes(timeScaleValue.Value)

            If minutesByWeek.ContainsKey(weekStart) Then
                minutesByWeek(weekStart) += minutes
            Else
                minutesByWeek.Add(weekStart, minutes)
            End If
        Next

        Return minutesByWeek
    End Function

End Class
