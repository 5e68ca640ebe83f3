''' <summary>
''' Lets the user pick an existing Confluence space from a drop-down, or enter a key, name and
''' description for a new one; all controls are built in the constructor. The new-space fields start
''' hidden, and Create New Space shows them and disables the list. IsCreatingNewSpace reads that
''' disabled list as the mode flag. OK validates by mode: create mode needs a non-blank key and name
''' and takes the trimmed key; otherwise it needs a selection and takes the text before its first
''' space, so "ENG Engineering" yields "ENG". Only a passing check sets DialogResult OK and closes,
''' and Cancel closes with Cancel.
''' </summary>
Public Class ConfluenceSpaceSelectorForm

    Public Property SelectedSpaceKey As String

    Public Sub New(spaceOptions As List(Of String))
        Me.Text = "Select or Create Confluence Space"
        Me.Width = 400
        Me.Height = 320

        ' Create controls manually to avoid design-time errors
        Me.cmbSpaces = New ComboBox() With {.Left = 20, .Top = 20, .Width = 340, .DropDownStyle = ComboBoxStyle.DropDownList}
        cmbSpaces.Items.AddRange(spaceOptions.ToArray())
        If cmbSpaces.Items.Count > 0 Then cmbSpaces.SelectedIndex = 0

        Me.btnCreate = New Button() With {.Text = "Create New Space", .Left = 20, .Top = 60, .Width = 120}
        Me.btnOK = New Button() With {.Text = "OK", .Left = 220, .Top = 240, .Width = 60}
        Me.btnCancel = New Button() With {.Text = "Cancel", .Left = 300, .Top = 240, .Width = 60}

        Me.lblNewKey = New Label() With {.Text = "Space Key:", .Left = 20, .Top = 100, .Width = 80}
        Me.txtNewKey = New TextBox() With {.Left = 110, .Top = 100, .Width = 250}

        Me.lblNewName = New Label() With {.Text = "Space Name:", .Left = 20, .Top = 130, .Width = 80}
        Me.txtNewName = New TextBox() With {.Left = 110, .Top = 130, .Width = 250}

        Me.lblNewDesc = New Label() With {.Text = "Description:", .Left = 20, .Top = 160, .Width = 80}
        Me.txtNewDesc = New TextBox() With {.Left = 110, .Top = 160, .Width = 250, .Height = 60, .Multiline = True}

        ' Initialize hidden fields
        lblNewKey.Visible = False
        txtNewKey.Visible = False
        lblNewName.Visible = False
        txtNewName.Visible = False
        lblNewDesc.Visible = False
        txtNewDesc.Visible = False

        ' Attach Event Handlers
        AddHandler btnCreate.Click, AddressOf BtnCreate_Click
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        AddHandler btnCancel.Click, AddressOf BtnCancel_Click

        ' Add controls to the form
        Me.Controls.Add(cmbSpaces)
        Me.Controls.Add(btnCreate)
        Me.Controls.Add(btnOK)
        Me.Controls.Add(btnCancel)
        Me.Controls.Add(lblNewKey)
        Me.Controls.Add(txtNewKey)
        Me.Controls.Add(lblNewName)
        Me.Controls.Add(txtNewName)
        Me.Controls.Add(lblNewDesc)
        Me.Controls.Add(txtNewDesc)
    End Sub

    Private Sub BtnCreate_Click(sender As Object, e As EventArgs)
        lblNewKey.Visible = True
        txtNewKey.Visible = True
        lblNewName.Visible = True
        txtNewName.Visible = True
        lblNewDesc.Visible = True
        txtNewDesc.Visible = True

        cmbSpaces.Enabled = False
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        If lblNewKey.Visible Then
            If String.IsNullOrWhiteSpace(txtNewKey.Text) OrElse String.IsNullOrWhiteSpace(txtNewName.Text) Then
                MessageBox.Show("Please enter both Space Key and Space Name.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            SelectedSpaceKey = txtNewKey.Text.Trim()
        Else
            If cmbSpaces.SelectedItem Is Nothing Then
                MessageBox.Show("Please select a space.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            SelectedSpaceKey = cmbSpaces.SelectedItem.ToString().Split(" "c)(0)
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Public Function IsCreatingNewSpace() As Boolean
        ' Create New Space disables the list of existing spaces, so a disabled list means create mode.
        Return Not cmbSpaces.Enabled
    End Function

    Public Function GetNewSpaceName() As String
        Return txtNewName.Text.Trim()
    End Function

    Public Function GetNewSpaceDescription() As String
        Return txtNewDesc.Text.Trim()
    End Function
End Class
