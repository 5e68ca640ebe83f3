' Collects a shared repository directory from the user in a fixed-size modal form built entirely
' in code. The combo box text is the one place the chosen path lives: SelectedPath trims it, and
' Browse, Test, Open and OK all read or write it. Test and OK both go through ValidatePath, which
' differ only in whether a missing folder is created, and every outcome is reported through the
' single status label. The form closes with OK only after validation passes, while the Cancel
' button or Escape close it with Cancel.
Imports System.IO

Friend Partial Class RepositoryDirectoryPromptDialog

  ''' <summary>
  ''' Treats a Nothing combo text as empty, so callers always get a trimmed non-null string, and
  ''' whitespace-only text comes back as an empty string.
  ''' </summary>
  Public ReadOnly Property SelectedPath As String
    Get
      Return If(_pathComboBox.Text, String.Empty).Trim()
    End Get
  End Property

  Public Sub New(initialPath As String, recentPaths As IEnumerable(Of String), validationMessage As String)
    Text = "Shared Repository Directory"
    StartPosition = FormStartPosition.CenterScreen
    FormBorderStyle = FormBorderStyle.FixedDialog
    MaximizeBox = False
    MinimizeBox = False
    ShowInTaskbar = False
    Width = 760
    Height = 230

    Dim pathLabel As New Label() With {
      .Left = 12,
      .Top = 12,
      .AutoSize = True,
      .Text = "Choose the shared repository directory (UNC/network path recommended, e.g. \\server\PMO\Repository):"
    }

    _pathComboBox = New ComboBox() With {
      .Left = 12,
      .Top = 40,
      .Width = 610,
      .DropDownStyle = ComboBoxStyle.DropDown
    }

    If recentPaths IsNot Nothing Then
      ' Blank entries are dropped and case-insensitive duplicates collapse to their first
      ' occurrence, so "C:\Repo" followed by "c:\repo" appears once, as "C:\Repo", in the order
      ' given.
      For Each path As String In recentPaths.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Distinct(StringComparer.OrdinalIgnoreCase)
        _pathComboBox.Items.Add(path)
      Next
    End If

    If Not String.IsNullOrWhiteSpace(initialPath) Then
      ' Assigned after the list is filled so the edit text shows the initial path even when it is
      ' not one of the recent items.
      _pathComboBox.Text = initialPath.Trim()
    End If

    ' Wired after the initial text is assigned, so that assignment does not run the handler; the
    ' Open button state is set explicitly at the end of the constructor instead.
    AddHandler _pathComboBox.TextChanged, AddressOf PathTextChanged

    Dim browseButton As New Button() With {
      .Left = 630,
      .Top = 38,
      .Width = 100,
      .Height = 26,
      .Text = "Browse..."
    }
    AddHandler browseButton.Click, AddressOf BrowseButton_Click

    Dim testButton As New Button() With {
      .Left = 12,
      .Top = 74,
      .Width = 130,
      .Height = 28,
      .Text = "Test Connection"
    }
    AddHandler testButton.Click, AddressOf TestButton_Click

    _openButton = New Button() With {
      .Left = 148,
      .Top = 74,
      .Width = 140,
      .Height = 28,
      .Text = "Open Location"
    }
    AddHandler _openButton.Click, AddressOf OpenButton_Click

    _statusLabel = New Label() With {
      .Left = 12,
      .Top = 112,
      .Width = 718,
      .Height = 36,
      .TextAlign = ContentAlignment.MiddleLeft
    }

    Dim okButton As New Button() With {
      .Left = 544,
      .Top = 150,
      .Width = 90,
      .Height = 30,
      .Text = "OK"
    }
    AddHandler okButton.Click, AddressOf OkButton_Click

    Dim cancelDialogButton As New Button() With {
      .Left = 640,
      .Top = 150,
      .Width = 90,
      .Height = 30,
      .Text = "Cancel"
    }
    AddHandler cancelDialogButton.Click, Sub(sender, e)
                                             DialogResult = DialogResult.Cancel
                                             Close()
                                           End Sub

    Controls.Add(pathLabel)
    Controls.Add(_pathComboBox)
    Controls.Add(browseButton)
    Controls.Add(testButton)
    Controls.Add(_openButton)
    Controls.Add(_statusLabel)
    Controls.Add(okButton)
    Controls.Add(cancelDialogButton)

    ' Enter runs OkButton_Click, so keyboard confirmation goes through the same validation, and
    ' Escape maps to the Cancel handler.
    AcceptButton = okButton
    CancelButton = cancelDialogButton

    ' A message from the caller means an earlier path failed; it is shown in red so the user sees
    ' why the dialog appeared.
    If Not String.IsNullOrWhiteSpace(validationMessage) Then
      SetStatus("Previous path could not be used: " & validationMessage, True)
    Else
      SetStatus("", False)
    End If

    UpdateOpenButtonState()
  End Sub

  Private Sub PathTextChanged(sender As Object, e As EventArgs)
    UpdateOpenButtonState()
  End Sub

  Private Sub UpdateOpenButtonState()
    ' Enabled for any non-blank text without checking that the path exists; OpenButton_Click
    ' reports its own failures.
    _openButton.Enabled = Not String.IsNullOrWhiteSpace(_pathComboBox.Text)
  End Sub

  Private Sub BrowseButton_Click(sender As Object, e As EventArgs)
    Using browser As New FolderBrowserDialog()
      browser.Description = "Select shared repository directory"
      browser.ShowNewFolderButton = True

      If Not String.IsNullOrWhiteSpace(_pathComboBox.Text) Then
        ' An unusable starting path is ignored, so the browser simply opens at its default
        ' location.
        Try
          browser.SelectedPath = _pathComboBox.Text.Trim()
        Catch
        End Try
      End If

      If browser.ShowDialog() = DialogResult.OK AndAlso Not String.IsNullOrWhiteSpace(browser.SelectedPath) Then
        _pathComboBox.Text = browser.SelectedPath.Trim()
        ' Clears any earlier error, since the picked folder has not been tested yet.
        SetStatus("", False)
      End If
    End Using
  End Sub

  Private Sub TestButton_Click(sender As Object, e As EventArgs)
    ' Passes createIfMissing False so testing never creates folders, and a missing path reports as
    ' unreachable.
    Dim errorMessage As String = ValidatePath(SelectedPath, createIfMissing:=False)
    If String.IsNullOrWhiteSpace(errorMessage) Then
      SetStatus("Connection successful.", False)
    Else
      SetStatus(errorMessage, True)
    End If
  End Sub

  Private Sub OpenButton_Click(sender As Object, e As EventArgs)
    Dim path As String = SelectedPath
    If String.IsNullOrWhiteSpace(path) Then
      SetStatus("Enter a path first.", True)
      Return
    End If

    Try
      ' Passes the path to Explorer as its argument; only a failure to start the process reaches
      ' the catch.
      Process.Start("explorer.exe", path)
    Catch ex As Exception
      SetStatus("Unable to open location: " & ex.Message, True)
    End Try
  End Sub

  Private Sub OkButton_Click(sender As Object, e As EventArgs)
    ' Unlike Test, OK creates a missing directory, so a new folder name is accepted and exists by
    ' the time the dialog returns OK.
    Dim validationError As String = ValidatePath(SelectedPath, createIfMissing:=True)
    If Not String.IsNullOrWhiteSpace(validationError) Then
      SetStatus(validationError, True)
      Return
    End If

    DialogResult = DialogResult.OK
    Close()
  End Sub

  ''' <summary>
  ''' Returns an empty string on success and a user-facing message otherwise, which callers test
  ''' with IsNullOrWhiteSpace; blank input is rejected before any file system call.
  ''' </summary>
  Private Function ValidatePath(path As String, createIfMissing As Boolean) As String
    If String.IsNullOrWhiteSpace(path) Then
      Return "Path cannot be empty."
    End If

    Dim normalizedPath As String = path.Trim()

    Try
      If Not Directory.Exists(normalizedPath) Then
        If Not createIfMissing Then
          Return "Path does not exist or is not reachable."
        End If

        Directory.CreateDirectory(normalizedPath)
      End If

      ' Listing subdirectories probes read access: a folder that exists but cannot be listed
      ' raises UnauthorizedAccessException here and is reported as a permission problem.
      Directory.GetDirectories(normalizedPath)
      Return String.Empty
    Catch ex As UnauthorizedAccessException
      Return "You do not have permission to access this path."
    Catch ex As Exception
      Return "Path not reachable: " & ex.Message
    End Try
  End Function

  Private Sub SetStatus(message As String, isError As Boolean)
    _statusLabel.Text = message
    ' Red marks errors and green marks everything else, including the empty message used to clear
    ' the label.
    _statusLabel.ForeColor = If(isError, Color.DarkRed, Color.DarkGreen)
  End Sub
End Class
