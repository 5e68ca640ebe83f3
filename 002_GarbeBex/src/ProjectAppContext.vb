' A single shared context object holds the Microsoft Project application and the current project,
' filling both lazily from the add-in host, and runs the ribbon-level operations on that project.
' Archive, RestoreArchive and CheckSchedule each call InitializeProject first. That call picks and
' activates a project, adds the material procurement resource, switches leveling to manual and
' checks for the WorkType enterprise field. Archive and RestoreArchive are a pair: archiving moves
' remaining work into Number10 as hours, and restoring turns it back into minutes and reschedules
' from the start of the week. Timesheet sync resolves a queue folder and passes each queued
' workbook to ApplyTimesheetEnvelopeToProject, then tallies the outcomes. Errors are caught per
' operation and shown in message boxes, some only when the Gdebug flag is set.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.MSProject
Imports Microsoft.Office.Tools.Ribbon
Imports System.Text.Json
Imports System.Net.Http
Imports System.Xml.Serialization
Imports Google.OrTools.LinearSolver
Imports GarbeBex.Core.Connections
Imports GarbeBex.TimesheetSync.Core

Partial Public NotInheritable Class ProjectAppContext
    ''' <summary>
    ''' Created eagerly; the constructor is private, so Instance is the only way to reach it and
    ''' every caller shares the same cached app and project.
    ''' </summary>
    Private Shared ReadOnly _instance As New ProjectAppContext()
    ''' <summary>
    ''' Filled on first read of App from Globals.ThisAddIn.Application, unless the setter assigned
    ''' it earlier.
    ''' </summary>
    Private _app As Microsoft.Office.Interop.MSProject.Application
    ''' <summary>
    ''' Cached after the first read of Project, so later changes to the active project are not seen
    ''' until InitializeProject, CheckSchedule or the setter replaces it.
    ''' </summary>
    Private _project As Microsoft.Office.Interop.MSProject.Project
    Private _lastMethod As String
    Private ReadOnly _templateService As TemplateService
    Private ReadOnly _customFieldService As CustomFieldService

    Public Property LastMethod As String
        Get
            Return _lastMethod
        End Get
        Set(value As String)
            _lastMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Both services receive this instance, so they work through the same App and Project as the
    ''' rest of the context.
    ''' </summary>
    Private Sub New()
        _templateService = New TemplateService(Me)
        _customFieldService = New CustomFieldService(Me)
    End Sub

    Public Shared ReadOnly Property Instance() As ProjectAppContext
        Get
            Return _instance
        End Get
    End Property

    ' Property to access the Microsoft Project application instance
    Public Property App As Microsoft.Office.Interop.MSProject.Application
        Get
            If _app Is Nothing Then
                _app = Globals.ThisAddIn.Application
            End If
            Return _app
        End Get
        Set(value As Microsoft.Office.Interop.MSProject.Application)
            _app = value
        End Set
    End Property

    ' Property to access the active Microsoft Project
    Public Property Project As Microsoft.Office.Interop.MSProject.Project
        Get
            ' If ActiveProject is Nothing, the field stays Nothing and the next read tries again.
            If _project Is Nothing Then
                _project = App.ActiveProject
            End If
            Return _project
        End Get
        Set(value As Microsoft.Office.Interop.MSProject.Project)
            _project = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Project, this reads ActiveProject fresh on every call, leaves the cache untouched,
    ''' and throws instead of returning Nothing.
    ''' </summary>
    Public Function GetActiveProjectOrThrow() As Microsoft.Office.Interop.MSProject.Project
        Dim application = App()
        If application Is Nothing OrElse application.ActiveProject Is Nothing Then
            Throw New InvalidOperationException("No active Microsoft Project is available.")
        End If

        Return application.ActiveProject
    End Function

    Public Sub InitializeProject()
        Try
            If App IsNot Nothing Then
                If App.ActiveProject Is Nothing Then
                    ' With no active project, the last entry of the 1-based Projects collection is
                    ' chosen; with three open projects that is Projects(3).
                    MessageBox.Show("No project is currently active. Setting it!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If (App.Projects.Count > 0) Then
                        _project = App.Projects(App.Projects.Count)
                        Project.Activate()
                    Else
                        MessageBox.Show("No projects are currently open.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                Else
                    _project = App.ActiveProject
                    Project.Activate()
                End If
            Else
                MessageBox.Show("Microsoft Project application is not available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Runs before the leveling and enterprise-field steps, so the resource is ensured even
            ' when those later checks end the method early.
            EnsureMaterialProcurementResource(Project)


            ' Leveling is made manual so that resource leveling only happens when it is run
            ' explicitly, as CheckSchedule does.
            If Project.Application.AutoLevel Then
                MessageBox.Show("Auto leveling is enabled. Disabling it.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Project.Application.AutoLevel = False
            End If

            Project.Application.LevelingOptions(False)

            ' A missing WorkType field returns early. An exception also exits, so the template
            ' file below is only managed after every step succeeded.
            If Not EnterpriseFieldsExist() Then
                If Globals.ThisAddIn.Gdebug Then
                    MessageBox.Show("Enterprise fields do not exist in this project.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return
            End If

        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug Then
                MessageBox.Show("An error occurred initializing the app: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Exit Sub
        End Try
        Dim manager As New TemplateFileManager()
        manager.ManageCustomSolutionsFile()

    End Sub

    Public Sub RunTimesheetIngestionCycle(pmIdentity As String)
        Try
            Dim actor = pmIdentity
            ' A blank identity falls back to the Windows user name, so the queue service always
            ' receives an actor.
            If String.IsNullOrWhiteSpace(actor) Then
                actor = Environment.UserName
            End If

            Dim queueRootDirectory = ResolveTimesheetQueueRootDirectory()
            If String.IsNullOrWhiteSpace(queueRootDirectory) Then
                MessageBox.Show("Unable to resolve a timesheet queue directory.", "Sync Timesheets", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            _timesheetPmIdentity = actor
            Dim queueService As New TimesheetQueueSyncService()
            Dim ingestionService As New TimesheetIngestionService()

            ' The queue service drives the loop; for each workbook it invokes this lambda, which
            ' applies the envelope to the project through one shared ingestion service.
            Dim results = queueService.ProcessQueue(
                queueRootDirectory,
                actor,
                Function(workbookPath, envelope) ApplyTimesheetEnvelopeToProject(ingestionService, workbookPath, envelope))

            Dim processed As Integer = 0
            Dim failed As Integer = 0
            Dim skipped As Integer = 0

            For Each item In results
                Select Case item.Status
                    ' Ingested and partly ingested both count as processed. Any status other than
                    ' these or FailedAndArchived is counted as skipped.
                    Case TimesheetQueueStatus.IngestedAndArchived, TimesheetQueueStatus.PartiallyIngestedAndArchived
                        processed += 1
                    Case TimesheetQueueStatus.FailedAndArchived
                        failed += 1
                    Case Else
                        skipped += 1
                End Select
            Next

            MessageBox.Show(
                "Timesheet sync completed." & vbCrLf &
                "Queue: " & queueRootDirectory & vbCrLf &
                "Processed: " & CStr(processed) & vbCrLf &
                "Failed: " & CStr(failed) & vbCrLf &
                "Skipped: " & CStr(skipped),
                "Sync Timesheets",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("An error occurred during timesheet sync: " & ex.Message, "Sync Timesheets", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resolution order: the connection profile's canonical repository location, then the stored or
    ''' prompted repository directory, else empty. A base of "D:\Repo" yields "D:\Repo\timesheet".
    ''' </summary>
    Private Function ResolveTimesheetQueueRootDirectory() As String
        Dim baseDirectory = String.Empty

        Dim connectionManager = Globals.ThisAddIn.PlatformConnectionManager
        If connectionManager IsNot Nothing Then
            Dim profile = connectionManager.ResolveProfile(GetProjectIdentity(Project))
            If profile IsNot Nothing Then
                ' Repository folders are ensured before the location is read, so the returned path
                ' refers to folders that have been set up.
                connectionManager.EnsureRepositoryFolders(profile)
                baseDirectory = If(profile.Repository?.CanonicalLocation, String.Empty)
            End If
        End If

        If String.IsNullOrWhiteSpace(baseDirectory) Then
            Dim repositorySettings As New RepositoryDirectorySettings()
            baseDirectory = repositorySettings.GetOrPromptRepositoryDirectory()
        End If

        If String.IsNullOrWhiteSpace(baseDirectory) Then
            Return String.Empty
        End If

        Return Path.Combine(baseDirectory, "timesheet")
    End Function

    ''' <summary>
    ''' FullName is preferred; Name is the fallback when FullName is blank, and a null project gives
    ''' an empty identity for profile lookup.
    ''' </summary>
    Private Shared Function GetProjectIdentity(project As Microsoft.Office.Interop.MSProject.Project) As String
        If project Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(project.FullName) Then
            Return project.FullName
        End If

        Return project.Name
    End Function

    Private Function EnterpriseFieldsExist() As Boolean
        Dim enterpriseFieldExists As Boolean

        Try
            ' Only whether this lookup throws matters; the returned constant is not used.
            Dim checkField As [Microsoft].Office.Interop.MSProject.PjField = Project.Application.FieldNameToFieldConstant("WorkType", [Microsoft].Office.Interop.MSProject.PjFieldType.pjTask)
            enterpriseFieldExists = True
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug Then
                Add_dev_item.AppendLog("We checked for Worktype and got this : " & ex.Message)
            End If
            ' Clears the VB Err object as well, so later On Error-style checks do not see this
            ' handled failure.
            Err.Clear()
            enterpriseFieldExists = False
        End Try
        Return enterpriseFieldExists
    End Function

    Friend Function HasEnterpriseFields() As Boolean
        Return EnterpriseFieldsExist()
    End Function

    ''' <summary>
    ''' Only active tasks are touched. Leaf tasks at 100% are unpublished and leaf tasks at 0% are
    ''' deactivated. Partly done leaf tasks have their remaining work saved to Number10, zeroed and
    ''' unpublished.
    ''' </summary>
    Public Sub Archive()

        Try

            InitializeProject()
            Project.Activate()
            Dim archiveUpdatedCount As Integer = 0
            Project.Application.OutlineShowAllTasks()
            For Each tas As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                ' Blank rows in Project.Tasks come back as Nothing and are skipped.
                If tas Is Nothing Then Continue For
                If tas.Active Then
                    If tas.PercentComplete = 100 AndAlso Not tas.Summary Then
                        tas.IsPublished = False
                        archiveUpdatedCount += 1

                    ElseIf tas.PercentComplete = 0 AndAlso Not tas.Summary Then
                        tas.Active = False
                        archiveUpdatedCount += 1

                    ElseIf tas.PercentComplete < 100 AndAlso Not tas.Summary Then
                        ' RemainingWork is in minutes, so 480 minutes is stored as 8 hours;
                        ' RestoreArchive multiplies by 60 to undo this.
                        tas.Number10 = tas.RemainingWork / 60
                        tas.RemainingWork = 0
                        tas.IsPublished = False
                        archiveUpdatedCount += 1

                    End If
                End If
            Next

            ' Summary tasks are handled in a second pass, after their leaf tasks; only those still
            ' at 0% are deactivated.
            For Each tas As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                If tas Is Nothing Then Continue For
                If tas.Active AndAlso tas.PercentComplete = 0 AndAlso tas.Summary Then
                    tas.Active = False
                    archiveUpdatedCount += 1
                End If
            Next

            ' Both spellings are written because either field name may exist; a missing one is
            ' swallowed inside SetArchiveProjectField.
            SetArchiveProjectField("ArchiveStatus", "Archive")
            SetArchiveProjectField("Archive_Status", "Archive")

            If archiveUpdatedCount > 0 Then
                MessageBox.Show("Archive setup updated " & archiveUpdatedCount & " task(s)." & vbCrLf &
                                "Previous remaining work is in the Number10 column." & vbCrLf &
                                "Use 'Push to Provider' to sync these changes.", "Archive Setup Success!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("No tasks needed to be changed." & vbCrLf &
                                "Use 'Push to Provider' to sync if needed.", "Archive Setup Success!", MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred in archive: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    Public Sub RestoreArchive()

        Try
            InitializeProject()
            Project.Activate()

            Dim reactivatedTasks As Integer = 0
            Dim restoredRemainingWorkTasks As Integer = 0
            Project.Application.OutlineShowAllTasks()

            For Each tas As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                If tas Is Nothing Then Continue For
                ' Any inactive task at 0% is reactivated, summaries included, which reverses both
                ' deactivation paths in Archive.
                If Not tas.Active AndAlso tas.PercentComplete = 0 Then
                    tas.Active = True
                    reactivatedTasks += 1
                End If

                ' Restores only tasks that Archive zeroed, where Number10 holds a positive value.
                ' Clearing Number10 afterwards stops a second run from restoring twice.
                If Not tas.Summary AndAlso
               tas.RemainingWork = 0 AndAlso
               tas.Number10 > 0 Then

                    ' Hours are converted back to whole minutes; for example 7.5 becomes 450 and
                    ' 0.01 becomes 0.6, which rounds to 1.
                    tas.RemainingWork = CInt(Math.Round(tas.Number10 * 60, MidpointRounding.AwayFromZero))
                    tas.Number10 = 0
                    restoredRemainingWorkTasks += 1
                End If

            Next

            Dim currentStatusDate = Now()
            ' DayOfWeek counts Sunday as 0, so Sunday gives -1 and is wrapped to 6; Wednesday
            ' gives 2. The date keeps the current time of day.
            Dim daysSinceMonday = CInt(currentStatusDate.DayOfWeek) - 1
            If daysSinceMonday < 0 Then
                daysSinceMonday += 7
            End If

            Dim startOfWeekDate = currentStatusDate.AddDays(-daysSinceMonday)
            ' The status date is moved to Monday only for the reschedule, then set back to the
            ' current moment.
            Project.StatusDate = startOfWeekDate
            Project.Application.UpdateProject(True, startOfWeekDate, [Microsoft].Office.Interop.MSProject.PjProjectUpdate.pjReschedule)
            Project.StatusDate = currentStatusDate

            ' Writing an empty string clears the archive marker that Archive set.
            SetArchiveProjectField("ArchiveStatus", String.Empty)
            SetArchiveProjectField("Archive_Status", String.Empty)

                MessageBox.Show("Restore completed." & vbCrLf &
                            "Tasks reactivated: " & reactivatedTasks & vbCrLf &
                            "Tasks with remaining work restored from Number10: " & restoredRemainingWorkTasks & vbCrLf &
                            "Use 'Push to Provider' to sync these changes.", "Restore Archive", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug Then
                MessageBox.Show("An error occurred in restore archive: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The name is resolved as a project-level field and written on the project summary task. An
    ''' unknown name throws, which is reported only in debug mode.
    ''' </summary>
    Private Sub SetArchiveProjectField(fieldName As String, fieldValue As String)
        Try
            Dim [field] As Microsoft.Office.Interop.MSProject.PjField = Project.Application.FieldNameToFieldConstant(fieldName, Microsoft.Office.Interop.MSProject.PjFieldType.pjProject)
            Dim summaryTask = GetProjectSummaryTaskSafe(Project)

            If summaryTask IsNot Nothing Then
                summaryTask.SetField([field], fieldValue)
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug Then
                MessageBox.Show("Field '" & fieldName & "' is not available: " & ex.Message, "Archive Field", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the summary task cannot be read, so callers just
    ''' skip the write.
    ''' </summary>
    Private Function GetProjectSummaryTaskSafe(project As Microsoft.Office.Interop.MSProject.Project) As Microsoft.Office.Interop.MSProject.Task
        If project Is Nothing Then
            Return Nothing
        End If

        Try
            Return project.ProjectSummaryTask
        Catch
            Return Nothing
        End Try
    End Function
    Public Sub CheckSchedule()

        Try

            InitializeProject()
            Project.Activate()
            ' If the cached project is not the active one, the user is told and the cache is
            ' replaced by the active project.
            If Project.Name <> App.ActiveProject.Name Then
                MsgBox("We have switched to this project")

            End If
            Project = App.ActiveProject
            Project.Activate()
            App.OutlineShowAllTasks()
            For Each task As [Microsoft].Office.Interop.MSProject.Task In Project.Tasks

                If task IsNot Nothing AndAlso task.Summary AndAlso task.Assignments.Count > 0 Then
                    ' Deletes from the last assignment down, because removing one shifts the
                    ' indices of those after it.
                    For i As Integer = task.Assignments.Count To 1 Step -1
                        task.Assignments(i).Delete()
                    Next

                End If

            Next

            ' Only leveling is inside the undo transaction; the summary-assignment deletions above
            ' are separate undo steps. Finally closes the transaction even when LevelMe throws.
            Project.Application.OpenUndoTransaction("CheckSchedule")
            Try
                LevelMe()
            Finally
                App.CloseUndoTransaction()
            End Try

            MessageBox.Show("The schedule has been checked. Resource assignments have been leveled via our best effort." & vbCrLf & "Please review!", "Check Schedule", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("An error occurred in check schedule: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
