' Checks the transfer dialog's selections on confirm, then returns the source project name and the
' checked tasks' unique ids through the dialog's properties and closes with OK.
Imports Microsoft.Office.Interop.MSProject
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Xml
Partial Public NotInheritable Class ProjectAppContext
    Partial Private Class TransferTaskDialog
        Inherits Form

        Private Sub OnTransferClicked(ByVal sender As Object, ByVal e As EventArgs)
            ' TryCast gives Nothing when no item is selected, which the whitespace check also
            ' rejects.
            Dim sourceProjectName = TryCast(_sourceCombo.SelectedItem, String)
            If String.IsNullOrWhiteSpace(sourceProjectName) Then
                MessageBox.Show("Select a source project.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            If _taskList.CheckedItems.Count = 0 Then
                MessageBox.Show("Select at least one task to transfer.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Dim selectedTaskIds As New List(Of Integer)()
            For Each item In _taskList.CheckedItems
                ' Entries of another type are skipped, so the id list can be shorter than the
                ' checked count.
                Dim task = TryCast(item, TransferTaskItem)
                If task Is Nothing Then
                    Continue For
                End If

                selectedTaskIds.Add(task.UniqueId)
            Next

            ' Results are stored before DialogResult is set, so the caller can read them after an
            ' OK result.
            Me.SelectedSourceProjectName = sourceProjectName
            Me.SelectedTaskUniqueIds = selectedTaskIds
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End Sub
    End Class

    Private Class TransferTaskItem
        Public Property UniqueId As Integer
        Public Property DisplayText As String

        ''' <summary>
        ''' The list shows this text for each entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class


End Class
