Partial Class RepositoryDirectoryPromptDialog
  Inherits System.Windows.Forms.Form

  Private ReadOnly _pathComboBox As ComboBox
  Private ReadOnly _statusLabel As Label
  Private ReadOnly _openButton As Button
End Class
