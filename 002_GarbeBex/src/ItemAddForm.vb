''' <summary>
''' Dialog that lets the user choose either a top-level line item or an option for a model, with a
''' quantity, and hands the choice back through shared fields on Add_dev_item and
''' Globals.ThisAddIn.CustomSolutionValues. ItemAddForm_Load uses Add_dev_item.NoTopLevel to decide
''' which of the two tab pages stays visible, fills that page's combo boxes from
''' CustomSolutionsManager with entries of the form "ID, Name", and resets the inputs. The selection
''' handlers parse the ID back out of the chosen entry, store it in Add_dev_item.MYID and show that
''' component's description. CreateCmd_Click then records quantity, name and, for items, the model
''' ID before closing with OK, while Button3 sets MYID to -1 and closes with Cancel. The window
''' position is kept in My.Settings between uses.
''' </summary>
Public Class ItemAddForm

    Private userPreferredLocation As Point? = Nothing

    ' Initialize variables
    Private optionTab As TabPage
    Private itemTab As TabPage

    Private manager As New CustomSolutionsManager()
    ' Load the custom solutions
    Private itemGroups As List(Of CustomSolution) = manager.LoadCustomSolutions(0, True, False, "")   ' All the Line Items
    ''' <summary>
    ''' Only filled in Load's option branch; OptionComboBox_SelectedIndexChanged looks descriptions
    ''' up here.
    ''' </summary>
    Private optionGroups As List(Of CustomSolution) ' All the Options

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ItemAddForm_Move(sender As Object, e As EventArgs) Handles MyBase.Move

        ' Only a normal window's position is stored, so a minimized or maximized placement never
        ' becomes the saved start location.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.ItemAddFormLocationX = Me.Location.X
        My.Settings.ItemAddFormLocationY = Me.Location.Y
        My.Settings.Save()  ' Save the setting change
    End Sub

    Private Sub ItemComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ItemComboBox.SelectedIndexChanged
        ' Handlers can fire before Load has captured the tab pages; until then they do nothing.
        If itemTab Is Nothing Then
            Return
        End If
        If ItemComboBox.SelectedItem Is Nothing Then
            Return
        End If
        Try
            Dim SelectedCombo As String = ItemComboBox.SelectedItem.ToString()

            ' Split the selected item string to get the component ID
            ' Assuming format is "ID, Name"
            Dim parts() As String = SelectedCombo.Split(","c)
            If parts.Length > 0 Then
                Dim componentId As Integer
                ' The entry text is "ID, Name", so "17, Widget" splits into "17" and " Widget" and
                ' componentId becomes 17; a non-numeric first part shows a message instead.
                If Integer.TryParse(parts(0).Trim(), componentId) Then
                    ' Set the global CS_ComponentID with the numeric value
                    Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = componentId
                    Add_dev_item.MYID = componentId
                    ' If no component in itemGroups has this ID, Find returns Nothing and the
                    ' property access throws, which the empty Catch swallows, leaving the previous
                    ' description in place.
                    TxtDesc.Text = itemGroups.Find(Function(component) component.CS_ComponentID = componentId).ComponentDescription
                Else
                    MessageBox.Show("Invalid component ID format.")
                End If
            Else
                MessageBox.Show("Invalid selection format.")
            End If

        Catch
        End Try
    End Sub

    Private Sub ItemQtyNumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles ItemQtyNumericUpDown.ValueChanged
        If itemTab Is Nothing Then
            Return
        End If

        ' Keeps MY_QTY in step with the spinner; CreateCmd_Click writes it again from the same
        ' control before closing.
        Add_dev_item.MY_QTY = Convert.ToInt32(Me.ItemQtyNumericUpDown.Value)

    End Sub

    Private Sub ItemAddForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An unset Integer setting equals Nothing, which is 0, so a saved coordinate of exactly 0
        ' on either axis also falls through to centering on the parent.
        If My.Settings.ItemAddFormLocationX <> Nothing AndAlso My.Settings.ItemAddFormLocationY <> Nothing Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.ItemAddFormLocationX, My.Settings.ItemAddFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

        ' Code to run when the form is loaded
        Try
            ' The tab titles are set before the pages are captured, so index 0 is always the item
            ' page and index 1 the option page.
            ItemAddTabControl.TabPages(0).Text = "Add Item"
            ItemAddTabControl.TabPages(1).Text = "Add Option"
        Catch
            ' Handle any errors if necessary
        End Try
        If itemTab Is Nothing Then
            itemTab = ItemAddTabControl.TabPages(0)
        End If
        If optionTab Is Nothing Then
            optionTab = ItemAddTabControl.TabPages(1)
        End If

        ' Load the custom solutions
        If Not Add_dev_item.NoTopLevel Then
            ' Load the top-level components
            itemGroups = manager.LoadCustomSolutions(0, True, False, "")
            ' Only one page stays in the tab control, and CreateCmd_Click chooses its branch by
            ' which page is selected, so this choice also decides what Create records.
            If ItemAddTabControl.TabPages.Contains(optionTab) Then
                ItemAddTabControl.TabPages.Remove(optionTab)
            End If
            If Not ItemAddTabControl.TabPages.Contains(itemTab) Then
                ItemAddTabControl.TabPages.Add(itemTab)
            End If

            'Populate the ItemComboBox with the top levels components and component ID
            Dim MySortedList As List(Of CustomSolution) = itemGroups.OrderBy(Function(component) component.ComponentName).ToList()
            ItemComboBox.Items.Clear()
            For Each component In MySortedList
                ItemComboBox.Items.Add(component.CS_ComponentID & ", " & component.ComponentName)
            Next
        Else
            ' Load the options for the selected component only if there are no top-level components
            If Add_dev_item.MY_MODEL_ID = "" Then

                optionGroups = manager.LoadCustomSolutions(0, True, True, "")
            Else
                optionGroups = manager.LoadCustomSolutions(0, False, False, Add_dev_item.MY_MODEL_ID)
            End If
            If ItemAddTabControl.TabPages.Contains(itemTab) Then
                ItemAddTabControl.TabPages.Remove(itemTab)
            End If
            If Not ItemAddTabControl.TabPages.Contains(optionTab) Then
                ItemAddTabControl.TabPages.Add(optionTab)
            End If

            ' Populate the OptionGroupComboBox with option groups in alphabetical order
            Dim mySortedOptionGroups As List(Of CustomSolution) = optionGroups.OrderBy(Function(mygroup) mygroup.OptionGroupName).ToList()
            ' Remove duplicate Option Groups
            Dim uniqueOptionGroupNames As List(Of String) = mySortedOptionGroups.Select(Function(mygroup) mygroup.OptionGroupName).Distinct().ToList()
            OptionGroupComboBox.Items.Clear()
            For j As Integer = 0 To uniqueOptionGroupNames.Count - 1
                OptionGroupComboBox.Items.Add(uniqueOptionGroupNames(j))
            Next

            'Populate the OptionComboBox with the options and component ID in alphabetical order
            Dim mySortedOptionList As List(Of CustomSolution) = mySortedOptionGroups.OrderBy(Function(Ioption) Ioption.ComponentName).ToList()
            OptionComboBox.Items.Clear()
            For Each mycomp In mySortedOptionList
                OptionComboBox.Items.Add(mycomp.CS_ComponentID & ", " & mycomp.ComponentName)
            Next
        End If
        Me.ItemQtyNumericUpDown.Value = 1
        Me.OptionQtyNumericUpDown.Value = 1
        Me.TxtDesc.Text = ""
        Me.OptionTextBox.Text = ""
        ' set values to uninitiated
        Me.ItemComboBox.SelectedIndex = -1
        Me.OptionGroupComboBox.SelectedItem = -1
        Me.OptionComboBox.SelectedItem = -1

    End Sub

    Private Sub TxtDesc_TextChanged(sender As Object, e As EventArgs) Handles TxtDesc.TextChanged
        If itemTab Is Nothing Then
            Return
        End If
        ' Any change to the text is replaced by the description of the component whose ID is in
        ' MYID, or emptied when MYID is 0, so the box always mirrors the current selection rather
        ' than user input.
        If Add_dev_item.MYID <> 0 Then
            Dim found As CustomSolution = itemGroups.Find(Function(component) component.CS_ComponentID = Add_dev_item.MYID)
            Dim MyDesc As String = If(found Is Nothing, "", found.ComponentDescription)
            Me.TxtDesc.Text = MyDesc
        Else
            Me.TxtDesc.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Refills the option list with only the options whose OptionGroupName exactly matches the
    ''' chosen group, reloaded for the current model ID.
    ''' </summary>
    Private Sub OptionGroupComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OptionGroupComboBox.SelectedIndexChanged
        If optionTab Is Nothing Then
            Return
        End If
        ' Clear the OptionComboBox
        Me.OptionComboBox.Items.Clear()

        ' Reset the selected item to indicate no selection
        Me.OptionComboBox.SelectedItem = -1

        ' Reset the Text property to clear the current text
        Me.OptionComboBox.Text = ""

        ' Get the selected item from the OptionGroupComboBox
        Dim selectedOptionGroup As String = Me.OptionGroupComboBox.SelectedItem.ToString()

        ' Load the custom solutions filtered by the selected component
        Dim mySolutions As List(Of CustomSolution) = manager.LoadCustomSolutions(0, False, False, Add_dev_item.MY_MODEL_ID)

        ' Filter the solutions based on the selected option group
        Dim OptionSolutions As List(Of CustomSolution) = mySolutions.FindAll(Function(mymodel) mymodel.OptionGroupName = selectedOptionGroup)

        ' Populate the OptionComboBox with the filtered solutions and component ID in alphabetical order
        If OptionSolutions IsNot Nothing AndAlso OptionSolutions.Count > 0 Then

            Dim MODEL_ROW As Integer = OptionSolutions(0).ModelID

            Dim MySortedOptionList As List(Of CustomSolution) = OptionSolutions.OrderBy(Function(Ioption) Ioption.ComponentName).ToList()

            Me.OptionComboBox.Items.Clear() ' Ensure the OptionComboBox is cleared before adding new items

            For Each myoption In MySortedOptionList
                Me.OptionComboBox.Items.Add(myoption.CS_ComponentID & ", " & myoption.ComponentName)
            Next
        Else
            MessageBox.Show("No options found for the selected item.")
        End If

    End Sub

    Private Sub OptionComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OptionComboBox.SelectedIndexChanged
        If optionTab Is Nothing Then
            Return
        End If

        ' With no option selected the description box is emptied instead of parsing an entry.
        If OptionComboBox.SelectedItem Is Nothing Then
            OptionTextBox.Text = ""

        Else
            Try
                Dim SelectedCombo As String = OptionComboBox.SelectedItem.ToString()

                ' Split the selected item string to get the component ID
                ' Assuming format is "ID, Name"
                Dim parts() As String = SelectedCombo.Split(","c)
                If parts.Length > 0 Then
                    Dim componentId As Integer
                    If Integer.TryParse(parts(0).Trim(), componentId) Then
                        ' Set the global CS_ComponentID with the numeric value
                        Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = componentId
                        Add_dev_item.MYID = componentId
                        ' The description is taken from optionGroups, the list loaded in Load, by
                        ' the ID just stored in MYID.
                        Me.OptionTextBox.Text = optionGroups.Find(Function(component) component.CS_ComponentID = Add_dev_item.MYID).ComponentDescription
                    Else
                        MessageBox.Show("Invalid component ID format.")
                    End If
                Else
                    MessageBox.Show("Invalid selection format.")
                End If

            Catch
                ' Handle any errors if necessary
            End Try
        End If
    End Sub

    Private Sub CreateCmd_Click(sender As Object, e As EventArgs) Handles CreateCmd.Click

        ' The visible tab decides the branch; each branch refuses to continue without a selection,
        ' and returns without closing the form.
        If ItemAddTabControl.SelectedTab Is itemTab Then
            If ItemComboBox.SelectedIndex < 0 Then
                MessageBox.Show(" Please Select a Component")
                If Globals.ThisAddIn.Gdebug Then
                    Add_dev_item.AppendLog("Index: " & ItemComboBox.SelectedIndex & " No Component selected")
                End If
                Return
            End If

            ' Save the selected component name
            Add_dev_item.MY_QTY = Convert.ToInt32(Me.ItemQtyNumericUpDown.Value)
            Dim selectedItem = ItemComboBox.Text
            Dim parts = selectedItem.Split(New Char() {","c})
            ' Only the text between the first and second comma is kept as the name, e.g. "17,
            ' Widget" gives "Widget".
            If parts.Length > 1 Then
                Add_dev_item.MY_COMP_NAME = parts(1).Trim()
            Else

                Add_dev_item.MY_COMP_NAME = String.Empty
            End If

            ' The full item list is reloaded and searched by the MYID stored when the item was
            ' selected; MY_MODEL_ID is overwritten only when that row's ModelID is positive,
            ' otherwise it keeps its earlier value.
            Dim row As CustomSolution = manager.LoadCustomSolutions(0, True, False, "").Find(Function(mymodel) mymodel.CS_ComponentID = Add_dev_item.MYID)
            If row.ModelID > 0 Then
                Add_dev_item.MY_MODEL_ID = row.ModelID
            End If
        ElseIf ItemAddTabControl.SelectedTab Is optionTab Then
            If OptionComboBox.SelectedIndex < 0 Then
                MessageBox.Show(" Please Select a Component")
                If Globals.ThisAddIn.Gdebug Then
                    Add_dev_item.AppendLog("Index: " & OptionComboBox.SelectedIndex & " No Component selected")
                End If
                Return
            End If
            ' Save the selected component name
            Add_dev_item.MY_QTY = Convert.ToInt32(Me.OptionQtyNumericUpDown.Value)
            ' The option branch records quantity and name only; MYID was already set by the option
            ' selection handler and MY_MODEL_ID is left unchanged.
            Dim selectedItem As String = Me.OptionComboBox.Text
            Dim parts() As String = selectedItem.Split(New Char() {","c})
            If parts.Length > 1 Then
                Add_dev_item.MY_COMP_NAME = parts(1).Trim()
            Else

                Add_dev_item.MY_COMP_NAME = String.Empty
            End If
        End If
        ' Callers see OK only after the selected tab's values have been written to Add_dev_item.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' -1 marks a cancelled dialog, distinct from 0, which TxtDesc_TextChanged treats as no
        ' selection.
        Add_dev_item.MYID = -1
        Me.DialogResult = DialogResult.Cancel
        Me.Close()


    End Sub

    ''' <summary>
    ''' The option quantity is not stored on change; CreateCmd_Click reads OptionQtyNumericUpDown
    ''' directly when Create is pressed.
    ''' </summary>
    Private Sub OptionQtyNumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles OptionQtyNumericUpDown.ValueChanged
        If optionTab Is Nothing Then
            Return
        End If
    End Sub

End Class
