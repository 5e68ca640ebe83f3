' Adds a dialog for checking and deleting lock files that sit beside shared workbooks and a
' working-folder XML file, plus the ribbon's load handler and the push-to-Jira buttons. The dialog
' builds one RepositoryLockState row per known lock path and binds the list to a grid. On unlock
' it re-checks each selected file before deleting it, then rebuilds the rows. Load creates the
' project provider and adapter once and reads a roadmap link from the active project to build a
' roadmap client. It then waits for the subscription check when the subscription is inactive, and
' refreshes role-dependent controls. Both push handlers end in PushToPrimaryProviderAsync;
' SendUpdates first saves and exports, and runs only when the subscription is active.
Imports GarbeBex.Jira
Imports Microsoft.Office.Tools.Ribbon
Imports System.Linq
Imports System.Windows.Forms
Imports GarbeBex.DocumentProviders
Imports GarbeBex.Jira.Project
Imports System.IO
Partial Public Class Ribbon1
    Inherits RibbonBase

    ''' <summary>
    ''' Hands out a fixed token given at construction; the synchronous and asynchronous accessors
    ''' return the same string, the async one as an already completed task.
    ''' </summary>
    Private Class PlannerTokenProvider
        Implements ITokenProvider

        Private ReadOnly _token As String

        Public Sub New(token As String)
            _token = token
        End Sub

        Public Function GetAccessToken() As String Implements ITokenProvider.GetAccessToken
            Return _token
        End Function

        Public Function GetAccessTokenAsync() As Task(Of String) Implements ITokenProvider.GetAccessTokenAsync
            Return Task.FromResult(_token)
        End Function
    End Class

    ''' <summary>
    ''' Form that lists lock files for the known shared targets and lets the user delete those that
    ''' no process holds open. Unlock stays disabled until the force checkbox is ticked, and
    ''' UnlockSelected checks that checkbox again before doing anything.
    ''' </summary>
    Friend Class RepositoryLockManagerDialog
        Inherits Form

        Private ReadOnly _repositoryRoot As String
        Private ReadOnly _workingFolder As String

        Private ReadOnly _grid As DataGridView
        Private ReadOnly _forceUnlockCheckBox As CheckBox
        Private ReadOnly _unlockButton As Button
        Private ReadOnly _binding As BindingSource

        Public Sub New(repositoryRoot As String, workingFolder As String)
            ' Null paths become empty, so the blank checks in RefreshStates and in the repository
            ' label treat missing and whitespace-only settings the same way.
            _repositoryRoot = If(repositoryRoot, String.Empty).Trim()
            _workingFolder = If(workingFolder, String.Empty).Trim()

            Text = "Repository Lock Manager"
            StartPosition = FormStartPosition.CenterParent
            Width = 1120
            Height = 520
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False

            Dim infoLabel As New Label With {
                .Left = 12,
                .Top = 12,
                .Width = 1080,
                .Height = 34,
                .Text = "Review lock state for shared files. Force unlock only deletes stale lock files that are not actively held."
            }
            Controls.Add(infoLabel)

            Dim repoLabel As New Label With {
                .Left = 12,
                .Top = 46,
                .Width = 1080,
                .Height = 18,
                .Text = "Repository: " & If(String.IsNullOrWhiteSpace(_repositoryRoot), "(not configured)", _repositoryRoot)
            }
            Controls.Add(repoLabel)

            ' The grid itself is editable so the Select checkbox column can be ticked; every text
            ' column below sets ReadOnly on its own.
            _grid = New DataGridView With {
                .Left = 12,
                .Top = 70,
                .Width = 1080,
                .Height = 340,
                .AutoGenerateColumns = False,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .ReadOnly = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False
            }

            ' AutoGenerateColumns is off, so each column binds to a RepositoryLockState property
            ' by name through NameOf.
            _grid.Columns.Add(New DataGridViewCheckBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.Selected),
                .HeaderText = "Select",
                .Width = 55
            })
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.TargetName),
                .HeaderText = "Target",
                .Width = 220,
                .ReadOnly = True
            })
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.LockPath),
                .HeaderText = "Lock File",
                .Width = 430,
                .ReadOnly = True
            })
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.StateText),
                .HeaderText = "State",
                .Width = 150,
                .ReadOnly = True
            })
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.LastWriteUtcText),
                .HeaderText = "Last Write (UTC)",
                .Width = 120,
                .ReadOnly = True
            })
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                .DataPropertyName = NameOf(RepositoryLockState.AgeText),
                .HeaderText = "Age",
                .Width = 90,
                .ReadOnly = True
            })

            ' Rows reach the grid through this BindingSource. RefreshStates replaces its
            ' DataSource, and UnlockSelected casts it back to a List, so both must keep using
            ' List(Of RepositoryLockState).
            _binding = New BindingSource()
            _grid.DataSource = _binding
            Controls.Add(_grid)

            _forceUnlockCheckBox = New CheckBox With {
                .Left = 12,
                .Top = 420,
                .Width = 260,
                .Text = "Force unlock selected stale locks"
            }
            AddHandler _forceUnlockCheckBox.CheckedChanged, AddressOf ForceUnlockChanged
            Controls.Add(_forceUnlockCheckBox)

            Dim refreshButton As New Button With {
                .Left = 740,
                .Top = 416,
                .Width = 110,
                .Height = 30,
                .Text = "Refresh"
            }
            AddHandler refreshButton.Click, Sub() RefreshStates()
            Controls.Add(refreshButton)

            _unlockButton = New Button With {
                .Left = 860,
                .Top = 416,
                .Width = 110,
                .Height = 30,
                .Text = "Unlock",
                .Enabled = False
            }
            AddHandler _unlockButton.Click, AddressOf UnlockSelected
            Controls.Add(_unlockButton)

            Dim closeButton As New Button With {
                .Left = 980,
                .Top = 416,
                .Width = 110,
                .Height = 30,
                .Text = "Close"
            }
            AddHandler closeButton.Click, Sub() Close()
            Controls.Add(closeButton)

            ' Fills the grid once before the dialog is shown.
            RefreshStates()
        End Sub

        Private Sub ForceUnlockChanged(sender As Object, e As EventArgs)
            _unlockButton.Enabled = _forceUnlockCheckBox.Checked
        End Sub

        ''' <summary>
        ''' Rebuilds the rows from disk each time: three workbook locks under the repository root
        ''' and one XML lock under the working folder, each group only when its folder is set. With
        ''' neither folder set, the grid is empty.
        ''' </summary>
        Private Sub RefreshStates()
            Dim rows As New List(Of RepositoryLockState)()

            If Not String.IsNullOrWhiteSpace(_repositoryRoot) Then
                rows.Add(BuildState("ProjectListing.xlsx", Path.Combine(_repositoryRoot, "ProjectListing.xlsx.lock")))
                rows.Add(BuildState("ProjectRequirements.xlsx", Path.Combine(_repositoryRoot, "ProjectRequirements.xlsx.lock")))
                rows.Add(BuildState("ResourceCatalog.xlsx", Path.Combine(_repositoryRoot, "ResourceCatalog.xlsx.lock")))
            End If

            If Not String.IsNullOrWhiteSpace(_workingFolder) Then
                rows.Add(BuildState("CustomSolutions.xml", Path.Combine(_workingFolder, "CustomSolutions.xml.lock")))
            End If

            _binding.DataSource = rows
        End Sub

        ''' <summary>
        ''' Describes one lock path. A missing file yields "Not present" with blank times. An
        ''' existing one gets its UTC write time and its age in minutes, rounded to one decimal, so
        ''' a file written 90 seconds ago shows 1.5 min. Its state then comes from
        ''' IsLockActivelyHeld.
        ''' </summary>
        Private Function BuildState(targetName As String, lockPath As String) As RepositoryLockState
            Dim item As New RepositoryLockState With {
                .TargetName = targetName,
                .LockPath = lockPath,
                .Selected = False
            }

            If Not File.Exists(lockPath) Then
                item.StateText = "Not present"
                item.LastWriteUtcText = String.Empty
                item.AgeText = String.Empty
                item.CanForceUnlock = False
                Return item
            End If

            Dim lastWriteUtc = File.GetLastWriteTimeUtc(lockPath)
            Dim age = DateTime.UtcNow - lastWriteUtc

            item.LastWriteUtcText = lastWriteUtc.ToString("yyyy-MM-dd HH:mm:ss")
            item.AgeText = Math.Round(age.TotalMinutes, 1).ToString() & " min"

            If IsLockActivelyHeld(lockPath) Then
                item.StateText = "Active lock"
                item.CanForceUnlock = False
            Else
                item.StateText = "Stale candidate"
                item.CanForceUnlock = True
            End If

            Return item
        End Function

        ''' <summary>
        ''' Treats a lock as held when it cannot be opened read/write with no sharing. An
        ''' IOException, such as another open handle, or an access denial returns True. A successful
        ''' open is closed at once and returns False. Any other exception reaches the caller.
        ''' </summary>
        Private Shared Function IsLockActivelyHeld(lockPath As String) As Boolean
            Try
                Using stream As New FileStream(lockPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Return False
            Catch ex As IOException
                Return True
            Catch ex As UnauthorizedAccessException
                Return True
            End Try
        End Function

        Private Sub UnlockSelected(sender As Object, e As EventArgs)
            If Not _forceUnlockCheckBox.Checked Then
                MessageBox.Show("Enable force unlock first.", "Lock Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Reads the rows back from the binding; the grid's checkbox column has written the
            ' user's ticks into these objects' Selected flags.
            Dim all = TryCast(_binding.DataSource, List(Of RepositoryLockState))
            If all Is Nothing Then Return

            Dim selected = all.Where(Function(i) i.Selected).ToList()
            If selected.Count = 0 Then
                MessageBox.Show("Select at least one lock row.", "Lock Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim confirm = MessageBox.Show("Force unlock deletes only stale lock files. Continue?", "Confirm Force Unlock", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If confirm <> DialogResult.Yes Then Return

            Dim deleted As Integer = 0
            Dim skippedActive As Integer = 0
            Dim failed As Integer = 0

            ' Each row is checked again here instead of reading CanForceUnlock from the last
            ' refresh, since the file may have vanished or been opened since then. Files that no
            ' longer exist are skipped and counted in none of the totals.
            For Each item In selected
                Try
                    If Not File.Exists(item.LockPath) Then Continue For
                    If IsLockActivelyHeld(item.LockPath) Then
                        skippedActive += 1
                        Continue For
                    End If

                    File.Delete(item.LockPath)
                    deleted += 1
                Catch
                    ' Any exception while checking or deleting a row is counted as a failure, and
                    ' the loop moves on to the next row.
                    failed += 1
                End Try
            Next

            MessageBox.Show("Force unlock complete." & vbCrLf &
                            "Removed stale locks: " & deleted & vbCrLf &
                            "Active locks skipped: " & skippedActive & vbCrLf &
                            "Failures: " & failed,
                            "Lock Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' Rebuilds the rows so the grid shows the deletions; this also resets every Selected
            ' flag to False.
            RefreshStates()
        End Sub
    End Class

    ''' <summary>
    ''' One grid row. BuildState sets CanForceUnlock, but no grid column shows it.
    ''' </summary>
    Friend Class RepositoryLockState
        Public Property Selected As Boolean
        Public Property TargetName As String
        Public Property LockPath As String
        Public Property StateText As String
        Public Property LastWriteUtcText As String
        Public Property AgeText As String
        Public Property CanForceUnlock As Boolean
    End Class

    ''' <summary>
    ''' Runs when the ribbon loads. As an Async Sub, it hands control back to Office at each await,
    ''' and any exception before or after an await is shown in a message box.
    ''' </summary>
    Private Async Sub Ribbon1_Load(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load
        Try
            ' Each object is created only if not already present, so existing instances are kept;
            ' the adapter also needs a host Application.
            If _mspProvider Is Nothing Then
                _mspProvider = New MsProjectProvider()
            End If

            If Globals.ThisAddIn.Application IsNot Nothing AndAlso _projectAdapter Is Nothing Then
                _projectAdapter = New MsProjectAdapter(Globals.ThisAddIn.Application)
            End If

            'Define the variable jiraRoadmapLink as an empty string 
            Dim jiraRoadmapLink As String = ""

            ' The roadmap link comes from a custom property of the active project. Reading it
            ' late-bound through Object lets a missing property throw, and the catch turns that
            ' into an empty link.
            If Globals.ThisAddIn.Application.ActiveProject IsNot Nothing Then
                ' Get the active project
                Try
                    'Get the JiraRoadmap link
                    jiraRoadmapLink = CType(CObj(Globals.ThisAddIn.Application.ActiveProject).Properties("JiraRoadmapLink"), String)


                Catch exception As Exception

                    jiraRoadmapLink = ""
                End Try
            End If

            ' If roadmap link is not empty
            If Not String.IsNullOrEmpty(jiraRoadmapLink) Then

                ' A roadmap client is built only when a link was found; otherwise _roadmaps keeps
                ' whatever value it already had.
                Dim jiraClient = New JiraClient(jiraRoadmapLink, String.Empty, "your-auth-header")
                _roadmaps = New AdvancedRoadmapsApi(jiraClient)

            End If

            ' Because the check is awaited, the role file and the controls below are set up only
            ' after the subscription check finishes, whenever the subscription is inactive.
            If Not Globals.ThisAddIn.subscriptionActive Then
                ' Start the subscription checker in the background
                Await Task.Run(Sub() CheckSubscriptionFile())

            End If


            ' The role file is initialised, possibly with prompts to the user, before the button
            ' label, profile summary and access-controlled controls are refreshed.
            Dim roleManager As New UserRoleManager()
            roleManager.EnsureRoleFileInitializedInteractive()

            UpdateCreateProjectButtonLabel()
            RefreshProfileSummaryDisplay()
            RefreshQuoteImportAccess()
            RefreshAdminOnlyControls()

        Catch ex As Exception
            MessageBox.Show("An error occurred during ribbon initialization: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#Region "Push to JIRA"

    Private Async Sub SendUpdates_Click(sender As Object, e As RibbonControlEventArgs) Handles SendUpdates.Click
        Try
            If Globals.ThisAddIn.subscriptionActive Then

                ' Save and export run to completion before the push starts. An exception in either
                ' is caught below and reported, and the push is then skipped.
                Dim coordinator As New RepositoryExportCoordinator()
                coordinator.SaveAndExportActiveProject(Globals.ThisAddIn.Application, False)
                Await PushToPrimaryProviderAsync()

            Else

                MessageBox.Show("Your subscription is not active. Please activate your subscription to use this feature.", "Subscription Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            End If
        Catch exception As Exception

            MessageBox.Show("An error occurred sending updates: " & exception.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Clears the Visual Basic Err object after the message is shown.
            Err.Clear()
        End Try

    End Sub


    ''' <summary>
    ''' Pushes straight to the primary provider, without the subscription check or the save and
    ''' export that SendUpdates performs.
    ''' </summary>
    Private Async Sub BtnSyncToJira_Click(sender As Object, e As RibbonControlEventArgs) Handles BtnSyncToJira.Click
        Await PushToPrimaryProviderAsync()
    End Sub

#End Region

End Class
