''' <summary>
''' Shows a dialog for editing one custom solution component held in
''' Globals.ThisAddIn.CustomSolutionValues. Load copies that object's fields into the controls. Each
''' control's change handler writes its value into a private CustomSolution, UpdatedComponent. OK
''' copies the controls into UpdatedComponent once more and puts it in place of the shared object.
''' Cancel leaves the shared object unchanged and sets Add_dev_item.MYID to -1. The form's position
''' is saved to settings whenever it moves and restored on the next load.
''' </summary>
Public Class CustomSolutionEntryForm
    Private UpdatedComponent As New CustomSolution
    Dim userPreferredLocation As Point? = Nothing

    Private Sub CustomSolutionEntryForm_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Only a Normal window saves its position, so a minimized or maximized window's
        ' coordinates are never stored as the place to reopen.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.CSEFormLocationX = Me.Location.X
        My.Settings.CSEFormLocationY = Me.Location.Y
        My.Settings.Save()
    End Sub

    Private Sub CustomSolutionEntryForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim Description() As String = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription.Split(New String() {Environment.NewLine},
                                                                                                StringSplitOptions.None)

        ' Comparing an Integer setting to Nothing compares it to 0, so a saved X or Y of exactly 0
        ' counts as unset and the form is centred on its parent instead.
        If Not My.Settings.CSEFormLocationX = Nothing AndAlso Not My.Settings.CSEFormLocationY = Nothing Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.CSEFormLocationX, My.Settings.CSEFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

        Me.Text = " Edit: " & Globals.ThisAddIn.CustomSolutionValues.ComponentName

        Try
            ' The handler is detached while the loaded text is assigned, so loading neither runs
            ' the length check nor writes ComponentDescription; that field is set only by a user
            ' edit or by OK.
            RemoveHandler TxtCSDesc.TextChanged, AddressOf TxtCSDesc_TextChanged
            TxtCSDesc.Text = String.Join(Environment.NewLine, Description)
            AddHandler TxtCSDesc.TextChanged, AddressOf TxtCSDesc_TextChanged
        Catch
            If Globals.ThisAddIn.Gdebug = True Then _
            Debug.WriteLine("Error setting textbox ComponentDescription: " & Globals.ThisAddIn.CustomSolutionValues.ComponentDescription)

        End Try

        ' Each of these assignments fires its TextChanged or CheckedChanged handler, which fills
        ' UpdatedComponent with the loaded values before any edit. A loaded Model ID that is not
        ' an integer raises the warning and clears the box.
        TextBoxCost.Text = CType(Globals.ThisAddIn.CustomSolutionValues.ComponentCost, String)
        TxtLeadTime.Text = CType(Globals.ThisAddIn.CustomSolutionValues.LeadTime, String)
        TxtModelID.Text = Globals.ThisAddIn.CustomSolutionValues.ModelID
        TxtPartNumber.Text = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        CheckBoxOption.Checked = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
        TextBoxOptionGroupName.Text = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName

        ' An unrecognised type falls back to Hardware.
        Select Case Globals.ThisAddIn.CustomSolutionValues.ComponentType
            Case "Hardware"
                HardwareOption.Checked = True
            Case "Software"
                SoftwareOption.Checked = True
            Case "Documentation"
                DocOptionbtn.Checked = True
            Case Else
                HardwareOption.Checked = True
        End Select

    End Sub

    Private Sub TxtCSDesc_TextChanged(sender As Object, e As EventArgs) Handles TxtCSDesc.TextChanged
        Try
            ' Check that the text length is within an acceptable range
            If TxtCSDesc.Text.Length > 32767 Then
                ' The truncating assignment below re-enters this handler, which finds 32767
                ' characters and stores them; the outer call then stores the same text again.
                MessageBox.Show("The description is too long. Please shorten it.",
                                "Input Error",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)

                ' Truncate the text
                TxtCSDesc.Text = TxtCSDesc.Text.Substring(0, 32767)
            End If

            ' Update the UpdatedComponent object with the new value from the TextBox
            UpdatedComponent.ComponentDescription = TxtCSDesc.Text

        Catch ex As Exception
            MessageBox.Show("An error occurred while updating the description: " & ex.Message,
                            "Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    'Ok
    Private Sub CmdOK_Click(sender As Object, e As EventArgs) Handles CmdOK.Click

        ' Validation logic
        If CheckBoxOption.Checked And TxtModelID.Text = String.Empty Then
            ' An option requires a Model ID, so the form stays open here and CustomSolutionValues
            ' is not changed.
            MessageBox.Show("Please enter a Model ID for an option.",
                            "Invalid Input",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        Else
            ' If validation passes, proceed with updating the data
            UpdatedComponent.ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName
            ' Name and ID are taken from the original object, because the form has no controls for
            ' them.
            UpdatedComponent.CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID
            UpdatedComponent.ComponentDescription = TxtCSDesc.Text
            ' These assignments re-read every control and overwrite what the change handlers
            ' stored, with VB converting the text to each property's type.
            UpdatedComponent.ComponentCost = TextBoxCost.Text
            UpdatedComponent.LeadTime = TxtLeadTime.Text
            UpdatedComponent.ModelID = TxtModelID.Text
            UpdatedComponent.PartNumber = TxtPartNumber.Text
            UpdatedComponent.ComponentOption = CheckBoxOption.Checked
            UpdatedComponent.OptionGroupName = TextBoxOptionGroupName.Text

            ' Update the original CustomSolution object
            Globals.ThisAddIn.CustomSolutionValues = UpdatedComponent

            ' Close the form
            Me.Close()
        End If
    End Sub

    'Cancel
    Private Sub CancelCmd_Click(sender As Object, e As EventArgs) Handles CancelCmd.Click
        ' Cancel never writes to Globals.ThisAddIn.CustomSolutionValues, so the edits collected in
        ' UpdatedComponent are dropped.
        Add_dev_item.MYID = -1
        Me.Close()
    End Sub

    Private Sub TxtPartNumber_TextChanged(sender As Object, e As EventArgs) Handles TxtPartNumber.TextChanged
        UpdatedComponent.PartNumber = TxtPartNumber.Text
    End Sub

    Private Sub TxtModelID_TextChanged(sender As Object, e As EventArgs) Handles TxtModelID.TextChanged
        Dim modelID As Integer
        ' An empty box clears ModelID, and a valid entry stores the parsed Integer. For example,
        ' typing "12a" shows the warning and empties the box; that re-enters this handler through
        ' the empty branch, so ModelID becomes empty.
        If TxtModelID.Text = String.Empty Then
            UpdatedComponent.ModelID = String.Empty
        ElseIf Integer.TryParse(TxtModelID.Text, modelID) Then
            UpdatedComponent.ModelID = modelID
        Else
            MessageBox.Show("Please enter a valid integer for Model ID.",
                            "Invalid Input",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            TxtModelID.Text = String.Empty
        End If
    End Sub

    Private Sub CheckBoxOption_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxOption.CheckedChanged
        UpdatedComponent.ComponentOption = CheckBoxOption.Checked
    End Sub

    Private Sub TextBoxCost_TextChanged(sender As Object, e As EventArgs) Handles TextBoxCost.TextChanged
        Dim cost As Decimal
        If Decimal.TryParse(TextBoxCost.Text, cost) Then
            ' Converting Decimal to Integer rounds to the nearest whole number, with halves going
            ' to the even one: 12.5 gives 12 and 13.5 gives 14. An empty box matches neither
            ' branch, so the previous cost stays.
            UpdatedComponent.ComponentCost = CType(cost, Integer)
        ElseIf TextBoxCost.Text <> String.Empty Then
            MessageBox.Show("Please enter a valid number for Component Cost.",
                        "Invalid Input",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
            TextBoxCost.Text = String.Empty
        End If
    End Sub

    Private Sub TextBoxOptionGroupName_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOptionGroupName.TextChanged
        UpdatedComponent.OptionGroupName = TextBoxOptionGroupName.Text
    End Sub

    Private Sub TxtLeadTime_TextChanged(sender As Object, e As EventArgs) Handles TxtLeadTime.TextChanged
        Dim leadTime As Integer
        ' Clearing the box after invalid input re-enters this handler, matches neither branch, and
        ' leaves the last valid lead time in place.
        If Integer.TryParse(TxtLeadTime.Text, leadTime) Then
            UpdatedComponent.LeadTime = leadTime
        ElseIf TxtLeadTime.Text <> String.Empty Then
            MessageBox.Show("Please enter a valid integer for Lead Time.",
                            "Invalid Input",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            TxtLeadTime.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' ComponentType is set only by these three handlers; OK does not read the radio buttons.
    ''' </summary>
    Private Sub HardwareOption_CheckedChanged(sender As Object, e As EventArgs) Handles HardwareOption.CheckedChanged
        UpdatedComponent.ComponentType = "Hardware"
    End Sub

    Private Sub SoftwareOption_CheckedChanged(sender As Object, e As EventArgs) Handles SoftwareOption.CheckedChanged
        UpdatedComponent.ComponentType = "Software"
    End Sub

    Private Sub DocOptionbtn_CheckedChanged(sender As Object, e As EventArgs) Handles DocOptionbtn.CheckedChanged
        UpdatedComponent.ComponentType = "Documentation"
    End Sub

End Class
