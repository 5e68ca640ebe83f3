' Shows WinForms dialogs for creating a connection profile, picking one from a list and choosing a
' mode for an unmapped project. Backing out gives Nothing or Cancel. The always-prompt preference
' is read from the injected settings to set up the selection dialog, and it is written back only
' when that dialog is confirmed.
Namespace Core.Connections
Public Class WinFormsConnectionProfileStartupUi
    Implements IConnectionProfileStartupUi

    Private ReadOnly _settings As IProfileStartupSettings
    Private ReadOnly _workingFolder As String

    Public Sub New(settings As IProfileStartupSettings, workingFolder As String)
        _settings = settings
        _workingFolder = workingFolder
    End Sub

    Public Function CreateProfile() As ConnectionProfile Implements IConnectionProfileStartupUi.CreateProfile
        ' The edit dialog starts from a blank profile; any result other than OK gives Nothing.
        Using dlg As New ConnectionProfileEditDialog(_workingFolder, New ConnectionProfile())
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return dlg.EditedProfile
            End If
        End Using
        Return Nothing
    End Function

    Public Function SelectProfile(profiles As IReadOnlyList(Of ConnectionProfile), suggestedProfileId As String) As ConnectionProfile Implements IConnectionProfileStartupUi.SelectProfile
        Using dlg As New ConnectionProfileSelectionDialog(profiles, suggestedProfileId, _settings.AlwaysPromptForProfile, _workingFolder)
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The checkbox state is saved only on OK, so cancelling keeps the earlier
                ' preference.
                _settings.AlwaysPromptForProfile = dlg.AlwaysPromptForProfile
                Return dlg.SelectedProfile
            End If
        End Using
        Return Nothing
    End Function

    Public Function ChooseModeForUnmappedProject(modeHint As String) As ProjectModeStartupChoice Implements IConnectionProfileStartupUi.ChooseModeForUnmappedProject
        Dim suffix = String.Empty
        If Not String.IsNullOrWhiteSpace(modeHint) Then
            ' A blank hint adds no prefix; otherwise the trimmed hint comes first, followed by an
            ' empty line.
            suffix = "Existing project marker detected: " & modeHint.Trim() & vbCrLf & vbCrLf
        End If

        Dim result = Windows.Forms.MessageBox.Show(
            suffix & "This project is not mapped to a connection profile yet." & vbCrLf &
            "Choose Yes for Project Online Migration mode, No for Standard Provider mode.",
            "Project Mode Selection",
            Windows.Forms.MessageBoxButtons.YesNoCancel,
            Windows.Forms.MessageBoxIcon.Question)

        ' Yes means migration and No means standard; Cancel, or closing the box, gives Cancel.
        Select Case result
            Case Windows.Forms.DialogResult.Yes
                Return ProjectModeStartupChoice.ProjectOnlineMigration
            Case Windows.Forms.DialogResult.No
                Return ProjectModeStartupChoice.StandardProvider
            Case Else
                Return ProjectModeStartupChoice.Cancel
        End Select
    End Function
End Class
End Namespace
