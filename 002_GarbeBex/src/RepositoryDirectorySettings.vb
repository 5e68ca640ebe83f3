' Keeps the shared repository directory, plus a most-recent-first list of used directories, under
' a per-user registry key, and prompts the user when no usable directory is stored.
' GetOrPromptRepositoryDirectory drives the flow: it reads the stored path and makes sure the
' folder exists. If the path is missing or cannot be created, it falls back to
' RepositoryDirectoryPromptDialog. Every non-empty path it returns is moved to the front of the
' recent list, and newly chosen paths are also saved as the stored directory. An empty return
' means the user cancelled.
Imports System.IO
Imports Microsoft.Win32

Public Class RepositoryDirectorySettings
  Private Const RegistryPath As String = "Software\Ralrirex\IBPM"
  Private Const RepositoryDirectoryValue As String = "SharedRepositoryDirectory"
  Private Const RecentDirectoriesValue As String = "SharedRepositoryRecentDirectories"
  ''' <summary>
  ''' Caps both the list read back by GetRecentDirectories and the list written by
  ''' AddRecentDirectory.
  ''' </summary>
  Private Const MaxRecentDirectories As Integer = 10

  Public Function GetOrPromptRepositoryDirectory() As String
    Dim existingPath As String = GetRepositoryDirectory()
    If Not String.IsNullOrWhiteSpace(existingPath) Then
      Try
        ' A stored path that cannot be created throws here, which sends the user to the dialog
        ' with the failure text instead of failing outright.
        EnsureDirectory(existingPath)
        AddRecentDirectory(existingPath)
        Return existingPath
      Catch ex As Exception
        Dim revisedPath As String = ShowRepositoryDirectoryDialog(existingPath, ex.Message)
        If String.IsNullOrWhiteSpace(revisedPath) Then
          Return String.Empty
        End If

        ' Not inside any handler, so a failure here propagates to the caller.
        EnsureDirectory(revisedPath)
        SaveRepositoryDirectory(revisedPath)
        AddRecentDirectory(revisedPath)
        Return revisedPath
      End Try
    End If

    ' With nothing stored, the dialog starts at the user's documents folder.
    Dim initialPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    Dim selectedPath As String = ShowRepositoryDirectoryDialog(initialPath, Nothing)
    If String.IsNullOrWhiteSpace(selectedPath) Then
      Return String.Empty
    End If

    EnsureDirectory(selectedPath)
    SaveRepositoryDirectory(selectedPath.Trim())
    AddRecentDirectory(selectedPath.Trim())
    Return selectedPath.Trim()
  End Function

  Public Function GetRepositoryDirectory() As String
    Using registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, False)
      If registryKey Is Nothing Then
        Return String.Empty
      End If

      ' A missing value reads as empty, and Convert.ToString turns whatever is stored into text
      ' before trimming.
      Return Convert.ToString(registryKey.GetValue(RepositoryDirectoryValue, String.Empty)).Trim()
    End Using
  End Function

  Public Sub SaveRepositoryDirectory(path As String)
    If String.IsNullOrWhiteSpace(path) Then
      Throw New ArgumentException("Repository directory cannot be empty.", NameOf(path))
    End If

    Using registryKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryPath)
      registryKey.SetValue(RepositoryDirectoryValue, path.Trim())
    End Using
  End Sub

  Private Function ShowRepositoryDirectoryDialog(initialPath As String, validationMessage As String) As String
    Dim recentDirectories As List(Of String) = GetRecentDirectories()
    ' Puts the starting path at the top of the offered list when it is not already present,
    ' comparing the trimmed path case-insensitively.
    If Not String.IsNullOrWhiteSpace(initialPath) AndAlso Not recentDirectories.Any(Function(p) String.Equals(p, initialPath.Trim(), StringComparison.OrdinalIgnoreCase)) Then
      recentDirectories.Insert(0, initialPath.Trim())
    End If

    Using dialog As New RepositoryDirectoryPromptDialog(initialPath, recentDirectories, validationMessage)
      If dialog.ShowDialog() <> DialogResult.OK Then
        Return String.Empty
      End If

      Return dialog.SelectedPath
    End Using
  End Function

  Private Function GetRecentDirectories() As List(Of String)
    Using registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, False)
      If registryKey Is Nothing Then
        Return New List(Of String)()
      End If

      Dim value As String = Convert.ToString(registryKey.GetValue(RecentDirectoriesValue, String.Empty))
      If String.IsNullOrWhiteSpace(value) Then
        Return New List(Of String)()
      End If

      ' The value is pipe-separated; "C:\A|c:\a| |D:\B" yields C:\A and D:\B, and at most ten
      ' entries are kept.
      Return value.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).
        Select(Function(p) p.Trim()).
        Where(Function(p) Not String.IsNullOrWhiteSpace(p)).
        Distinct(StringComparer.OrdinalIgnoreCase).
        Take(MaxRecentDirectories).
        ToList()
    End Using
  End Function

  Private Sub AddRecentDirectory(path As String)
    If String.IsNullOrWhiteSpace(path) Then
      Return
    End If

    Dim normalizedPath As String = path.Trim()
    ' Read-modify-write: the path is removed wherever it sits and reinserted first, so adding Y to
    ' [X, Y, Z] gives [Y, X, Z], and entries past ten are dropped.
    Dim existing As List(Of String) = GetRecentDirectories()
    existing.RemoveAll(Function(p) String.Equals(p, normalizedPath, StringComparison.OrdinalIgnoreCase))
    existing.Insert(0, normalizedPath)

    If existing.Count > MaxRecentDirectories Then
      existing = existing.Take(MaxRecentDirectories).ToList()
    End If

    Using registryKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryPath)
      registryKey.SetValue(RecentDirectoriesValue, String.Join("|", existing))
    End Using
  End Sub

  Private Shared Sub EnsureDirectory(path As String)
    If String.IsNullOrWhiteSpace(path) Then
      Throw New ArgumentException("Repository directory cannot be empty.", NameOf(path))
    End If

    ' CreateDirectory raises for invalid or unreachable paths, which is what lets the first check
    ' in GetOrPromptRepositoryDirectory fall back to the dialog.
    If Not Directory.Exists(path) Then
      Directory.CreateDirectory(path)
    End If
  End Sub
End Class
