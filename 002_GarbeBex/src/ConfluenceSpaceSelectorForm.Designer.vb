Partial Class ConfluenceSpaceSelectorForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly cmbSpaces As ComboBox
    Private ReadOnly btnCreate As Button
    Private ReadOnly btnOK As Button
    Private ReadOnly btnCancel As Button
    Private ReadOnly txtNewKey As TextBox
    Private ReadOnly txtNewName As TextBox
    Private ReadOnly txtNewDesc As TextBox
    Private ReadOnly lblNewKey As Label
    Private ReadOnly lblNewName As Label
    Private ReadOnly lblNewDesc As Label
End Class
