''' <summary>
''' Dialog with one text box for a Jira project key, laid out in code in the constructor. OK stores
''' the trimmed text in SelectedProjectKey, sets DialogResult OK and closes without checking the
''' text, so a blank box yields an empty key. Cancel closes with DialogResult Cancel and leaves the
''' key unset.
''' </summary>
Public Class JiraRoadmapSelectorForm
    Public Property SelectedProjectKey As String

    Public Sub New()
        Me.Text = "Select Jira Roadmap Project"
        Me.Width = 350
        Me.Height = 150

        txtProjectKey = New TextBox() With {.Left = 20, .Top = 20, .Width = 280}
        btnOK = New Button() With {.Text = "OK", .Left = 120, .Top = 60, .Width = 80}
        btnCancel = New Button() With {.Text = "Cancel", .Left = 210, .Top = 60, .Width = 80}

        AddHandler btnOK.Click, AddressOf BtnOK_Click
        AddHandler btnCancel.Click, AddressOf BtnCancel_Click

        Me.Controls.Add(txtProjectKey)
        Me.Controls.Add(btnOK)
        Me.Controls.Add(btnCancel)
    End Sub

    ' Event handling logic
    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        SelectedProjectKey = txtProjectKey.Text.Trim()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub


End Class
