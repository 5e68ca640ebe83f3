''' <summary>
''' Picks a template and reports it through Add_dev_item.MYID and MY_COMP_NAME; MYID of 0 means
''' nothing was chosen or the dialog was cancelled.
''' </summary>
Public Class TemplateSelectionForm
    Private UpdatedComponent As New CustomSolution

    ' Stores the user's manually set location.
    Private userPreferredLocation As Point? = Nothing

    ' Set when the form is closed through the Create button.
    Private createConfirmed As Boolean = False

    ' Save the form location when the user moves the form.
    Private Sub TemplateSelectionForm_Move(sender As Object, e As EventArgs) Handles Me.Move

        ' Runs on every move, including the one caused by setting Location in Load, and writes the
        ' settings file each time.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.TSFormLocationX = Me.Location.X
        My.Settings.TSFormLocationY = Me.Location.Y
        My.Settings.Save()

    End Sub

    ' Load the available custom solutions into the selection list.
    Private Sub TemplateSelectionForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim solutionsManager = New CustomSolutionsManager()
        Dim sampleCustomSolutions = solutionsManager.LoadCustomSolutions(1, True, True, "")

        ' A saved X or Y of exactly 0 counts as "no saved position", so a form left at the top or
        ' left screen edge opens centred instead.
        If My.Settings.TSFormLocationX <> 0 AndAlso My.Settings.TSFormLocationY <> 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.TSFormLocationX, My.Settings.TSFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

        ' Clear existing items and reset settings.
        Me.TemplateCSID.Items.Clear()
        Me.TemplateCSID.Text = ""
        Me.TemplateCSID.SelectedIndex = -1




        Dim myid As Integer
        Dim mycompname As String
        For Each Cust As CustomSolution In sampleCustomSolutions
            myid = Cust.CS_ComponentID
            mycompname = Cust.ComponentName
            ' Item text is "id, name", and SelectedIndexChanged splits on commas to read the ID
            ' back. Only the first comma separates the ID, so a name may contain commas.
            Me.TemplateCSID.Items.Add(myid & ", " & mycompname)
        Next

        Me.TxtCSDesc.Text = ""

        ' Initialize module-level variable.
        Add_dev_item.MYID = 0

    End Sub

    ' When an index is selected,
    ' load the template details into the description textbox.
    Private Sub TemplateCSID_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TemplateCSID.SelectedIndexChanged
        ' Clearing the items or setting the index to -1 raises this event with no selection.
        If Me.TemplateCSID.SelectedIndex < 0 Then Exit Sub

        Dim selectedItem As String = Me.TemplateCSID.SelectedItem.ToString()
        Dim parts As String() = selectedItem.Split(New Char() {","c}, 2)
        Dim selectedTemplate As Integer
        Dim selectedCompName As String
        If parts.Length > 1 AndAlso Integer.TryParse(parts(0).Trim(), selectedTemplate) Then
            selectedCompName = parts(1).Trim()
            Add_dev_item.MYID = selectedTemplate
            Add_dev_item.MY_COMP_NAME = selectedCompName

            ' Create a new instance to load details for the selected custom solution ID.
            Dim storeManager = New CustomSolutionsManager()
            Dim selectedCustomSolutions = storeManager.LoadCustomSolutions(Add_dev_item.MYID, False, False, "")
            If selectedCustomSolutions Is Nothing OrElse selectedCustomSolutions.Count = 0 Then
                MessageBox.Show("No templates found for the given ID.")
                Me.TxtCSDesc.Text = ""
                Exit Sub
            Else
                Dim selectedCust As CustomSolution = selectedCustomSolutions(0)
                Me.TxtCSDesc.Text = selectedCust.ComponentDescription
            End If
        Else
            MessageBox.Show("Invalid template selection.")
        End If
    End Sub

    ' Handler for the Create button.
    Private Sub CreateCmd_Click(sender As Object, e As EventArgs) Handles CreateCmd.Click
        ' Without a chosen ID the click does nothing and the form stays open.
        If Add_dev_item.MYID > 0 Then
            createConfirmed = True
            ' Clear the combo box and close the TemplateSelectionForm.
            Me.TemplateCSID.Items.Clear()
            Me.TemplateCSID.SelectedIndex = -1
            Me.Close()
        End If
    End Sub

    ' Handler for the Cancel button.
    Private Sub CancelCmd_Click(sender As Object, e As EventArgs) Handles CancelCmd.Click
        ' Reset the global variable and clear selection.
        Add_dev_item.MYID = 0
        Me.TemplateCSID.Items.Clear()
        Me.TemplateCSID.SelectedIndex = -1
        Me.Close()
    End Sub

    ' Any close other than through Create leaves nothing chosen.
    Private Sub TemplateSelectionForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not createConfirmed Then Add_dev_item.MYID = 0
        createConfirmed = False
    End Sub

End Class
