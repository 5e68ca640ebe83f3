' A dialog that lets the user choose either a top-level item or an option for a model, plus a
' quantity, and hands the choice back through shared fields on Add_dev_item and
' Globals.ThisAddIn.CustomSolutionValues. On load, Add_dev_item.NoTopLevel decides which of the
' two tabs stays visible, and the matching combo box is filled from CustomSolutionsManager lists.
' Each list is sorted by component name and bound as a DataTable with ID and Name columns.
' Selection handlers record the chosen ID and show its description. The create button copies the
' quantity and name and closes with OK, while Button3 resets the ID to -1 and cancels.
Imports System.Buffers
Imports System.Reflection.Emit
Imports System.Security.Principal
Imports Microsoft.Office.Interop
Imports System.Diagnostics.PerformanceData
Imports GarbeBex.Control

Public Class ItemAddForm

    Private userPreferredLocation As Point? = Nothing
    ''' <summary>
    ''' The tab references are kept so a hidden tab can be removed and later re-added; they stay
    ''' Nothing until Load runs, and the event handlers use that as a signal to do nothing.
    ''' </summary>
    Private optionTab As TabPage
    Private itemTab As TabPage
    Private manager As New CustomSolutionsManager
    ''' <summary>
    ''' Loaded when the form is constructed and loaded again in Load's item branch; ItemCMB's
    ''' handler looks up descriptions in this list.
    ''' </summary>
    Private itemGroups As List(Of CustomSolution) = manager.LoadCustomSolutions(0, True, False, "")
    ''' <summary>
    ''' Assigned only in Load's option branch; OptionCMB's handler looks up option descriptions
    ''' here.
    ''' </summary>
    Private optionGroups As List(Of CustomSolution)

    Private Sub ItemAddForm_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Only a normal window's position is saved, so minimized or maximized coordinates never
        ' overwrite the stored location.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.ItemAddFormLocationX = Me.Location.X
        My.Settings.ItemAddFormLocationY = Me.Location.Y
        My.Settings.Save()

    End Sub
    Private Sub ItemCMB_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles ItemCMB.SelectedIndexChanged
        If itemTab Is Nothing Then
            Exit Sub
        End If
        If ItemCMB.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Try
            ' The item is a DataRowView because Load binds ItemCMB to a DataTable; the ID column
            ' holds CS_ComponentID.
            Dim row As DataRowView = DirectCast(ItemCMB.SelectedItem, DataRowView)
            Dim comp = CInt(row("ID")) ' IMPORTANT: correct column

            ' Both shared IDs are set here; CreateCmd later uses Add_dev_item.MYID to find the
            ' chosen item's model.
            Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = comp
            Add_dev_item.MYID = comp
            ItemQtyNumericUpDown.Focus()
            ' If no entry in itemGroups has this ID, Find returns Nothing, the property access
            ' throws, and the Catch leaves the description unchanged.
            TxtDesc.Text = itemGroups.Find(Function(component) component.CS_ComponentID = comp).ComponentDescription

        Catch
            ' Nothing selected yet – normal
        End Try
    End Sub
    Private Sub ItemQtyNumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles ItemQtyNumericUpDown.ValueChanged
        If itemTab Is Nothing Then
            Exit Sub
        End If
        ' CreateCmd reads the spinner again before closing, so this is only a running copy of the
        ' quantity.
        Add_dev_item.MY_QTY = Convert.ToInt32(ItemQtyNumericUpDown.Value)
    End Sub
    Private Sub ItemAddForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A stored coordinate of 0 counts as unset, so X=0 with Y=300 still falls back to
        ' centering on the parent.
        If My.Settings.ItemAddFormLocationX <> 0 AndAlso My.Settings.ItemAddFormLocationY <> 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.ItemAddFormLocationX, My.Settings.ItemAddFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If
        Try
            ItemAddTabControl.TabPages(0).Text = "Add Item"
            ItemAddTabControl.TabPages(1).Text = "Add Option"
        Catch
            ' Do nothing if renaming doesn't work
        End Try

        ' Save the tab references on first load
        If itemTab Is Nothing Then itemTab = ItemAddTabControl.TabPages(0)
        ' These references are taken before any tab is removed, so both pages stay reachable even
        ' after one is hidden.
        If optionTab Is Nothing Then optionTab = ItemAddTabControl.TabPages(1)
        ' Hide one tab to prevent duplicate selection
        If Add_dev_item.NoTopLevel Then
            ' With no model ID the list is loaded with the third flag set; otherwise the model ID
            ' is passed through to narrow the options.
            If Add_dev_item.MY_MODEL_ID = "" Then
                optionGroups = manager.LoadCustomSolutions(0, False, True, "")
            Else
                optionGroups = manager.LoadCustomSolutions(0, False, False, Add_dev_item.MY_MODEL_ID)
            End If
            ' Hide "Add Item" tab
            If ItemAddTabControl.TabPages.Contains(itemTab) Then
                ItemAddTabControl.TabPages.Remove(itemTab)
            End If

            ' Ensure "Add Option" tab is visible
            If Not ItemAddTabControl.TabPages.Contains(optionTab) Then
                ItemAddTabControl.TabPages.Add(optionTab)
            End If

            ' Sort alphabetically
            Dim sortedOptionGroups = optionGroups.OrderBy(
            Function(myOptionGroup) myOptionGroup.OptionGroupName).ToList()

            ' Distinct keeps the first occurrence in sequence order, so group names stay
            ' alphabetical and duplicates appear once.
            Dim distinctOptionGroupNames As List(Of String) = sortedOptionGroups.Select(
            Function(mygroup) mygroup.OptionGroupName).Distinct().ToList()

            OptionGroupComboBox.Items.Clear()
            For i As Integer = 0 To distinctOptionGroupNames.Count - 1
                OptionGroupComboBox.Items.Add(distinctOptionGroupNames(i))
            Next
            ' Until a group is picked, OptionCMB lists every loaded option across all groups,
            ' ordered by component name.
            Dim sortedComponents As List(Of CustomSolution) = sortedOptionGroups.OrderBy(
            Function(Ioption) Ioption.ComponentName).ToList()
            Dim options As New DataTable()
            options.Columns.Add("ID", GetType(Integer))
            options.Columns.Add("Name", GetType(String))
            For Each component In sortedComponents
                options.Rows.Add(component.CS_ComponentID, component.ComponentName)
            Next
            OptionCMB.DataSource = options
            OptionCMB.DisplayMember = "Name"
            OptionCMB.ValueMember = "ID"

        Else
            ' The item list is loaded again here, so it is current each time the form is shown.
            itemGroups = manager.LoadCustomSolutions(0, True, False, "")
            ' Hide "Add Option" tab
            If ItemAddTabControl.TabPages.Contains(optionTab) Then
                ItemAddTabControl.TabPages.Remove(optionTab)
            End If

            ' Ensure "Add Item" tab is visible
            If Not ItemAddTabControl.TabPages.Contains(itemTab) Then
                ItemAddTabControl.TabPages.Add(itemTab)
            End If

            ' Sort the components by name (alphabetically) before binding
            Dim sortedItems As List(Of CustomSolution) = itemGroups.OrderBy(
            Function(component) component.ComponentName).ToList()
            ' Create DataTable with sorted component names and IDs
            Dim items As New DataTable()
            items.Columns.Add("ID", GetType(Integer))
            items.Columns.Add("Name", GetType(String))
            For Each component In sortedItems
                items.Rows.Add(component.CS_ComponentID, component.ComponentName)
            Next

            ItemCMB.DataSource = items
            ItemCMB.DisplayMember = "Name"
            ItemCMB.ValueMember = "ID"

        End If
        ItemQtyNumericUpDown.Value = 1
        OptionQtyNumericUpDown.Value = 1
        TxtDesc.Text = ""
        OptionTextBox.Text = ""
        ' Clearing the selections makes the selection handlers hit their Nothing checks instead of
        ' storing an ID.
        ItemCMB.SelectedIndex = -1
        OptionGroupComboBox.SelectedItem = -1
        OptionCMB.SelectedIndex = -1

    End Sub
    Private Sub TxtDesc_TextChanged(sender As Object, e As EventArgs) Handles TxtDesc.TextChanged
        If itemTab Is Nothing Then
            Exit Sub
        End If

    End Sub
    Private Sub OptionGroupComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OptionGroupComboBox.SelectedIndexChanged
        If optionTab Is Nothing Then Exit Sub


        ' The old binding is dropped first, so a group that has no options leaves the option list
        ' empty.
        OptionCMB.DataSource = Nothing
        OptionCMB.SelectedItem = -1
        OptionCMB.Text = ""

        Dim myoptionGroupname As String = OptionGroupComboBox.SelectedItem.ToString()
        ' Now populate your combo box or another UI element with options from the selected group
        Dim myModelComponents As List(Of CustomSolution) =
            manager.LoadCustomSolutions(0, False, True, Add_dev_item.MY_MODEL_ID)
        ' FindAll returns an empty list rather than Nothing when no option matches, so the Count
        ' test is what sends an empty group to the message below.
        Dim optionsInGroups As List(Of CustomSolution) = myModelComponents.FindAll(
            Function(mymodel) mymodel.OptionGroupName = myoptionGroupname)


        If optionsInGroups IsNot Nothing AndAlso optionsInGroups.Count > 0 Then
            ' Do something with the found options (e.g., populate a combo box)
            Dim modelId As Integer = optionsInGroups.Item(0).ModelID
            ' Sort the options by name
            Dim sorted As List(Of CustomSolution) = optionsInGroups.OrderBy(Function(Ioption) Ioption.ComponentName).ToList()

            ' Reuse or recreate the DataTable for binding
            Dim optionTable As New DataTable()
            optionTable.Columns.Add("ID", GetType(Integer))
            optionTable.Columns.Add("Name", GetType(String))

            For Each [option] In sorted
                optionTable.Rows.Add([option].CS_ComponentID, [option].ComponentName)
            Next

            ' Bind to the combo box
            OptionCMB.DataSource = optionTable
            OptionCMB.DisplayMember = "Name"
            OptionCMB.ValueMember = "ID"

        Else
            ' Shown when the manager's list has no component in the chosen group.
            MessageBox.Show("No options found for the selected item.")
        End If


    End Sub

    Private Sub OptionCMB_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OptionCMB.SelectedIndexChanged
        If optionTab Is Nothing Then Exit Sub
        ' Clearing the description keeps it from showing a previous option's text once the list
        ' has been rebound or emptied.
        If OptionCMB.SelectedItem Is Nothing Then
            OptionTextBox.Text = ""
            Exit Sub
        End If

        Try
            Dim selectedRow As DataRowView = DirectCast(OptionCMB.SelectedItem, DataRowView)
            Dim selectedOptionId As Integer = CInt(selectedRow("ID"))

            ' Save selection
            Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = selectedOptionId
            Add_dev_item.MYID = selectedOptionId
            ' The description comes from optionGroups, filled in Load, not from the list the group
            ' handler bound; if the ID is missing there, the exception is swallowed and the text
            ' is left as is.
            OptionTextBox.Text = optionGroups.Find(
                Function(component) component.CS_ComponentID = Add_dev_item.MYID).ComponentDescription
            OptionQtyNumericUpDown.Focus()
        Catch
            ' Should not happen
        End Try

    End Sub

    Private Sub CreateCmd_Click(sender As Object, e As EventArgs) Handles CreateCmd.Click
        ' The visible tab decides which combo box and quantity spinner supply the result.
        If ItemAddTabControl.SelectedTab Is itemTab Then
            ' SelectedIndex is -1 after Load's reset, so pressing create without choosing shows
            ' the prompt and keeps the dialog open.
            If ItemCMB.SelectedIndex < 0 Then
                MessageBox.Show(" Please Select a Component")
                If Globals.ThisAddIn.Gdebug Then
                    Add_dev_item.AppendLog("Index: " & ItemCMB.SelectedIndex & " No Component selected")
                End If
                Exit Sub
            End If
            Add_dev_item.MY_QTY = Convert.ToInt32(ItemQtyNumericUpDown.Value)
            Dim selectedRow As DataRowView = DirectCast(ItemCMB.SelectedItem, DataRowView)
            Add_dev_item.MY_COMP_NAME = selectedRow("Name").ToString
            Dim myCustomSolution As CustomSolution
            ' The item list is reloaded and searched by the MYID stored on selection; a positive
            ' ModelID is copied into the shared model ID, while 0 or a negative value keeps the
            ' earlier one.
            Dim myModels As List(Of CustomSolution) = manager.LoadCustomSolutions(0, True, False, "")
            myCustomSolution = myModels.Find(Function(mymodel) mymodel.CS_ComponentID = Add_dev_item.MYID)
            If myCustomSolution.ModelID > 0 Then
                Add_dev_item.MY_MODEL_ID = myCustomSolution.ModelID
            End If

        ElseIf ItemAddTabControl.SelectedTab Is optionTab Then
            ' The same validation is used for options, checked against OptionCMB.
            If OptionCMB.SelectedIndex < 0 Then
                MessageBox.Show(" Please Select a Component")
                If Globals.ThisAddIn.Gdebug Then
                    Add_dev_item.AppendLog("Index: " & OptionCMB.SelectedIndex & " No Component selected")
                End If
                Exit Sub
            End If
            Add_dev_item.MY_QTY = Convert.ToInt32(OptionQtyNumericUpDown.Value)
            Dim selectedRow As DataRowView = DirectCast(OptionCMB.SelectedItem, DataRowView)
            Add_dev_item.MY_COMP_NAME = selectedRow("Name").ToString

        End If

        ' An OK result tells the caller that MY_QTY, MY_COMP_NAME and MYID hold a completed
        ' choice.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub


    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' -1 marks that nothing was chosen, so a stale ID from an earlier selection is not read as
        ' a result.
        Add_dev_item.MYID = -1
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub OptionQtyNumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles OptionQtyNumericUpDown.ValueChanged
        If optionTab Is Nothing Then Exit Sub
    End Sub
End Class
