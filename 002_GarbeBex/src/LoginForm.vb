''' <summary>
''' Asks for the password of the Project Online (SharePoint) site. The user name is the e-mail kept
''' in the registry, so TemplateFileManager reads only SecurePassword after OK.
''' </summary>
Public Class LoginForm
    Inherits Form

    Private ReadOnly _txtPassword As TextBox

    Public Sub New()
        Text = "Project Online Login"
        Width = 380
        Height = 160
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Controls.Add(New Label() With {.Text = "Password:", .Left = 12, .Top = 18, .Width = 80})
        _txtPassword = New TextBox() With {.Left = 96, .Top = 15, .Width = 256, .UseSystemPasswordChar = True}
        Controls.Add(_txtPassword)

        Dim btnOk As New Button() With {.Text = "OK", .Left = 196, .Top = 76, .Width = 75, .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button() With {.Text = "Cancel", .Left = 277, .Top = 76, .Width = 75, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnOk)
        Controls.Add(btnCancel)
        AcceptButton = btnOk
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' A read-only copy of the entered password.
    ''' </summary>
    Public ReadOnly Property SecurePassword As System.Security.SecureString
        Get
            Dim password As New System.Security.SecureString()
            For Each ch As Char In _txtPassword.Text
                password.AppendChar(ch)
            Next
            password.MakeReadOnly()
            Return password
        End Get
    End Property
End Class
