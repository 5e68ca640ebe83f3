' Keeps an Excel workbook of resources in step with the resources of an MS Project plan, in both
' directions, using each resource's email (compared without regard to case) as the key. Every
' workbook access follows the same pattern: take the lock file beside the catalogue, create the
' workbook with headers if absent, open it in a hidden Excel instance, find or create the
' "Resources" sheet, work cell by cell through helpers, then close, quit and release every COM
' object in a Finally block. UpsertFromProject writes plan resources into rows, updating matched
' rows and appending new ones. GetMissingEntriesForProject reads the rows and returns those whose
' email the plan lacks, and ImportMissingIntoProject adds those as new plan resources. Row 1 holds
' headers, data starts at row 2, and the last data row is found from the email column alone.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

''' <summary>
''' Manages the organisational resource catalogue stored as ResourceCatalog.xlsx
''' in the project repository root.
'''
''' The catalogue is keyed on Resource.EMail and contains a superset of MS Project
''' resource fields so that it can pre-populate completely new plans.
'''
''' Two key operations:
'''   1. UpsertFromProject  — write/update all project resources into the catalogue
'''   2. GetMissingEntries  — return catalogue entries whose email is not yet present
'''                           as a resource in the current project (used to pre-populate
'''                           an empty or new plan)
''' </summary>
Public Class ResourceCatalogService

    ''' <summary>
    ''' The catalogue sits directly in the repository root under this name, and the lock file name
    ''' is derived from it by appending ".lock".
    ''' </summary>
    Private Const CatalogFileName As String = "ResourceCatalog.xlsx"
    ''' <summary>
    ''' Sheet lookup by this name ignores case, and a missing sheet is added rather than causing a
    ''' failure.
    ''' </summary>
    Private Const SheetName As String = "Resources"
    ''' <summary>
    ''' Headers are rewritten into this row whenever a sheet is opened, and every data loop starts
    ''' at the row after it.
    ''' </summary>
    Private Const HeaderRow As Integer = 1

    ' Column indices (1-based)
    Private Const ColumnName As Integer = 1
    Private Const ColumnInitials As Integer = 2
    Private Const ColumnMaxUnits As Integer = 3
    Private Const ColumnStandardRate As Integer = 4
    Private Const ColumnOvertimeRate As Integer = 5
    Private Const ColumnType As Integer = 6
    Private Const ColumnGroup As Integer = 7
    ''' <summary>
    ''' Email is both the merge key and the column GetLastUsedRow scans, so a row without an email
    ''' neither matches a resource nor counts toward the end of the data.
    ''' </summary>
    Private Const ColumnEmail As Integer = 8
    ''' <summary>
    ''' Only the upsert writes this column; it is never read back into ResourceCatalogEntry.
    ''' </summary>
    Private Const ColumnLastSeenUtc As Integer = 9

    ''' <summary>
    ''' Returns the full path to the catalogue file for a given repository root.
    ''' </summary>
    Public Function GetCatalogPath(repositoryRoot As String) As String
        ' Path.Combine throws on a null repositoryRoot, so every public method fails here before
        ' any lock is taken.
        Return System.IO.Path.Combine(repositoryRoot, CatalogFileName)
    End Function

    ''' <summary>
    ''' Writes every user resource from the project into the catalogue, using Email
    ''' as the unique merge key. Creates the file if it does not yet exist.
    ''' </summary>
    Public Function UpsertFromProject(project As MSProject.Project,
                                      repositoryRoot As String) As ResourceCatalogSyncResult
        ' Starts with one automatic retry allowed; the internal method turns that off when it
        ' calls itself.
        Return UpsertFromProjectInternal(project, repositoryRoot, allowAutoRecovery:=True)
    End Function

    Private Function UpsertFromProjectInternal(project As MSProject.Project,
                                               repositoryRoot As String,
                                               allowAutoRecovery As Boolean) As ResourceCatalogSyncResult
        ' Checked before the lock is taken, so a null project fails without touching the catalogue
        ' file.
        If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))

        Dim result As New ResourceCatalogSyncResult()
        Dim catalogPath = GetCatalogPath(repositoryRoot)

        Try
            ' The Using block holds the lock for the whole open-edit-save-close cycle, and because
            ' the Catch sits outside it, the lock is already released when the retry below sleeps.
            Using RepositoryExportFileLock.Acquire(catalogPath & ".lock", TimeSpan.FromSeconds(30))
                EnsureCatalogWorkbook(catalogPath)

                Dim app As Excel.Application = Nothing
                Dim workbook As Excel.Workbook = Nothing
                Dim worksheet As Excel.Worksheet = Nothing

                Try
                    app = New Excel.Application() With {.DisplayAlerts = False, .Visible = False}
                    workbook = app.Workbooks.Open(catalogPath)
                    worksheet = GetOrCreateResourceSheet(workbook)

                    Dim rowIndexByEmail = BuildRowIndexByEmail(worksheet)
                    ' One round-trip ("o") timestamp string is stamped on every row touched in
                    ' this run, so all rows from the same sync share an identical LastSeenUtc.
                    Dim nowUtc = DateTime.UtcNow.ToString("o")

                    ' Each non-null resource lands in exactly one of the skip, update or insert
                    ' branches, so Scanned always equals SkippedMissingEmail plus Updated plus
                    ' Inserted.
                    For Each resource As MSProject.Resource In project.Resources
                        If resource Is Nothing Then Continue For

                        result.Scanned += 1
                        Dim email = GetResourceEmail(resource)

                        If String.IsNullOrWhiteSpace(email) Then
                            result.SkippedMissingEmail += 1
                            Continue For
                        End If

                        Dim targetRow As Integer
                        ' The lookup ignores case, so a plan email that differs only in letter
                        ' case updates the stored row and rewrites its email with the plan's
                        ' casing.
                        If rowIndexByEmail.TryGetValue(email, targetRow) Then
                            WriteResourceToRow(worksheet, targetRow, resource, email, nowUtc)
                            result.Updated += 1
                        Else
                            ' Recomputed on each insert from the email column: with data in rows 2
                            ' to 5 the new row is 6, and because that row's email is then filled,
                            ' the next new resource goes to row 7.
                            targetRow = GetLastUsedRow(worksheet) + 1
                            WriteResourceToRow(worksheet, targetRow, resource, email, nowUtc)
                            ' Recording the new row means a second plan resource with the same
                            ' email updates this row instead of appending another, and is counted
                            ' as Updated.
                            rowIndexByEmail(email) = targetRow
                            result.Inserted += 1
                        End If
                    Next

                    ' Saves the written rows before cleanup; SafeCloseWorkbook in the Finally
                    ' block also closes with saving enabled.
                    workbook.Save()
                    Return result

                Finally
                    ' Cleanup runs on success and on any exception: close and quit first, then
                    ' release the sheet, workbook and application references from child to parent.
                    SafeCloseWorkbook(workbook)
                    SafeQuitExcel(app)
                    ReleaseComObject(worksheet)
                    ReleaseComObject(workbook)
                    ReleaseComObject(app)
                End Try
            End Using

        Catch ex As IO.IOException
            ' Only IOException is retried: the first failure waits one second and reruns the whole
            ' upsert with a fresh lock and Excel instance and with retry disabled. A failure on
            ' that second attempt is wrapped by CreateRecoveryException, and other exception types
            ' propagate unchanged.
            If allowAutoRecovery Then
                Threading.Thread.Sleep(1000)
                Return UpsertFromProjectInternal(project, repositoryRoot, allowAutoRecovery:=False)
            End If

            Throw RepositoryExportFileLock.CreateRecoveryException(CatalogFileName, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns catalogue entries whose email is NOT present in the given project's resources.
    '''
    ''' If the resulting list is non-empty the caller should offer to pre-populate the plan
    ''' with those resources, which is essential for a brand-new or empty plan so the user
    ''' can get going immediately.
    ''' </summary>
    Public Function GetMissingEntriesForProject(project As MSProject.Project,
                                                repositoryRoot As String) As List(Of ResourceCatalogEntry)

        Dim missingEntries As New List(Of ResourceCatalogEntry)
        ' An empty plan, or one whose resources have no emails, yields an empty set, so every
        ' catalogue entry is returned.
        Dim projectEmails = GetProjectEmails(project)

        ' ReadCatalogEntries already drops blank emails and later duplicates, so each email
        ' appears at most once in the result.
        For Each entry In ReadCatalogEntries(repositoryRoot)
            If Not projectEmails.Contains(entry.Email) Then
                missingEntries.Add(entry)
            End If
        Next

        Return missingEntries
    End Function

    ''' <summary>
    ''' Adds catalogue entries that are absent from the project.
    ''' Also writes the Initials field onto those resources once added.
    ''' </summary>
    Public Function ImportMissingIntoProject(project As MSProject.Project,
                                             repositoryRoot As String) As ResourceCatalogImportResult
        Dim result As New ResourceCatalogImportResult()
        ' The catalogue is read once here, and the project is left unchanged when nothing is
        ' missing.
        Dim missingEntries = GetMissingEntriesForProject(project, repositoryRoot)
        result.CatalogMissingCount = missingEntries.Count

        ' The early return leaves every field other than CatalogMissingCount as this method
        ' created it.
        If missingEntries.Count = 0 Then Return result

        ' Track emails already (attempted to be) added this run, to avoid duplicates
        ' within the same import pass if the catalogue itself had duplicate rows.
        Dim projectEmails = GetProjectEmails(project)

        For Each entry In missingEntries
            If projectEmails.Contains(entry.Email) Then
                result.SkippedExisting += 1
                Continue For
            End If

            ' A blank catalogue name falls back to the email, so the added resource always gets a
            ' non-empty name.
            Dim newResourceName = If(String.IsNullOrWhiteSpace(entry.Name), entry.Email, entry.Name)
            Dim newResource = project.Resources.Add(newResourceName)

            ' Initials and Group are assigned only when the catalogue has text. MaxUnits and the
            ' rates are always assigned, so blank catalogue cells become the 1 and 0 defaults from
            ' ReadCatalogEntries.
            If Not String.IsNullOrWhiteSpace(entry.Initials) Then
                newResource.Initials = entry.Initials
            End If

            newResource.MaxUnits = entry.MaxUnits
            newResource.StandardRate = entry.StandardRate
            newResource.OvertimeRate = entry.OvertimeRate

            If Not String.IsNullOrWhiteSpace(entry.GroupName) Then
                newResource.Group = entry.GroupName
            End If

            ' If neither email property can be set, the resource is still added and counted as
            ' Imported but has no email, so a later GetMissingEntriesForProject reports that entry
            ' as missing again.
            SetResourceEmail(newResource, entry.Email)
            ' Adding the email here lets the check above catch a repeat of it later in this same
            ' pass.
            projectEmails.Add(entry.Email)
            result.Imported += 1
        Next

        Return result
    End Function

    ' --- Private helpers ---

    Private Function ReadCatalogEntries(repositoryRoot As String) As List(Of ResourceCatalogEntry)
        Dim entries As New List(Of ResourceCatalogEntry)
        Dim catalogPath = GetCatalogPath(repositoryRoot)

        ' Uses the same lock file as the upsert, and may create an empty catalogue as a side
        ' effect of reading.
        Using RepositoryExportFileLock.Acquire(catalogPath & ".lock", TimeSpan.FromSeconds(30))
            EnsureCatalogWorkbook(catalogPath)

            Dim app As Excel.Application = Nothing
            Dim workbook As Excel.Workbook = Nothing
            Dim worksheet As Excel.Worksheet = Nothing

            Try
                app = New Excel.Application() With {.DisplayAlerts = False, .Visible = False}
                workbook = app.Workbooks.Open(catalogPath)
                ' Opening the sheet rewrites the header row, and the close in the Finally block
                ' saves, so even a read can modify the workbook file.
                worksheet = GetOrCreateResourceSheet(workbook)

                ' With only the header row this is 1, so the loop below runs zero times and an
                ' empty list is returned.
                Dim lastRow = GetLastUsedRow(worksheet)
                Dim seenEmails As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For rowIndex = 2 To lastRow
                    Dim email = GetCellText(worksheet, rowIndex, ColumnEmail)
                    If String.IsNullOrWhiteSpace(email) Then Continue For
                    ' The first row for an email wins; later rows with the same email in any
                    ' casing are ignored, the same rule BuildRowIndexByEmail uses.
                    If seenEmails.Contains(email) Then Continue For

                    ' Blank or non-numeric MaxUnits reads as 1 and blank rates as 0; Type is kept
                    ' as the text that WriteResourceToRow stored.
                    Dim entry As New ResourceCatalogEntry() With {
                        .Name = GetCellText(worksheet, rowIndex, ColumnName),
                        .Initials = GetCellText(worksheet, rowIndex, ColumnInitials),
                        .MaxUnits = GetCellDouble(worksheet, rowIndex, ColumnMaxUnits, 1),
                        .StandardRate = GetCellDouble(worksheet, rowIndex, ColumnStandardRate, 0),
                        .OvertimeRate = GetCellDouble(worksheet, rowIndex, ColumnOvertimeRate, 0),
                        .ResourceType = GetCellText(worksheet, rowIndex, ColumnType),
                        .GroupName = GetCellText(worksheet, rowIndex, ColumnGroup),
                        .Email = email
                    }
                    entries.Add(entry)
                    seenEmails.Add(email)
                Next

                Return entries

            Finally
                SafeCloseWorkbook(workbook)
                SafeQuitExcel(app)
                ReleaseComObject(worksheet)
                ReleaseComObject(workbook)
                ReleaseComObject(app)
            End Try
        End Using
    End Function

    Private Function BuildRowIndexByEmail(sheet As Excel.Worksheet) _
            As Dictionary(Of String, Integer)

        ' Maps each email to its first row, so duplicate rows further down are never targeted by
        ' the upsert.
        Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim lastRow = GetLastUsedRow(sheet)

        ' Scans up to the last non-empty email cell; blank-email rows inside that range are
        ' skipped but do not stop the scan.
        For rowIndex = 2 To lastRow
            Dim email = GetCellText(sheet, rowIndex, ColumnEmail)
            If String.IsNullOrWhiteSpace(email) Then Continue For
            If Not map.ContainsKey(email) Then map.Add(email, rowIndex)
        Next

        Return map
    End Function

    Private Sub WriteResourceToRow(sheet As Excel.Worksheet,
                                   rowIndex As Integer,
                                   resource As MSProject.Resource,
                                   email As String,
                                   nowUtc As String)
        SetCellValue(sheet, rowIndex, ColumnName, resource.Name)
        SetCellValue(sheet, rowIndex, ColumnInitials, resource.Initials)
        SetCellValue(sheet, rowIndex, ColumnMaxUnits, resource.MaxUnits)
        SetCellValue(sheet, rowIndex, ColumnStandardRate, resource.StandardRate)
        SetCellValue(sheet, rowIndex, ColumnOvertimeRate, resource.OvertimeRate)
        ' The resource type enum is stored as its integer value in text form, and reads return
        ' that text unchanged.
        SetCellValue(sheet, rowIndex, ColumnType, Convert.ToString(CInt(resource.Type)))
        SetCellValue(sheet, rowIndex, ColumnGroup, resource.Group)
        SetCellValue(sheet, rowIndex, ColumnEmail, email)
        ' Every column is overwritten from the plan, including blank Initials or Group, so
        ' catalogue values the plan lacks are replaced on update.
        SetCellValue(sheet, rowIndex, ColumnLastSeenUtc, nowUtc)
    End Sub

    ''' <summary>
    ''' Resources without an email never enter the set, so they cannot stop a catalogue entry from
    ''' counting as missing.
    ''' </summary>
    Private Function GetProjectEmails(project As MSProject.Project) As HashSet(Of String)
        Dim emails As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each resource As MSProject.Resource In project.Resources
            If resource Is Nothing Then Continue For
            Dim email = GetResourceEmail(resource)
            If String.IsNullOrWhiteSpace(email) Then Continue For
            emails.Add(email)
        Next

        Return emails
    End Function

    Private Function GetResourceEmail(resource As MSProject.Resource) As String
        Dim value As Object

        Try
            ' The property is looked up late-bound by name. "EMailAddress" is tried first, then
            ' "Email". If neither can be read, the email is treated as empty.
            value = CallByName(resource, "EMailAddress", CallType.Get)
        Catch
            Try
                value = CallByName(resource, "Email", CallType.Get)
            Catch
                value = Nothing
            End Try
        End Try

        If value Is Nothing Then Return String.Empty
        ' Trimmed so surrounding spaces don't defeat key matching; a present but blank value
        ' becomes an empty string, which callers treat as no email.
        Return Convert.ToString(value).Trim()
    End Function

    Private Sub SetResourceEmail(resource As MSProject.Resource, email As String)
        Try
            ' Tries the same two property names in the same order as GetResourceEmail.
            CallByName(resource, "EMailAddress", CallType.Let, email)
        Catch
            Try
                CallByName(resource, "Email", CallType.Let, email)
            Catch
                ' No email setter exposed — silently skip.
            End Try
        End Try
    End Sub

    Private Sub EnsureCatalogWorkbook(catalogPath As String)
        ' Returns without starting Excel when the file exists, leaving sheet and header repair to
        ' GetOrCreateResourceSheet.
        If IO.File.Exists(catalogPath) Then Return

        Dim app As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheet As Excel.Worksheet = Nothing

        Try
            app = New Excel.Application() With {.DisplayAlerts = False, .Visible = False}
            workbook = app.Workbooks.Add()
            ' The new workbook's first sheet is renamed rather than a sheet added, so the file
            ' holds the resource sheet from the start.
            worksheet = CType(workbook.Worksheets(1), Excel.Worksheet)
            worksheet.Name = SheetName
            WriteHeaders(worksheet)
            ' xlOpenXMLWorkbook matches the .xlsx extension in the catalogue file name.
            workbook.SaveAs(catalogPath, Excel.XlFileFormat.xlOpenXMLWorkbook)
            workbook.Close(True)

        Finally
            SafeCloseWorkbook(workbook)
            SafeQuitExcel(app)
            ReleaseComObject(worksheet)
            ReleaseComObject(workbook)
            ReleaseComObject(app)
        End Try
    End Sub

    Private Function GetOrCreateResourceSheet(workbook As Excel.Workbook) As Excel.Worksheet
        For Each ws As Excel.Worksheet In workbook.Worksheets
            ' Headers are rewritten even on an existing sheet, so edited header text is restored
            ' to match the column constants on every open.
            If String.Equals(ws.Name, SheetName, StringComparison.OrdinalIgnoreCase) Then
                WriteHeaders(ws)
                Return ws
            End If
        Next

        ' Worksheets.Add leaves any existing sheets in the workbook untouched.
        Dim newWs = CType(workbook.Worksheets.Add(), Excel.Worksheet)
        newWs.Name = SheetName
        WriteHeaders(newWs)
        Return newWs
    End Function

    Private Sub WriteHeaders(sheet As Excel.Worksheet)
        SetCellValue(sheet, HeaderRow, ColumnName, "Name")
        SetCellValue(sheet, HeaderRow, ColumnInitials, "Initials")
        SetCellValue(sheet, HeaderRow, ColumnMaxUnits, "MaxUnits")
        SetCellValue(sheet, HeaderRow, ColumnStandardRate, "StandardRate")
        SetCellValue(sheet, HeaderRow, ColumnOvertimeRate, "OvertimeRate")
        SetCellValue(sheet, HeaderRow, ColumnType, "Type")
        SetCellValue(sheet, HeaderRow, ColumnGroup, "Group")
        SetCellValue(sheet, HeaderRow, ColumnEmail, "Email")
        SetCellValue(sheet, HeaderRow, ColumnLastSeenUtc, "LastSeenUtc")
    End Sub

    Private Function GetLastUsedRow(sheet As Excel.Worksheet) As Integer
        Dim emailCol As Excel.Range = Nothing

        Try
            ' Starts at the bottom cell of the email column and jumps up to the last non-empty
            ' cell, like Ctrl+Up in Excel.
            emailCol = CType(sheet.Cells(sheet.Rows.Count, ColumnEmail), Excel.Range)
            Dim lastRow = emailCol.End(Excel.XlDirection.xlUp).Row
            ' On a sheet with no emails the jump stops at row 1, and Math.Max keeps the result at
            ' least 1, so callers' loops from row 2 do nothing and inserts start at row 2.
            Return Math.Max(lastRow, HeaderRow)
        Finally
            ReleaseComObject(emailCol)
        End Try
    End Function

    Private Function GetCellText(sheet As Excel.Worksheet, rowIndex As Integer, columnIndex As Integer) As String
        Dim cell As Excel.Range = Nothing

        Try
            cell = CType(sheet.Cells(rowIndex, columnIndex), Excel.Range)
            Dim value = cell.Value2
            If value Is Nothing Then Return String.Empty
            ' Value2 returns numbers as Double, so numeric cells come back as their text in the
            ' current culture.
            Return Convert.ToString(value).Trim()
        Finally
            ReleaseComObject(cell)
        End Try
    End Function

    Private Function GetCellDouble(sheet As Excel.Worksheet,
                                   rowIndex As Integer,
                                   columnIndex As Integer,
                                   defaultValue As Double) As Double
        Dim raw = GetCellText(sheet, rowIndex, columnIndex)
        Dim result As Double
        ' Parses in the current culture, the same one Convert.ToString used, so a stored Double
        ' round-trips, while text such as "n/a" falls back to the default.
        If Double.TryParse(raw, result) Then Return result
        Return defaultValue
    End Function

    Private Sub SetCellValue(sheet As Excel.Worksheet,
                             rowIndex As Integer,
                             columnIndex As Integer,
                             value As Object)
        Dim cell As Excel.Range = Nothing

        Try
            cell = CType(sheet.Cells(rowIndex, columnIndex), Excel.Range)
            ' Value2 takes the object as is, so Doubles stay numeric cells and strings become text
            ' cells.
            cell.Value2 = value
        Finally
            ReleaseComObject(cell)
        End Try
    End Sub

    Private Sub SafeCloseWorkbook(workbook As Excel.Workbook)
        If workbook Is Nothing Then Return
        Try
            ' Close(True) saves pending changes, which is how header rewrites made during a read
            ' reach the file; any error is swallowed so the cleanup continues.
            workbook.Close(True)
        Catch
        End Try
    End Sub

    Private Sub SafeQuitExcel(excelApp As Excel.Application)
        If excelApp Is Nothing Then Return
        Try
            ' Errors are swallowed so the COM releases that follow still run.
            excelApp.Quit()
        Catch
        End Try
    End Sub

    Private Sub ReleaseComObject(comObject As Object)
        If comObject Is Nothing Then Return
        Try
            ' FinalReleaseComObject drops all runtime references to the object at once, so the
            ' Excel process is not kept alive until garbage collection.
            Marshal.FinalReleaseComObject(comObject)
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' One row in the organisational resource catalogue.
''' </summary>
Public Class ResourceCatalogEntry
    ''' <summary>
    ''' Populated only by ReadCatalogEntries, one per distinct email, with numeric fields already
    ''' holding the defaults for blank cells.
    ''' </summary>
    Public Property Name As String
    Public Property Initials As String
    Public Property MaxUnits As Double
    Public Property StandardRate As Double
    Public Property OvertimeRate As Double
    ''' <summary>
    ''' Holds the Type column text, the integer value of the resource type as written by the upsert.
    ''' </summary>
    Public Property ResourceType As String
    Public Property GroupName As String
    Public Property Email As String
End Class

''' <summary>
''' Summary of a UpsertFromProject run.
''' </summary>
Public Class ResourceCatalogSyncResult
    ''' <summary>
    ''' Incremented before the email check, so resources skipped for a missing email are included.
    ''' </summary>
    Public Property Scanned As Integer
    Public Property Inserted As Integer
    Public Property Updated As Integer
    Public Property SkippedMissingEmail As Integer
End Class
