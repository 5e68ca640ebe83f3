' Runs the add-in's ribbon. Most clicks call one routine in a helper module such as ModuleGeneral,
' Create_mod, Add_dev_item or TemplateFileManager, inside a Try whose Catch shows the error in a
' message box. Many feature buttons act only while the shared Globals.ThisAddIn.subscriptionActive
' flag is True, so that flag gates much of the ribbon. The debug and admin toggle buttons write
' the shared Gdebug and AdminMode flags. Some handlers dispose forms held in ThisAddIn.MyForms
' before or after running a feature, so earlier instances are released.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Security.Permissions
Imports System.Reflection

Public Class Ribbon1

    ''' <summary>
    ''' Waits once for two seconds when the subscription flag is still False and does not check it
    ''' again afterwards, so it only gives other code time to set the flag. Ribbon1_Load runs it on
    ''' a pool thread, so the wait does not freeze the Office UI thread.
    ''' </summary>
    Private Sub InitializeSubscription()
        ' Poll for the subscription status
        If (Globals.ThisAddIn.subscriptionActive = False) Then
            System.Threading.Thread.Sleep(2000)
        End If
    End Sub

    ''' <summary>
    ''' Declared Async Sub so Office gets control back while the wait runs. After the Await, the
    ''' rest of the handler resumes on the UI context. An exception from the awaited task is
    ''' rethrown at the Await and reaches the Catch.
    ''' </summary>
    Private Async Sub Ribbon1_Load(ByVal sender As Object, ByVal e As RibbonUIEventArgs) Handles MyBase.Load
        Try

            ' Poll for the subscription status
            If Globals.ThisAddIn.subscriptionActive = False Then
                ' Task.Run moves the blocking Sleep off the UI thread. Because the handler awaits
                ' it, the ribbon finishes loading without waiting, and nothing here reads the flag
                ' again afterwards.
                Await Task.Run(Sub() InitializeSubscription())
            End If

        Catch ex As Exception
            MessageBox.Show("An error occurred during ribbon initialization: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CreatePWAProject_Click(sender As Object, e As RibbonControlEventArgs) Handles CreatePWAProject.Click
        Try

            ' Unlike most handlers, this one runs without checking subscriptionActive.
            Dim NewProject As Object = Create_mod.CreateProject()

        Catch ex As Exception
            MessageBox.Show("An error occurred: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' In VB, catching an exception also sets the legacy Err object. Clearing it stops a
            ' stale Err.Number from reaching later code that tests it, as DebugToggleButton_Click
            ' does.
            Err.Clear()
        End Try
    End Sub

    Private Sub AddDeliverableButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AddDeliverableButton.Click
        Try
            ' If the subscription is inactive, the click does nothing and shows no message.
            If Globals.ThisAddIn.subscriptionActive = True Then
                'Close and dispose any open forms to ensure no hidden copies exist in this session
                If ThisAddIn.MyForms.AddItemI IsNot Nothing AndAlso Not ThisAddIn.MyForms.AddItemI.IsDisposed Then
                    ThisAddIn.MyForms.AddItemI.Dispose()
                End If

                If ThisAddIn.MyForms.ItemTypeI IsNot Nothing AndAlso Not ThisAddIn.MyForms.ItemTypeI.IsDisposed Then
                    ThisAddIn.MyForms.ItemTypeI.Dispose()
                End If

                If ThisAddIn.MyForms.ItemAddFormI IsNot Nothing AndAlso Not ThisAddIn.MyForms.ItemAddFormI.IsDisposed Then
                    ThisAddIn.MyForms.ItemAddFormI.Dispose()
                End If


                ' Add_item runs only after the old instances are disposed. The MyForms fields are
                ' not set to Nothing, so the IsDisposed checks above keep a later click from
                ' disposing the same form twice.
                Call Add_dev_item.Add_item()

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred adding the deliverables: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DebugToggleButton_Click(sender As Object, e As RibbonControlEventArgs) Handles DebugToggleButton.Click
        ' Resets any error number left in the Err object before the toggle is handled.
        If Err.Number <> 0 Then Err.Clear()
        ' The button's Checked state is copied into the shared Gdebug flag, and a notice appears
        ' only when it is switched on.
        If DebugToggleButton.Checked = False Then
            Globals.ThisAddIn.Gdebug = False
        Else
            Globals.ThisAddIn.Gdebug = True
            MessageBox.Show(" System is in Debug Mode!")

        End If
    End Sub

    Private Sub VersionButton_Click(sender As Object, e As RibbonControlEventArgs) Handles VersionButton.Click
        ' Get the version of the currently executing assembly
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        ' The version text comes from VersionHelper, not from the assembly metadata loaded above.
        Dim version As String = VersionHelper.GetPublishVersion()
        Dim assemblyName As String = asm.GetName().Name
        Dim currentLoggedInUser As String = Environment.UserDomainName

        ' The EULA path is built from the AppDomain base directory plus Resources and EULA.txt. It
        ' is only shown as text, and the file is not opened.
        Dim eulaFilePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "EULA.txt")

        ' Display the version in a message box
        MessageBox.Show("You are using IBPM" & vbCr & "Version: " & version & vbCr & vbCr & "Active Subscription:  " & Globals.ThisAddIn.subscriptionActive & vbCr & vbCr & "EULA: " & eulaFilePath, "(c) Ralrirex Control Inc.")
    End Sub

    Private Sub ImportMarginButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ImportMarginButton.Click

        Try

            If Globals.ThisAddIn.subscriptionActive = True Then

            End If

        Catch ex As Exception
            MessageBox.Show("An error occurred importing the margin: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try

    End Sub

    Private Sub UpdateStatus_Click(sender As Object, e As RibbonControlEventArgs) Handles UpdateStatus.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ' This and the handlers below follow one pattern. With an inactive subscription,
                ' the click silently does nothing. Otherwise one ModuleGeneral routine runs, and
                ' any exception becomes an error box that names the action.
                ModuleGeneral.UpdateStatus()

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred updating the status: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub UpdateProc_Click(sender As Object, e As RibbonControlEventArgs) Handles UpdateProc.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.UpdateProc()

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred updating the procurement: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub CheckSchedule_Click(sender As Object, e As RibbonControlEventArgs) Handles CheckSchedule.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.CheckSchedule()

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred checking the schedule: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub ChangeManager_Click(sender As Object, e As RibbonControlEventArgs) Handles ChangeManager.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.ChangeManager()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred changing the manager: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub ChangeResource_Click(sender As Object, e As RibbonControlEventArgs) Handles ChangeResource.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.ChangeResource()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred updating the resources: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub Archive_Click(sender As Object, e As RibbonControlEventArgs) Handles Archive.Click

        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ' Like the other gated handlers, Archive runs synchronously on the UI thread, so
                ' the ribbon stays busy until it returns.
                ModuleGeneral.Archive()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred archiving the schedule: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub TransferTask_Click(sender As Object, e As RibbonControlEventArgs) Handles TransferTask.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.TransferTask()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred transfering the tasks: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub CreateTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles CreateTemplate.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ' The two template forms are disposed only after CreateTemplate returns, so that
                ' routine can still use them while it runs.
                ModuleGeneral.CreateTemplate()

                ' Dispose of the previously created form if it exists
                ThisAddIn.MyForms.TemplateSelectionFormI.Dispose()
                ThisAddIn.MyForms.CustomSolutionEntryFormI.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred creating the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()

        End Try
    End Sub

    Private Sub SaveTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles SaveTemplate.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ModuleGeneral.SaveTemplate()
            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred saving the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()

        End Try
    End Sub

    Private Sub EditTemplate_Click(sender As Object, e As RibbonControlEventArgs) Handles EditTemplate.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ' Same order as CreateTemplate_Click: the template forms are released after the
                ' edit routine returns.
                ModuleGeneral.EditTemplate()

                ' Dispose of the previously created form if it exists
                ThisAddIn.MyForms.TemplateSelectionFormI.Dispose()
                ThisAddIn.MyForms.CustomSolutionEntryFormI.Dispose()

            End If
        Catch ex As Exception
            MessageBox.Show("An error occurred editing the template: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()

        End Try
    End Sub

    Private Sub SendUpdates_Click(sender As Object, e As RibbonControlEventArgs) Handles SendUpdates.Click
        Try

            If Globals.ThisAddIn.subscriptionActive = True Then
                ' The Send Updates button calls ModuleGeneral.UpdateTeam, so the handler and
                ' routine names differ.
                ModuleGeneral.UpdateTeam()

            End If

        Catch ex As Exception
            MessageBox.Show("An error occurred sending updates: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    Private Sub AdminToggleButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AdminToggleButton.Click
        ' AdminMode mirrors the toggle. Switching on sets it directly, while switching off first
        ' checks the bulk file in.
        If AdminToggleButton.Checked = True Then
            Globals.ThisAddIn.AdminMode = True
        Else
            ' If the button is unchecked, check in the custom solutions file
            ' AdminMode is cleared only after the check-in call, so it still reads True while
            ' CheckInFile runs, and is cleared even if that call throws.
            Try
                ' Any exception from CheckInFile is not caught here, so it leaves the click
                ' handler after the Finally block runs.
                Call TemplateFileManager.CheckInFile("Bulk", 0)
            Finally
                Globals.ThisAddIn.AdminMode = False
            End Try
        End If
    End Sub

    Private Sub GLVButton_Click(sender As Object, e As RibbonControlEventArgs) Handles GLVButton.Click

        ' Get the current mode setting to determine the source file
        If TemplateFileManager.IsProjectOnlineConnected() Then
            TemplateFileManager.ManageCustomSolutionsFile()
        Else
            MessageBox.Show("You must be connected to Project Online to use this feature.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If


    End Sub

End Class
