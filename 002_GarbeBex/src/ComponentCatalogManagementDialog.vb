' Two Windows Forms dialogs for maintaining the component catalog. The catalog dialog loads
' editable items from ComponentCatalogService into a BindingList shown in a grid, lets the user
' add and delete rows, and hands the whole list back to the service to validate and save. Its
' Refresh Hours button opens the second dialog, and the catalog dialog reloads its rows only when
' that dialog returns OK. The refresh dialog builds a preview of proposed task hours from a folder
' of exports, using sample-size and percent-change thresholds, and draws a histogram for the
' selected proposal. Its Execute button works only on the list from the last successful preview,
' so Preview must run before Execute.
Imports System.ComponentModel
Imports System.IO

Public Class ComponentCatalogManagementDialog
    Inherits Form

    ''' <summary>
    ''' Not ReadOnly because OnRefreshHoursClicked replaces it after a refresh, and later loads and
    ''' saves then go through the new instance.
    ''' </summary>
    Private _catalogService As New ComponentCatalogService()
    ''' <summary>
    ''' The BindingList is reached only through this source's DataSource, which is where
    ''' OnAddClicked and OnSaveClicked read it back from.
    ''' </summary>
    Private ReadOnly _bindingSource As New BindingSource()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _btnAdd As New Button()
    Private ReadOnly _btnSave As New Button()
    Private ReadOnly _btnCancel As New Button()
    Private ReadOnly _btnRefreshHours As New Button()

    Public Sub New()
        Text = "Component Catalog Management"
        Width = 1400
        Height = 700
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable

        _grid.Dock = DockStyle.Fill
        ' Only the columns added below appear, and each DataPropertyName must match a property of
        ' ComponentCatalogEditableItem or that column stays empty.
        _grid.AutoGenerateColumns = False
        ' New rows come only from the Add button, so each one gets an ID. A row deleted with the
        ' keyboard leaves the bound list, and the next save receives the list without it.
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = True
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.MultiSelect = False

        AddTextColumn("ID", "ID", 60)
        AddTextColumn("Component_Name", "Component Name", 180)
        AddTextColumn("Part_Number", "Part Number", 140)
        AddTextColumn("Component_Type", "Component Type", 110)
        AddTextColumn("Instrument_Type", "Instrument Type", 120)
        AddTextColumn("Description", "Description", 220)
        AddCheckColumn("IsObsolete", "Obsolete", 70)
        AddTextColumn("Architecture_Design", "Architecture", 85)
        AddTextColumn("Software_Implementation", "Software", 85)
        AddTextColumn("Code_Review", "CodeReview", 85)
        AddTextColumn("Documentation", "Docs", 70)
        AddTextColumn("HW_Design", "HWDesign", 75)
        AddTextColumn("Procurement", "Procurement", 85)
        AddTextColumn("Material_Costs", "Material", 75)
        AddTextColumn("Build", "Build", 60)
        AddTextColumn("Testing", "Testing", 60)
        AddTextColumn("Engineering_Release", "Release", 70)
        AddTextColumn("Integration", "Integration", 75)

        ' With right-to-left flow the first control added sits at the right edge, so the buttons
        ' read Add, Refresh Hours, Save, Cancel from left to right.
        Dim pnlButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 45,
            .Padding = New Padding(8)
        }

        _btnCancel.Text = "Cancel"
        _btnCancel.Width = 90
        AddHandler _btnCancel.Click, Sub()
                                         DialogResult = DialogResult.Cancel
                                         Close()
                                     End Sub

        _btnSave.Text = "Save"
        _btnSave.Width = 90
        AddHandler _btnSave.Click, AddressOf OnSaveClicked

        _btnAdd.Text = "Add"
        _btnAdd.Width = 90
        AddHandler _btnAdd.Click, AddressOf OnAddClicked

        _btnRefreshHours.Text = "Refresh Hours"
        _btnRefreshHours.Width = 120
        AddHandler _btnRefreshHours.Click, AddressOf OnRefreshHoursClicked

        pnlButtons.Controls.Add(_btnCancel)
        pnlButtons.Controls.Add(_btnSave)
        pnlButtons.Controls.Add(_btnRefreshHours)
        pnlButtons.Controls.Add(_btnAdd)

        ' The panel is added after the grid, so it takes the bottom strip first and the filled
        ' grid gets the remaining space.
        Me.Controls.Add(_grid)
        Me.Controls.Add(pnlButtons)

        ' Loading in the constructor means the grid is populated before the dialog is first shown.
        LoadRows()
    End Sub

    ''' <summary>
    ''' Only an OK result, meaning hours were applied, replaces the service and reloads. Any unsaved
    ''' edits in the grid are lost when the rows are rebuilt.
    ''' </summary>
    Private Sub OnRefreshHoursClicked(sender As Object, e As EventArgs)
        Using dialog As New ComponentHoursRefreshDialog()
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _catalogService = New ComponentCatalogService()
                LoadRows()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each call wraps the items in a new BindingList, so add and delete in the grid change that
    ''' list rather than the service's collection.
    ''' </summary>
    Private Sub LoadRows()
        Dim items = _catalogService.GetEditableComponents()
        _bindingSource.DataSource = New BindingList(Of ComponentCatalogEditableItem)(items)
        _grid.DataSource = _bindingSource
    End Sub

    Private Sub AddTextColumn(propertyName As String, headerText As String, width As Integer)
        Dim column As New DataGridViewTextBoxColumn() With {
            .DataPropertyName = propertyName,
            .HeaderText = headerText,
            .Width = width
        }
        _grid.Columns.Add(column)
    End Sub

    Private Sub AddCheckColumn(propertyName As String, headerText As String, width As Integer)
        Dim column As New DataGridViewCheckBoxColumn() With {
            .DataPropertyName = propertyName,
            .HeaderText = headerText,
            .Width = width
        }
        _grid.Columns.Add(column)
    End Sub

    Private Sub OnAddClicked(sender As Object, e As EventArgs)
        ' Returns quietly if no list is bound yet.
        Dim list = TryCast(_bindingSource.DataSource, BindingList(Of ComponentCatalogEditableItem))
        If list Is Nothing Then
            Return
        End If

        ' The new ID is the highest existing ID plus one, with null items skipped. For example,
        ' IDs 3, 7 and 5 give 8, and an empty list gives 1. If the row with the highest ID is
        ' deleted first, that ID is handed out again.
        Dim maxId = 0
        For Each item In list
            If item IsNot Nothing AndAlso item.ID > maxId Then
                maxId = item.ID
            End If
        Next

        ' Only the descriptive fields are set here. The task-hour properties keep their type
        ' defaults until the user edits them.
        list.Add(New ComponentCatalogEditableItem() With {
            .ID = maxId + 1,
            .Component_Name = String.Empty,
            .Part_Number = String.Empty,
            .Component_Type = String.Empty,
            .Instrument_Type = String.Empty,
            .Description = String.Empty,
            .IsObsolete = False
        })
    End Sub

    Private Sub OnSaveClicked(sender As Object, e As EventArgs)
        ' Commits any cell still being edited into its bound item. Without this, the value in the
        ' active cell would be missing from the list that is saved.
        _grid.EndEdit()
        _bindingSource.EndEdit()

        Dim list = TryCast(_bindingSource.DataSource, BindingList(Of ComponentCatalogEditableItem))
        If list Is Nothing Then
            Return
        End If

        Dim validationMessage As String = String.Empty
        ' The service receives a copy of the list. On a False result it has filled
        ' validationMessage, and the dialog stays open with the user's edits intact.
        If Not _catalogService.SaveEditableComponents(New List(Of ComponentCatalogEditableItem)(list), validationMessage) Then
            MessageBox.Show(validationMessage, "Validation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' OK tells the caller that the catalog was saved.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class

''' <summary>
''' Refresh dialog: Preview asks ComponentHoursRefreshService for proposals, the read-only grid
''' lists them, selecting a row redraws the histogram panel, and Execute applies the stored
''' proposals after the user confirms.
''' </summary>
Friend Class ComponentHoursRefreshDialog
    Inherits Form

    Private ReadOnly _service As New ComponentHoursRefreshService()
    Private ReadOnly _binding As New BindingSource()

    Private ReadOnly _txtFolder As New TextBox()
    Private ReadOnly _btnBrowse As New Button()
    Private ReadOnly _numMinSample As New NumericUpDown()
    Private ReadOnly _numMinChange As New NumericUpDown()
    Private ReadOnly _btnPreview As New Button()
    Private ReadOnly _btnEditMappings As New Button()
    Private ReadOnly _btnExecute As New Button()
    Private ReadOnly _btnClose As New Button()

    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _chartPanel As New Panel()
    Private ReadOnly _lblSummary As New Label()

    ''' <summary>
    ''' Holds the proposals from the last successful preview. Because the grid is read-only, the
    ''' ShouldUpdate flags here are exactly those the service produced.
    ''' </summary>
    Private _proposals As List(Of ComponentTaskHoursProposal) = New List(Of ComponentTaskHoursProposal)()

    Public Sub New()
        Text = "Component Hours Refresh"
        Width = 1200
        Height = 760
        StartPosition = FormStartPosition.CenterParent

        ' Row 0 holds the folder and threshold inputs. Row 1 holds the action buttons spanning all
        ' seven columns, and column 1 (the folder box) takes whatever width is left.
        Dim topPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 110,
            .ColumnCount = 7,
            .RowCount = 2,
            .Padding = New Padding(8)
        }
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))

        Dim lblFolder As New Label() With {.Text = "Source Folder", .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
        topPanel.Controls.Add(lblFolder, 0, 0)
        _txtFolder.Dock = DockStyle.Fill
        ' The default source folder is Exports under the add-in's working folder.
        _txtFolder.Text = Path.Combine(Globals.ThisAddIn.WorkingFolder, "Exports")
        topPanel.Controls.Add(_txtFolder, 1, 0)

        _btnBrowse.Text = "Browse"
        _btnBrowse.Dock = DockStyle.Fill
        AddHandler _btnBrowse.Click, AddressOf OnBrowseFolder
        topPanel.Controls.Add(_btnBrowse, 2, 0)

        Dim lblSample As New Label() With {.Text = "Min Sample", .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
        topPanel.Controls.Add(lblSample, 3, 0)
        ' Minimum sample size ranges from 1 to 1000 with a default of 5. Minimum percent change
        ' ranges from 0 to 500 in 0.5 steps with a default of 10.
        _numMinSample.Minimum = 1
        _numMinSample.Maximum = 1000
        _numMinSample.Value = 5
        _numMinSample.Dock = DockStyle.Fill
        topPanel.Controls.Add(_numMinSample, 4, 0)

        Dim lblChange As New Label() With {.Text = "Min % Change", .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
        topPanel.Controls.Add(lblChange, 5, 0)
        _numMinChange.Minimum = 0
        _numMinChange.Maximum = 500
        _numMinChange.DecimalPlaces = 1
        _numMinChange.Increment = 0.5D
        _numMinChange.Value = 10
        _numMinChange.Dock = DockStyle.Fill
        topPanel.Controls.Add(_numMinChange, 6, 0)

        _btnPreview.Text = "Preview Changes"
        _btnPreview.Width = 130
        AddHandler _btnPreview.Click, AddressOf OnPreviewClicked

        _btnEditMappings.Text = "Edit Mappings"
        _btnEditMappings.Width = 120
        AddHandler _btnEditMappings.Click, AddressOf OnEditMappingsClicked

        _btnExecute.Text = "Execute Update"
        _btnExecute.Width = 120
        ' Stays disabled until a preview yields at least one proposal flagged ShouldUpdate.
        _btnExecute.Enabled = False
        AddHandler _btnExecute.Click, AddressOf OnExecuteClicked

        _btnClose.Text = "Close"
        _btnClose.Width = 90
        AddHandler _btnClose.Click, Sub()
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End Sub

        Dim pnlActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        pnlActions.Controls.Add(_btnPreview)
        pnlActions.Controls.Add(_btnEditMappings)
        pnlActions.Controls.Add(_btnExecute)
        pnlActions.Controls.Add(_btnClose)
        topPanel.Controls.Add(pnlActions, 0, 1)
        topPanel.SetColumnSpan(pnlActions, 7)

        _grid.Dock = DockStyle.Fill
        _grid.AutoGenerateColumns = False
        _grid.ReadOnly = True
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.MultiSelect = False
        ' Any change of the current row repaints the histogram for that row.
        AddHandler _grid.SelectionChanged, AddressOf OnGridSelectionChanged

        AddGridColumn("ComponentId", "ID", 55)
        AddGridColumn("ComponentName", "Component", 200)
        AddGridColumn("TaskName", "Task", 140)
        AddGridColumn("CurrentHours", "Current", 70)
        AddGridColumn("ProposedHours", "Proposed", 75)
        AddGridColumn("SampleSize", "Samples", 70)
        AddGridColumn("AverageHours", "Average", 75)
        AddGridColumn("MedianHours", "Median", 75)
        ' PercentChange is shown with one decimal place, for example 12.345 displays as 12.3.
        AddGridColumn("PercentChange", "% Change", 75, "N1")
        AddGridCheckColumn("ShouldUpdate", "Update", 60)

        _grid.DataSource = _binding

        _chartPanel.Dock = DockStyle.Bottom
        _chartPanel.Height = 220
        _chartPanel.BackColor = Drawing.Color.White
        AddHandler _chartPanel.Paint, AddressOf OnChartPanelPaint

        _lblSummary.Dock = DockStyle.Bottom
        _lblSummary.Height = 24
        _lblSummary.Padding = New Padding(8, 4, 8, 4)
        _lblSummary.Text = "Run preview to view proposals."

        ' Docking is resolved from the last-added control back: topPanel takes the top, the chart
        ' takes the very bottom, the summary label sits just above the chart, and the grid fills
        ' the middle.
        Me.Controls.Add(_grid)
        Me.Controls.Add(_lblSummary)
        Me.Controls.Add(_chartPanel)
        Me.Controls.Add(topPanel)
    End Sub

    Private Sub OnBrowseFolder(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Select folder containing historical export Excel files"
            ' The current text is preselected only if it names an existing folder.
            If Directory.Exists(_txtFolder.Text) Then
                dlg.SelectedPath = _txtFolder.Text
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _txtFolder.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub OnPreviewClicked(sender As Object, e As EventArgs)
        ' The NumericUpDown has no decimal places, so CInt only converts the sample size. The
        ' percent change is passed as the Decimal from the control.
        Dim options As New ComponentHoursRefreshOptions() With {
            .MinSampleSize = CInt(_numMinSample.Value),
            .MinPercentChange = _numMinChange.Value
        }

        Dim preview = _service.BuildPreview(_txtFolder.Text, options)
        ' On error the method returns before touching _proposals, so the grid, summary and Execute
        ' state from any earlier preview remain.
        If Not String.IsNullOrWhiteSpace(preview.ErrorMessage) Then
            MessageBox.Show(preview.ErrorMessage, "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        _proposals = preview.Proposals
        _binding.DataSource = _proposals

        ' Enables Execute when at least one non-null proposal is flagged, and disables it again if
        ' a new preview has none.
        _btnExecute.Enabled = _proposals.Exists(Function(p) p IsNot Nothing AndAlso p.ShouldUpdate)
        Dim updateCount = CountUpdates(_proposals)
        ' Invariant culture keeps the numbers in the summary formatted the same under any locale.
        _lblSummary.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "Files: {0} | Rows Read: {1} | Proposals: {2} | Updates: {3}", preview.ProcessedFiles, preview.ProcessedRows, _proposals.Count, updateCount)
        ' Repaints the chart so it reflects the rebound grid's current row.
        _chartPanel.Invalidate()
    End Sub

    Private Sub OnEditMappingsClicked(sender As Object, e As EventArgs)
        ' The service supplies the path. If the path is blank or the file is missing, the user is
        ' warned and nothing is opened.
        Dim mappingPath = _service.GetOrCreateTaskMappingFilePath()
        If String.IsNullOrWhiteSpace(mappingPath) OrElse Not File.Exists(mappingPath) Then
            MessageBox.Show("Task mapping file was not found.", "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Try
            ' Opens the file with its associated application. If that throws, Notepad is tried
            ' with the path quoted so spaces survive, and only if Notepad also fails is an error
            ' shown.
            Dim psi As New ProcessStartInfo(mappingPath) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch
            Try
                Process.Start("notepad.exe", """" & mappingPath & """")
            Catch ex As Exception
                MessageBox.Show("Unable to open mapping file: " & ex.Message, "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End Try
    End Sub

    Private Sub OnExecuteClicked(sender As Object, e As EventArgs)
        ' Checks again even though the button is disabled without a preview.
        If _proposals Is Nothing OrElse _proposals.Count = 0 Then
            MessageBox.Show("Run preview first.", "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The count is recomputed here so the confirmation states how many rows will change.
        Dim updateCount = CountUpdates(_proposals)
        If updateCount = 0 Then
            MessageBox.Show("No rows meet update thresholds.", "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim confirm = MessageBox.Show("Apply " & updateCount.ToString(Globalization.CultureInfo.InvariantCulture) & " task-hour updates to the active component catalog?",
                                      "Confirm Update",
                                      MessageBoxButtons.YesNo,
                                      MessageBoxIcon.Question)
        If confirm <> DialogResult.Yes Then
            Return
        End If

        Dim message = String.Empty
        ' The service receives the proposals, the Windows user name and the source folder, and
        ' fills message either way. Setting DialogResult to OK on this modal form closes it, which
        ' makes the catalog dialog reload. On failure the dialog stays open.
        If _service.ApplyPreview(_proposals, Environment.UserName, _txtFolder.Text, message) Then
            MessageBox.Show(message, "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show(message, "Component Hours Refresh", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub OnGridSelectionChanged(sender As Object, e As EventArgs)
        _chartPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws a hint when no row is selected or the row has no historical values; otherwise draws
    ''' the histogram.
    ''' </summary>
    Private Sub OnChartPanelPaint(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(Drawing.Color.White)

        Dim selected = GetSelectedProposal()
        If selected Is Nothing OrElse selected.HistoricalValues Is Nothing OrElse selected.HistoricalValues.Count = 0 Then
            Using fnt As New Drawing.Font("Segoe UI", 9.0F)
                e.Graphics.DrawString("Select a proposal row to view historical distribution.", fnt, Drawing.Brushes.DimGray, 8.0F, 8.0F)
            End Using
            Return
        End If

        DrawHistogram(e.Graphics, _chartPanel.ClientRectangle, selected.HistoricalValues, selected.TaskName)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no current row or the bound item is not a proposal.
    ''' </summary>
    Private Function GetSelectedProposal() As ComponentTaskHoursProposal
        If _grid.CurrentRow Is Nothing Then
            Return Nothing
        End If

        Return TryCast(_grid.CurrentRow.DataBoundItem, ComponentTaskHoursProposal)
    End Function

    Private Sub DrawHistogram(g As Drawing.Graphics, bounds As Drawing.Rectangle, values As List(Of Integer), taskName As String)
        If values Is Nothing OrElse values.Count = 0 Then
            Return
        End If

        ' The plot area is inset 40 px left, 25 px top and 30 px right and bottom, for the title
        ' and labels. Each dimension is at least 120 px, so on a small panel the plot can extend
        ' past the panel's edge.
        Dim chartArea As New Drawing.Rectangle(bounds.X + 40, bounds.Y + 25, Math.Max(120, bounds.Width - 70), Math.Max(120, bounds.Height - 55))
        g.DrawRectangle(Drawing.Pens.Gray, chartArea)

        Dim minValue = values(0)
        Dim maxValue = values(0)
        For Each v In values
            If v < minValue Then minValue = v
            If v > maxValue Then maxValue = v
        Next

        ' The bin count is ceil(sqrt(n)) clamped to the range 4 to 10. For example, 5 values give
        ' 3, raised to 4; 50 values give 8; 200 values give 15, capped at 10.
        Dim bins = Math.Min(10, Math.Max(4, CInt(Math.Ceiling(Math.Sqrt(values.Count)))))
        Dim counts(bins - 1) As Integer

        ' When all values are equal the spread is zero, so every value goes into the first bin
        ' instead of dividing by zero.
        If maxValue = minValue Then
            counts(0) = values.Count
        Else
            Dim spread = maxValue - minValue
            For Each v In values
                ' Example: with min 10, max 30 and 4 bins, the value 25 has ratio 0.75 and lands
                ' in bin 3. The value 30 has ratio 1.0, which gives index 4, clamped to 3 so the
                ' maximum falls in the last bin.
                Dim ratio = CDbl(v - minValue) / CDbl(spread)
                Dim idx = CInt(Math.Floor(ratio * bins))
                If idx >= bins Then idx = bins - 1
                counts(idx) += 1
            Next
        End If

        ' Starting at 1 keeps the height ratio below free of division by zero.
        Dim maxCount = 1
        For Each c In counts
            If c > maxCount Then maxCount = c
        Next

        Dim barWidth = CSng(chartArea.Width / Math.Max(1, bins))
        For i = 0 To bins - 1
            Dim heightRatio = CSng(counts(i)) / CSng(maxCount)
            ' Bars are scaled against the tallest bin, which fills the plot height. Empty bins
            ' still show as a 1 px line.
            Dim barHeight = Math.Max(1.0F, heightRatio * chartArea.Height)
            ' A 2 px gap on each side separates the bars, and each bar stays at least 2 px wide
            ' when bins are narrow.
            Dim rect As New Drawing.RectangleF(chartArea.X + (i * barWidth) + 2.0F, chartArea.Bottom - barHeight, Math.Max(2.0F, barWidth - 4.0F), barHeight)
            g.FillRectangle(Drawing.Brushes.SteelBlue, rect)
        Next

        Using axisFont As New Drawing.Font("Segoe UI", 9.0F)
            g.DrawString("Distribution: " & taskName, axisFont, Drawing.Brushes.Black, CSng(bounds.X + 8), CSng(bounds.Y + 6))
            g.DrawString("Min: " & minValue.ToString(Globalization.CultureInfo.InvariantCulture), axisFont, Drawing.Brushes.DimGray, CSng(chartArea.X), CSng(chartArea.Bottom + 4))
            ' The Max label starts 90 px left of the plot's right edge so it stays inside the plot
            ' width.
            g.DrawString("Max: " & maxValue.ToString(Globalization.CultureInfo.InvariantCulture), axisFont, Drawing.Brushes.DimGray, CSng(chartArea.Right - 90), CSng(chartArea.Bottom + 4))
        End Using
    End Sub

    ''' <summary>
    ''' The format is applied only when one is supplied; here only the percent-change column passes
    ''' one.
    ''' </summary>
    Private Sub AddGridColumn(propertyName As String, headerText As String, width As Integer, Optional format As String = Nothing)
        Dim col As New DataGridViewTextBoxColumn() With {
            .DataPropertyName = propertyName,
            .HeaderText = headerText,
            .Width = width
        }

        If Not String.IsNullOrWhiteSpace(format) Then
            col.DefaultCellStyle.Format = format
        End If

        _grid.Columns.Add(col)
    End Sub

    Private Sub AddGridCheckColumn(propertyName As String, headerText As String, width As Integer)
        Dim col As New DataGridViewCheckBoxColumn() With {
            .DataPropertyName = propertyName,
            .HeaderText = headerText,
            .Width = width
        }
        _grid.Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Counts non-null proposals flagged ShouldUpdate and returns 0 for a null list. Both the
    ''' summary and the Execute confirmation use this count.
    ''' </summary>
    Private Function CountUpdates(items As List(Of ComponentTaskHoursProposal)) As Integer
        If items Is Nothing Then
            Return 0
        End If

        Dim count = 0
        For Each item In items
            If item IsNot Nothing AndAlso item.ShouldUpdate Then
                count += 1
            End If
        Next

        Return count
    End Function
End Class
