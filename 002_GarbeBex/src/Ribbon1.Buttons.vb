' Ribbon click handlers that gate each add-in feature and then hand the work to
' ProjectAppContext.Instance or to workflow and service classes. Most schedule and template
' handlers first check Globals.ThisAddIn.subscriptionActive, while catalog, role and lock actions
' instead run UserRoleManager's role-file setup and admin check. The admin toggle sets
' Globals.ThisAddIn.AdminMode, which the lock manager requires and which is cleared when the
' toggle is turned off after checking in the Bulk file. Whenever subscription, role or admin state
' may have changed, RefreshQuoteImportAccess recomputes whether ImportMarginButton is enabled.
' Exceptions from the delegated work are caught and shown in message boxes.
Option Strict Off

Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Ribbon
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows.Forms

Partial Public Class Ribbon1
    Inherits RibbonBase

    Friend WithEvents Separator2 As RibbonSeparator
    Friend WithEvents Separator1 As RibbonSeparator

    ''' <summary>
    ''' Write-only, so callers can hand in a task provider but cannot read it back through this
    ''' property; the value lands in _mspProvider for the rest of the partial class.
    ''' </summary>
    Public WriteOnly Property MspProvider As ITaskProvider
        Set(value As ITaskProvider)
            _mspProvider = value

        End Set
    End Property



    ''' <summary>
    ''' Restores the schedule archive through the shared ProjectAppContext, but only while the
    ''' subscription is active; otherwise it only shows the standard subscription warning.
    ''' </summary>
    Private Sub RestoreArchive_Click(sender As Object, e As RibbonControlEventArgs) Handles RestoreArchive.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.RestoreArchive()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred restoring the schedule archive: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' The caught exception also sets the VB Err object, so clearing it here keeps a stale
            ' Err.Number from being seen later, for example by the check at the top of
            ' DebugToggleButton_Click.
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' With an inactive subscription this blocks the calling thread for 2000 ms before returning;
    ''' with an active one it returns at once. Called on the UI thread, the ribbon stays
    ''' unresponsive for those two seconds.
    ''' </summary>
    Private Sub InitializeSubscription()
        If Not Globals.ThisAddIn.subscriptionActive Then
            Threading.Thread.Sleep(2000)
        End If
    End Sub

    ''' <summary>
    ''' IsError is False, so references to this member raise a compiler warning rather than an
    ''' error, and the Handles clause still wires the button. The handler toggles between Project
    ''' Online Migration mode and Standard Provider mode, or runs the Standard save-and-export.
    ''' </summary>
    <Obsolete("CreatePWAProject_Click is deprecated and will be removed in a future release.", False)>
    Private Sub CreatePWAProject_Click(sender As Object, e As RibbonControlEventArgs) Handles CreatePWAProject.Click
        Try
            ' One manager serves both branches, so the mode check, the transfer and any mode
            ' switch all go through the same instance.
            Dim templateFileManager As New TemplateFileManager()

            ' Check if we're in Project Online Migration mode
            If templateFileManager.IsProjectOnlineMigrationModeActive(True) Then
                ' Transfer files from Project Online to repository
                templateFileManager.TransferProjectOnlineFilesToRepository()

                ' In migration mode the transfer always runs first; the user is only then asked
                ' whether to leave migration mode, and answering No keeps the project in migration
                ' mode for the next click.
                Dim switchToStandardAnswer As DialogResult = MessageBox.Show(
                    "Transfer complete. Switch this project to Standard Provider mode now?",
                    "Project Actions",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)

                ' Only an explicit Yes switches modes; closing the box gives No and leaves the
                ' mode unchanged.
                If switchToStandardAnswer = DialogResult.Yes Then
                    templateFileManager.SetStandardProviderMode()
                End If
            Else
                ' In Standard mode - unified create/save/export workflow.
                Dim providerPrompt As DialogResult = MessageBox.Show(
                    "This project is currently in Standard Provider mode." & Environment.NewLine &
                    "Select Yes to switch to Project Online Migration mode and transfer files," & Environment.NewLine &
                    "No to continue Standard export, or Cancel to stop.",
                    "Project Actions",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Question)

                ' Cancel returns before the label and profile refreshes at the end, so the ribbon
                ' is left exactly as it was.
                If providerPrompt = DialogResult.Cancel Then
                    Return
                ElseIf providerPrompt = DialogResult.Yes Then
                    ' The mode is switched before the transfer; if the transfer throws, nothing
                    ' reverts the switch, so the project stays in migration mode and the error box
                    ' is shown.
                    templateFileManager.SetProjectOnlineMigrationMode()
                    templateFileManager.TransferProjectOnlineFilesToRepository()
                Else
                    Dim coordinator As New RepositoryExportCoordinator()
                    Dim exportResult As ExportRunResult = coordinator.SaveAndExportActiveProject(Globals.ThisAddIn.Application, True)
                    ' The label follows the export result: if ProjectAlreadyExisted is True the
                    ' button reads "Save + Refresh Capacity", otherwise "Create + Save + Refresh
                    ' Capacity".
                    Me.CreatePWAProject.Label = If(exportResult.ProjectAlreadyExisted, "Save + Refresh Capacity", "Create + Save + Refresh Capacity")
                End If
            End If

            ' Runs on every path that did not cancel or throw, and it runs after any label set
            ' above.
            UpdateCreateProjectButtonLabel()
            RefreshProfileSummaryDisplay()
        Catch ex As Exception
            MessageBox.Show("An error occurred while running project file transfer/export: " & ex.Message,
                            "Project Actions",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the add-deliverable workflow only after disposing any live instances of the three
    ''' item forms, so Add_item does not meet leftovers from a previous run.
    ''' </summary>
    Private Sub AddDeliverableButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AddDeliverableButton.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ' Dispose existing forms before making new ones.
                If ThisAddIn.MyForms.AddItemI IsNot Nothing AndAlso Not ThisAddIn.MyForms.AddItemI.IsDisposed = True Then
                    ThisAddIn.MyForms.AddItemI.Dispose()
                End If

                If ThisAddIn.MyForms.ItemTypeI IsNot Nothing AndAlso Not ThisAddIn.MyForms.ItemTypeI.IsDisposed = True Then
                    ThisAddIn.MyForms.ItemTypeI.Dispose()
                End If

                If ThisAddIn.MyForms.ItemAddFormI IsNot Nothing AndAlso Not ThisAddIn.MyForms.ItemAddFormI.IsDisposed = True Then
                    ThisAddIn.MyForms.ItemAddFormI.Dispose()
                End If

                ' Reached only after all three forms have been dealt with; an exception from
                ' Add_item goes to the catch below.
                Call Add_dev_item.Add_item()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            ' Errors are shown whether or not debug mode is on. Unlike the other
            ' handlers, Err is not cleared here.
            MessageBox.Show("An error occurred adding the deliverables: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Clears any leftover Err state first, then mirrors the toggle's new Checked value into
    ''' Gdebug; the warning box appears only when debug mode is switched on.
    ''' </summary>
    Private Sub DebugToggleButton_Click(sender As Object, e As RibbonControlEventArgs) Handles DebugToggleButton.Click
        If Err.Number <> 0 Then Err.Clear()

        If DebugToggleButton.Checked = False Then
            Globals.ThisAddIn.Gdebug = False
        Else
            Globals.ThisAddIn.Gdebug = True
            MessageBox.Show(" System is in Debug Mode!")
        End If
    End Sub

    ''' <summary>
    ''' Shows an about box built from VersionHelper's publish version, the current subscription flag
    ''' and the EULA path. The subscription Boolean is concatenated as text, so it shows as True or
    ''' False.
    ''' </summary>
    Private Sub VersionButton_Click(sender As Object, e As RibbonControlEventArgs) Handles VersionButton.Click
        ' Gets the executing assembly of the add-in
        Dim assemblyVersion = System.Reflection.Assembly.GetExecutingAssembly()

        ' Uses VersionHelper to get the current published version dynamically
        Dim version = VersionHelper.GetPublishVersion()

        ' Name of the assembly / add-in
        Dim assemblyName = assemblyVersion.GetName().Name

        ' Gets the currently signed-in user domain name
        Dim userDomainName = Environment.UserDomainName()

        ' EULA file path
        Dim eulaPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "EULA.txt")

        ' Display version in a message box with EULA path
        MessageBox.Show("You are using IBPM" & vbCr & "Version: " & version & vbCr & vbCr & _
                        "Active Subscription:  " & Globals.ThisAddIn.subscriptionActive & vbCr & vbCr &
                        "EULA: " & eulaPath, "(c) Ralrirex Control Inc.")

    End Sub

    ''' <summary>
    ''' Quote import passes three gates in order: active subscription, an initialized role file,
    ''' then the quote-import permission. Every refusal calls RefreshQuoteImportAccess so the
    ''' button's enabled state catches up with the condition that just failed.
    ''' </summary>
    Private Sub ImportMarginButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ImportMarginButton.Click
        Try
            If Not Globals.ThisAddIn.subscriptionActive Then
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                RefreshQuoteImportAccess()
                Return
            End If

            Dim userRoleManager As New UserRoleManager()
            ' A False result means the role file could not be made ready; the handler stops
            ' without a further message of its own, since any prompting is left to the Interactive
            ' call.
            If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
                RefreshQuoteImportAccess()
                Return
            End If

            Dim quoteImportPermissionService As New QuoteImportPermissionService()
            ' Checked only after the role file is ready; the denial text comes from the same
            ' service that made the decision, so both stay in step.
            If Not quoteImportPermissionService.CanUseQuoteImport() Then
                MessageBox.Show(quoteImportPermissionService.GetDeniedMessage(), "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                RefreshQuoteImportAccess()
                Return
            End If

            ' Runs only when all three gates pass; exceptions from the import land in the catch
            ' below, which clears Err like the other subscription-gated handlers.
            Call QuoteImportWorkflow.ImportQuoteAndGenerateProject()
        Catch ex As Exception
            MessageBox.Show("An error occurred importing the margin: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Subscription-gated pass-through to ProjectAppContext.UpdateStatus; failures are shown and
    ''' Err is cleared.
    ''' </summary>
    Private Sub UpdateStatus_Click(sender As Object, e As RibbonControlEventArgs) Handles UpdateStatus.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.UpdateStatus()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred updating the status: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try


    End Sub

    ''' <summary>
    ''' Subscription-gated call to AddProcurementService.AddProcurement; the error text calls it a
    ''' procurement import.
    ''' </summary>
    Private Sub UpdateProc_Click(sender As Object, e As RibbonControlEventArgs) Handles UpdateProc.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                Call AddProcurementService.AddProcurement()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred importing procurement: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.CheckSchedule, with the same error handling as
    ''' its sibling handlers.
    ''' </summary>
    Private Sub CheckSchedule_Click(sender As Object, e As RibbonControlEventArgs) Handles CheckSchedule.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.CheckSchedule()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred checking the schedule: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.ChangeManager.
    ''' </summary>
    Private Sub ChangeManager_Click(sender As Object, e As RibbonControlEventArgs) Handles ChangeManager.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.ChangeManager()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred changing the manager: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.ChangeResource; the error text refers to
    ''' updating resources.
    ''' </summary>
    Private Sub ChangeResource_Click(sender As Object, e As RibbonControlEventArgs) Handles ChangeResource.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.ChangeResource()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred updating the resources: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Subscription-gated call that moves the task currently selected in the project to AI
    ''' execution via ProjectAppContext.
    ''' </summary>
    Private Sub SwapToAiExecutionButton_Click(sender As Object, e As RibbonControlEventArgs) Handles SwapToAiExecutionButton.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.SwapSelectedTaskToAiExecution()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred while swapping task execution to AI: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.Archive, the counterpart of
    ''' RestoreArchive_Click above.
    ''' </summary>
    Private Sub Archive_Click(sender As Object, e As RibbonControlEventArgs) Handles Archive.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.Archive()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred archiving the schedule: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.TransferTask.
    ''' </summary>
    Private Sub TransferTask_Click(sender As Object, e As RibbonControlEventArgs) Handles TransferTask.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.TransferTask()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred transfering the tasks: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Creates a template through ProjectAppContext, then disposes the template selection and
    ''' custom solution entry forms held in ThisAddIn.MyForms.
    ''' </summary>
    Private Sub CreateTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles CreateTemplate.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.CreateTemplate()
                ' The disposals run only when CreateTemplate returned without throwing; after an
                ' exception the catch runs and both forms are left as they were.
                ThisAddIn.MyForms.TemplateSelectionFormI.Dispose()
                ThisAddIn.MyForms.CustomSolutionEntryFormI.Dispose()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred creating the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Subscription-gated call to ProjectAppContext.SaveTemplate; unlike create and edit, no forms
    ''' are disposed afterwards.
    ''' </summary>
    Private Sub SaveTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles SaveTemplate.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.SaveTemplate()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred saving the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Same shape as CreateTemplate_Click: edit through ProjectAppContext, then dispose the same
    ''' two forms, only when EditTemplate did not throw.
    ''' </summary>
    Private Sub EditTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles EditTemplate.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then
                ProjectAppContext.Instance.EditTemplate()
                ThisAddIn.MyForms.TemplateSelectionFormI.Dispose()
                ThisAddIn.MyForms.CustomSolutionEntryFormI.Dispose()
            Else
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred editing the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Runs one timesheet ingestion cycle for the signed-in Windows user; an inactive subscription
    ''' returns early after the warning.
    ''' </summary>
    Private Sub SyncTimesheetsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles SyncTimesheetsButton.Click
        Try
            If Not Globals.ThisAddIn.subscriptionActive Then
                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' Environment.UserName is the logon name without the domain part, so that bare name is
            ' what the ingestion cycle receives.
            Dim currentUser = Environment.UserName
            ProjectAppContext.Instance.RunTimesheetIngestionCycle(currentUser)
        Catch ex As Exception
            MessageBox.Show("An error occurred syncing timesheets: " & ex.Message, "Sync Timesheets", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the toggle has already flipped, so Checked holds the requested new state. Turning
    ''' on needs an initialized role file and an admin assignment; turning off checks in the Bulk
    ''' file and clears AdminMode.
    ''' </summary>
    Private Sub AdminToggleButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AdminToggleButton.Click

        Dim userRoleManager As New UserRoleManager()
        Dim templateFileManager As New TemplateFileManager()

        ' This gate applies in both directions: if the role file cannot be initialized while
        ' switching off, the handler returns before the Bulk check-in, with the toggle and
        ' AdminMode forced to False.
        If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
            AdminToggleButton.Checked = False
            Globals.ThisAddIn.AdminMode = False
            RefreshQuoteImportAccess()
            Return
        End If

        ' The admin check applies only when switching on, so a user who has lost the admin role
        ' can still turn admin mode off.
        If AdminToggleButton.Checked AndAlso Not userRoleManager.IsCurrentUserAdmin() Then
            MessageBox.Show("You are not assigned as an admin in UserRoles.xml.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Unchecking by code keeps the ribbon toggle and AdminMode agreeing after a refusal.
            AdminToggleButton.Checked = False
            Globals.ThisAddIn.AdminMode = False
            RefreshQuoteImportAccess()
            Return
        End If

        If AdminToggleButton.Checked = True Then

            ' AdminMode is set before the prompts, so the role, import and catalog steps opened
            ' from here already see admin mode on.
            Globals.ThisAddIn.AdminMode = True
            ' Three independent Yes/No prompts follow in a fixed order: review roles, import the
            ' component list, manage catalog records. Answering No to one does not skip the later
            ' ones.
            Dim rolePromptResult = MessageBox.Show("Do you want to review user roles now?", "Admin Mode", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If rolePromptResult = DialogResult.Yes Then
                OpenRoleManagementDialog()
            End If

            Dim componentPromptResult = MessageBox.Show("Do you want to import Component List.xlsx into ComponentCatalog.xml now?", "Component Catalog Import", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If componentPromptResult = DialogResult.Yes Then
                ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook()
            End If

            Dim manageCatalogPromptResult = MessageBox.Show("Do you want to manage component catalog records now?", "Component Catalog", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If manageCatalogPromptResult = DialogResult.Yes Then
                OpenComponentCatalogManagementDialog()
            End If

        Else
            ' Leaving admin mode, so check in the Bulk file

            ' AdminMode still reads True during the check-in, which words its comment by it, and is
            ' cleared even if CheckInFile throws.
            Try
                ' The Try/Finally ensures AdminMode ends False even when the check-in throws; that
                ' exception is not caught here, so the refreshes below are then skipped.
                templateFileManager.CheckInFile("Bulk", 0)
            Finally
                Globals.ThisAddIn.AdminMode = False
            End Try

        End If

        ' Both refreshes run on the normal end of either branch, so the quote-import button and
        ' the admin-only controls follow the new mode.
        RefreshQuoteImportAccess()
        RefreshAdminOnlyControls()
    End Sub

    ''' <summary>
    ''' Opens the component catalog dialog for admins only. This path checks the admin assignment
    ''' directly and does not run the role-file initialization first.
    ''' </summary>
    Private Sub OpenComponentCatalogManagementDialog()
        Try
            Dim userRoleManager As New UserRoleManager()
            If Not userRoleManager.IsCurrentUserAdmin() Then
                MessageBox.Show("You are not assigned as an admin in UserRoles.xml.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' Using disposes the modal dialog once it closes, whatever result it returned.
            Using dialog As New ComponentCatalogManagementDialog()
                dialog.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show("An error occurred opening component catalog management: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the current role assignments, lets an admin edit them in a modal dialog, and saves
    ''' them. The save call decides whether the change is allowed; a failure ends the method with a
    ''' warning instead of an exception.
    ''' </summary>
    Private Sub OpenRoleManagementDialog()

        Try
            Dim userRoleManager As New UserRoleManager()
            If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
                Return
            End If

            Dim existingAssignments = userRoleManager.GetAssignments()
            Using dialog As New RoleManagementDialog(existingAssignments)
                ' Any result other than OK, including closing the window, returns without saving,
                ' and no refresh runs.
                If dialog.ShowDialog() <> DialogResult.OK Then
                    Return
                End If

                ' Assignments are rebuilt from the dialog before it is disposed at End Using; the
                ' save must happen inside this block while the dialog is still alive.
                Dim updatedAssignments = dialog.BuildAssignments()
                If Not userRoleManager.SaveAssignmentsInteractive(updatedAssignments) Then
                    MessageBox.Show("Failed to save user roles. Ensure you are assigned as admin.",
                                    "Save Failed",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                    Return
                End If
            End Using

            ' Reached only after a successful save; the refreshes follow because saved roles can
            ' change who may import quotes or see admin-only controls.
            MessageBox.Show("User roles saved.", "Roles", MessageBoxButtons.OK, MessageBoxIcon.Information)
            RefreshQuoteImportAccess()
            RefreshAdminOnlyControls()
        Catch ex As Exception
            MessageBox.Show("An error occurred updating user roles: " & ex.Message,
                            "Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Admin-only import of the component list into the catalog; unlike the schedule actions, it
    ''' does not check the subscription.
    ''' </summary>
    Private Sub ImportComponentListButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ImportComponentListButton.Click
        Try
            Dim userRoleManager As New UserRoleManager()
            If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
                Return
            End If

            If Not userRoleManager.IsCurrentUserAdmin() Then
                MessageBox.Show("You are not assigned as an admin in UserRoles.xml.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ComponentCatalogImportWorkflow.ImportFromRepositoryWorkbook()
        Catch ex As Exception
            MessageBox.Show("An error occurred importing component list items: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same admin gate as the component list import, here feeding
    ''' CustomSolutionsImportWorkflow.ImportFromDataset.
    ''' </summary>
    Private Sub ImportCustomSolutionsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ImportCustomSolutionsButton.Click
        Try
            Dim userRoleManager As New UserRoleManager()
            If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
                Return
            End If

            If Not userRoleManager.IsCurrentUserAdmin() Then
                MessageBox.Show("You are not assigned as an admin in UserRoles.xml.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            CustomSolutionsImportWorkflow.ImportFromDataset()
        Catch ex As Exception
            MessageBox.Show("An error occurred importing custom solutions: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shares OpenComponentCatalogManagementDialog with the admin toggle, so both routes run the
    ''' same admin check.
    ''' </summary>
    Private Sub ManageComponentItemsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ManageComponentItemsButton.Click
        OpenComponentCatalogManagementDialog()
    End Sub

    ''' <summary>
    ''' Lock management needs three things in order: an initialized role file, an admin assignment,
    ''' and AdminMode switched on. Being an admin alone is not enough until the toggle is checked.
    ''' </summary>
    Private Sub ManageLocksButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ManageLocksButton.Click
        Try
            Dim userRoleManager As New UserRoleManager()
            If Not userRoleManager.EnsureRoleFileInitializedInteractive() Then
                Return
            End If

            If Not userRoleManager.IsCurrentUserAdmin() Then
                MessageBox.Show("You are not assigned as an admin in UserRoles.xml.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            If Not Globals.ThisAddIn.AdminMode Then
                MessageBox.Show("Enable Admin Mode before managing locks.", "Admin Mode Required", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The dialog gets both the repository directory from RepositoryDirectorySettings and
            ' the add-in's WorkingFolder.
            Dim repositorySettings As New RepositoryDirectorySettings()
            Dim repositoryDirectory = repositorySettings.GetRepositoryDirectory()

            Using dialog As New RepositoryLockManagerDialog(repositoryDirectory, Globals.ThisAddIn.WorkingFolder)
                dialog.ShowDialog()
            End Using
        Catch ex As Exception
            MessageBox.Show("An error occurred opening lock manager: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' The follow-up reminder appears only when AddReq returns True; a False result ends the click
    ''' silently.
    ''' </summary>
    Private Sub AddReqButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AddReqButton.Click
        If Globals.ThisAddIn.subscriptionActive Then
            If Add_dev_item.AddReq() Then MessageBox.Show("Please link the related tasks to the requirements so that a vcri is established")

        Else
            MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End If

    End Sub

    ''' <summary>
    ''' Enables quote import only when both conditions hold; AndAlso short-circuits, so with an
    ''' inactive subscription the permission service is never consulted and the button is disabled.
    ''' </summary>
    Private Sub RefreshQuoteImportAccess()
        Dim quoteImportPermissionService As New QuoteImportPermissionService()
        ImportMarginButton.Enabled = Globals.ThisAddIn.subscriptionActive AndAlso quoteImportPermissionService.CanUseQuoteImport()
    End Sub

End Class
