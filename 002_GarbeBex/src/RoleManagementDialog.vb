' Modal dialog that edits two role lists, admins and quote import users, each as a grid of
' identity and comment. The constructor builds the grids, fills them from a UserRoleAssignments
' model, then wires the change handlers and runs one full comment sync. After that, every
' committed identity or comment edit copies that row's comment to each row with the same identity
' in either grid. Save re-runs the sync, reads both grids back through BuildAssignments, and
' closes with OK only when at least one admin remains.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Security.Principal
Imports System.Windows.Forms

Public Class RoleManagementDialog
    Inherits Form

    Private ReadOnly _gridAdmins As DataGridView
    Private ReadOnly _gridQuoteUsers As DataGridView
    Private ReadOnly _btnSave As Button
    Private ReadOnly _btnCancel As Button
    ''' <summary>
    ''' True while SyncCommentsAcrossAllRows runs, so the cell writes made by ApplyCommentToGrid do
    ''' not re-enter SyncCommentFromRow through CellValueChanged.
    ''' </summary>
    Private _suppressCommentSync As Boolean

    Public Sub New(assignments As UserRoleAssignments)
        Text = "User Role Management"
        Width = 700
        Height = 620
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        ' Shows the identity strings the current user might type, lowercased the same way
        ' NormalizeIdentity stores them.
        Dim identityHint As New Label() With {
            .Text = BuildCurrentIdentityHint(),
            .Left = 12,
            .Top = 8,
            .Width = 650,
            .Height = 22
        }
        Controls.Add(identityHint)

        Dim adminLabel As New Label() With {.Text = "Admins (identity + optional comment)", .Left = 12, .Top = 34, .Width = 500}
        Controls.Add(adminLabel)

        _gridAdmins = CreateRoleGrid()
        _gridAdmins.Left = 12
        _gridAdmins.Top = 56
        _gridAdmins.Width = 650
        _gridAdmins.Height = 200
        Controls.Add(_gridAdmins)

        Dim quoteLabel As New Label() With {.Text = "Quote Import Users (identity + optional comment, use * for all users)", .Left = 12, .Top = 270, .Width = 620}
        Controls.Add(quoteLabel)

        _gridQuoteUsers = CreateRoleGrid()
        _gridQuoteUsers.Left = 12
        _gridQuoteUsers.Top = 292
        _gridQuoteUsers.Width = 650
        _gridQuoteUsers.Height = 200
        _gridQuoteUsers.AllowUserToAddRows = True
        Controls.Add(_gridQuoteUsers)


        _btnSave = New Button() With {.Text = "Save", .Left = 506, .Top = 524, .Width = 75}
        AddHandler _btnSave.Click, AddressOf OnSaveClicked
        Controls.Add(_btnSave)

        _btnCancel = New Button() With {.Text = "Cancel", .Left = 587, .Top = 524, .Width = 75}
        AddHandler _btnCancel.Click, Sub()
                                         DialogResult = DialogResult.Cancel
                                         Close()
                                     End Sub
        Controls.Add(_btnCancel)

        ' A null model yields two empty grids, and Save then refuses until an admin row is added.
        Dim model = If(assignments, New UserRoleAssignments())
        PopulateGrid(_gridAdmins, model.Admins, model.AdminComments)
        PopulateGrid(_gridQuoteUsers, model.QuoteImportUsers, model.QuoteImportUserComments)

        ' Handlers are attached only after PopulateGrid, so loading rows triggers no per-cell
        ' sync; the single pass below covers the loaded data instead.
        AddHandler _gridAdmins.CellValueChanged, AddressOf OnRoleGridCellValueChanged
        AddHandler _gridQuoteUsers.CellValueChanged, AddressOf OnRoleGridCellValueChanged
        AddHandler _gridAdmins.CurrentCellDirtyStateChanged, AddressOf OnRoleGridCurrentCellDirtyStateChanged
        AddHandler _gridQuoteUsers.CurrentCellDirtyStateChanged, AddressOf OnRoleGridCurrentCellDirtyStateChanged

        SyncCommentsAcrossAllRows()
    End Sub

    ''' <summary>
    ''' Reads the grids' current cells into a new model. Wildcard "*" is kept only for quote import
    ''' users, and comments are keyed by normalized identity.
    ''' </summary>
    Public Function BuildAssignments() As UserRoleAssignments
        Dim result As New UserRoleAssignments()
        CollectGridEntries(_gridAdmins, result.Admins, result.AdminComments, False)
        CollectGridEntries(_gridQuoteUsers, result.QuoteImportUsers, result.QuoteImportUserComments, True)
        Return result
    End Function

    Private Sub OnSaveClicked(sender As Object, e As EventArgs)
        ' Syncing first lets a row with a blank comment pick up the comment of the same identity
        ' elsewhere before the grids are read.
        SyncCommentsAcrossAllRows()
        Dim updated = BuildAssignments()
        ' The count is taken after blank and wildcard rows are dropped, so an admin grid holding
        ' only "*" or blank identities counts as empty.
        If updated.Admins.Count = 0 Then
            MessageBox.Show("At least one admin is required.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Every reader here uses cell index 0 as identity and 1 as comment, so the column order must
    ''' stay as added.
    ''' </summary>
    Private Function CreateRoleGrid() As DataGridView
        Dim grid As New DataGridView() With {
            .AutoGenerateColumns = False,
            .AllowUserToAddRows = True,
            .AllowUserToDeleteRows = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .RowHeadersVisible = False
        }

        Dim identityColumn As New DataGridViewTextBoxColumn() With {
            .DataPropertyName = "Identity",
            .HeaderText = "Identity",
            .Width = 220
        }
        Dim commentColumn As New DataGridViewTextBoxColumn() With {
            .DataPropertyName = "Comment",
            .HeaderText = "Comment",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        }


        grid.Columns.Add(identityColumn)
        grid.Columns.Add(commentColumn)
        Return grid
    End Function

    Private Sub PopulateGrid(grid As DataGridView, identities As List(Of String), comments As Dictionary(Of String, String))
        If grid Is Nothing Then Return
        grid.Rows.Clear()
        If identities Is Nothing Then Return

        ' Distinct runs before normalization and compares case-sensitively, so "Bob" and " bob"
        ' both become "bob" and yield two rows; CollectGridEntries keeps only the first on save.
        For Each identity In identities.Distinct().OrderBy(Function(v) v)
            Dim normalized = NormalizeIdentity(identity)
            If String.IsNullOrWhiteSpace(normalized) Then Continue For
            Dim comment = String.Empty
            If comments IsNot Nothing Then
                ' TryGetValue leaves comment as Nothing on a miss, hence the If below. The lookup
                ' uses the lowercased key, so a comment stored under differently cased text is
                ' found only if the dictionary ignores case.
                comments.TryGetValue(normalized, comment)
            End If
            grid.Rows.Add(normalized, If(comment, String.Empty))
        Next
    End Sub

    ''' <summary>
    ''' Clears and refills the targets. For a repeated identity only the first row counts, and its
    ''' comment is used even if a later duplicate has one. A blank comment adds no dictionary entry.
    ''' </summary>
    Private Sub CollectGridEntries(grid As DataGridView, targetIdentities As List(Of String), targetComments As Dictionary(Of String, String), allowWildcard As Boolean)
        If grid Is Nothing OrElse targetIdentities Is Nothing OrElse targetComments Is Nothing Then Return

        targetIdentities.Clear()
        targetComments.Clear()
        Dim seenIdentity As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each row As DataGridViewRow In grid.Rows
            ' IsNewRow is the empty placeholder row offered by AllowUserToAddRows.
            If row Is Nothing OrElse row.IsNewRow Then Continue For

            Dim identity = Convert.ToString(row.Cells(0).Value)
            Dim normalized = NormalizeIdentity(identity)
            If String.IsNullOrWhiteSpace(normalized) Then Continue For
            If normalized = "*" AndAlso Not allowWildcard Then Continue For
            If seenIdentity.Contains(normalized) Then Continue For
            seenIdentity.Add(normalized)
            targetIdentities.Add(normalized)

            Dim commentValue = Convert.ToString(row.Cells(1).Value)
            If Not String.IsNullOrWhiteSpace(commentValue) Then
                targetComments(normalized) = commentValue.Trim()
            End If

        Next
    End Sub

    ''' <summary>
    ''' Committing as soon as the cell turns dirty pushes the typed value into the cell while
    ''' editing, so CellValueChanged and the comment sync run during typing, not only when the cell
    ''' is left.
    ''' </summary>
    Private Sub OnRoleGridCurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing Then Return
        If grid.IsCurrentCellDirty Then
            grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub OnRoleGridCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for header cells.
        If _suppressCommentSync OrElse e Is Nothing OrElse e.RowIndex < 0 Then Return
        Dim sourceGrid = TryCast(sender, DataGridView)
        If sourceGrid Is Nothing Then Return
        If e.ColumnIndex <> 0 AndAlso e.ColumnIndex <> 1 Then Return
        SyncCommentFromRow(sourceGrid, e.RowIndex)
    End Sub

    ''' <summary>
    ''' Admin rows are processed first, so when one identity has different comments in the two
    ''' grids, the admin comment overwrites the quote row before that row is read and the admin
    ''' comment wins.
    ''' </summary>
    Private Sub SyncCommentsAcrossAllRows()
        _suppressCommentSync = True
        Try
            For Each row As DataGridViewRow In _gridAdmins.Rows
                If row Is Nothing OrElse row.IsNewRow Then Continue For
                SyncCommentFromRow(_gridAdmins, row.Index)
            Next

            For Each row As DataGridViewRow In _gridQuoteUsers.Rows
                If row Is Nothing OrElse row.IsNewRow Then Continue For
                SyncCommentFromRow(_gridQuoteUsers, row.Index)
            Next
        Finally
            _suppressCommentSync = False
        End Try
    End Sub

    ''' <summary>
    ''' Blank and wildcard identities never share comments. A non-blank comment overwrites every
    ''' matching row in both grids, so the last edited comment wins. A blank one is filled from
    ''' another matching row, searching this grid first, and that found comment is written back to
    ''' all matches, this row included.
    ''' </summary>
    Private Sub SyncCommentFromRow(sourceGrid As DataGridView, rowIndex As Integer)
        If sourceGrid Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= sourceGrid.Rows.Count Then Return
        Dim sourceRow = sourceGrid.Rows(rowIndex)
        If sourceRow Is Nothing OrElse sourceRow.IsNewRow Then Return

        Dim normalized = NormalizeIdentity(Convert.ToString(sourceRow.Cells(0).Value))
        If String.IsNullOrWhiteSpace(normalized) OrElse normalized = "*" Then Return

        Dim comment = Convert.ToString(sourceRow.Cells(1).Value)
        If String.IsNullOrWhiteSpace(comment) Then
            comment = FindCommentForIdentity(sourceGrid, normalized)
        End If
        If String.IsNullOrWhiteSpace(comment) Then Return

        comment = comment.Trim()
        ApplyCommentToGrid(_gridAdmins, normalized, comment)
        ApplyCommentToGrid(_gridQuoteUsers, normalized, comment)
    End Sub

    ''' <summary>
    ''' Search order is the preferred grid, then the admin grid, then the quote grid, each skipped
    ''' when it is the preferred one.
    ''' </summary>
    Private Function FindCommentForIdentity(preferredGrid As DataGridView, identity As String) As String
        Dim comment = FindCommentInGrid(preferredGrid, identity)
        If Not String.IsNullOrWhiteSpace(comment) Then Return comment

        If Not ReferenceEquals(preferredGrid, _gridAdmins) Then
            comment = FindCommentInGrid(_gridAdmins, identity)
            If Not String.IsNullOrWhiteSpace(comment) Then Return comment
        End If

        If Not ReferenceEquals(preferredGrid, _gridQuoteUsers) Then
            comment = FindCommentInGrid(_gridQuoteUsers, identity)
        End If

        Return If(comment, String.Empty)
    End Function

    Private Function FindCommentInGrid(grid As DataGridView, identity As String) As String
        If grid Is Nothing Then Return String.Empty

        For Each row As DataGridViewRow In grid.Rows
            If row Is Nothing OrElse row.IsNewRow Then Continue For
            Dim normalized = NormalizeIdentity(Convert.ToString(row.Cells(0).Value))

            ' The identity argument is already normalized, so ignoring case here matches rows
            ' whose cells differ only in case or surrounding spaces.
            If Not String.Equals(normalized, identity, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim commentValue = Convert.ToString(row.Cells(1).Value)
            If Not String.IsNullOrWhiteSpace(commentValue) Then
                Return commentValue.Trim()
            End If
        Next

        Return String.Empty
    End Function

    Private Sub ApplyCommentToGrid(grid As DataGridView, identity As String, comment As String)
        If grid Is Nothing Then Return

        For Each row As DataGridViewRow In grid.Rows
            If row Is Nothing OrElse row.IsNewRow Then Continue For
            Dim normalized = NormalizeIdentity(Convert.ToString(row.Cells(0).Value))

            If Not String.Equals(normalized, identity, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim existingComment = Convert.ToString(row.Cells(1).Value)
            ' Writes only when the trimmed text differs; for example an existing " note " against
            ' "note" is left as is, which avoids a needless CellValueChanged.
            If String.IsNullOrWhiteSpace(existingComment) OrElse Not String.Equals(existingComment.Trim(), comment, StringComparison.Ordinal) Then
                row.Cells(1).Value = comment
            End If
        Next
    End Sub

    Private Function NormalizeIdentity(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Trim().ToLowerInvariant()
    End Function

    Private Function BuildCurrentIdentityHint() As String
        Dim candidates As New List(Of String)()
        ' Appending "" turns a Nothing into an empty string before Trim.
        Dim envName = (System.Environment.UserName & "").Trim().ToLowerInvariant()
        If Not String.IsNullOrWhiteSpace(envName) Then candidates.Add(envName)

        Dim winIdentity As String = String.Empty
        Try
            ' Any exception from GetCurrent leaves this candidate empty, so the hint still shows
            ' the other forms.
            winIdentity = (WindowsIdentity.GetCurrent()?.Name & "").Trim().ToLowerInvariant()
        Catch
            winIdentity = String.Empty
        End Try

        If Not String.IsNullOrWhiteSpace(winIdentity) AndAlso Not candidates.Any(Function(x) String.Equals(x, winIdentity, StringComparison.OrdinalIgnoreCase)) Then
            candidates.Add(winIdentity)
        End If

        Dim domain = (Environment.GetEnvironmentVariable("USERDNSDOMAIN") & "").Trim().ToLowerInvariant()
        If Not String.IsNullOrWhiteSpace(envName) AndAlso Not String.IsNullOrWhiteSpace(domain) Then
            Dim principal = envName & "@" & domain
            If Not candidates.Any(Function(x) String.Equals(x, principal, StringComparison.OrdinalIgnoreCase)) Then
                candidates.Add(principal)
            End If
        End If

        ' Candidates are joined with " | " in the order found: user name, Windows account name,
        ' then the user@domain form.
        If candidates.Count = 0 Then Return "Current identity: unavailable"
        Return "Current identity detected: " & String.Join(" | ", candidates)
    End Function

End Class
