Imports System.Windows.Forms

Namespace Core.Connections
Partial Class ConnectionProfileSelectionDialog
    Inherits Form

    Private ReadOnly _listProfiles As ListBox
    Private ReadOnly _chkAlwaysPrompt As CheckBox
    Private ReadOnly _btnNew As Button
    Private ReadOnly _btnEdit As Button
    Private ReadOnly _btnOk As Button
    Private ReadOnly _btnCancel As Button
End Class
End Namespace
