' Shows tasks that carry a pending finish-date change in a grid and lets the user approve or
' reject them one at a time. Grid rows are added in the same order as _tasks, so a selected row's
' index picks the matching task. After each decision, the task is removed from both lists at that
' index so they stay aligned. Approve moves the pending value into Finish and sets an override
' flag, while reject only drops the pending value. Both then send the task through the provider's
' UpdateTask.
Imports System.Windows.Forms

Public Class FinishApprovalDialog

    Private ReadOnly _tasks As List(Of ProjectTask)
    Private ReadOnly _mspProvider As ITaskProvider

    Public Sub New(tasks As List(Of ProjectTask), mspProvider As ITaskProvider)
        _tasks = tasks
        _mspProvider = mspProvider

        InitializeComponent()
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        Grid.Columns.Clear()
        Grid.Rows.Clear()

        Grid.Columns.Add("TaskName", "Task Name")
        Grid.Columns.Add("CurrentFinish", "Current Finish")
        Grid.Columns.Add("ProposedFinish", "Proposed Finish")
        ' Sorting is turned off so the row order cannot drift from the _tasks order, which the
        ' button handlers rely on when they map a row index to a list index.
        For Each column As DataGridViewColumn In Grid.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For Each task In _tasks
            Dim newFinish = task.Fields("FinishChangePendingApproval")
            Grid.Rows.Add(task.Name, task.Finish, newFinish)
        Next
    End Sub

    Private Sub BtnApprove_Click(sender As Object, e As EventArgs) Handles BtnApprove.Click
        If Grid.SelectedRows.Count = 0 Then
            MessageBox.Show("Please select a task to approve.")
            Return
        End If

        ' Only the first selected row is acted on, even if several rows are selected.
        Dim index = Grid.SelectedRows(0).Index
        Dim task = _tasks(index)

        Dim newFinish = task.Fields("FinishChangePendingApproval")

        ' Set override approval
        task.Fields("FinishOverrideApproved") = True
        task.Fields.Remove("FinishChangePendingApproval")
        ' The pending value is read before its key is removed, then converted with CDate into the
        ' new Finish date.
        task.Finish = CDate(newFinish)

        ' Save back to MSP
        _mspProvider.UpdateTask(Nothing, task)

        MessageBox.Show($"Approved finish date change for: {task.Name}")
        ' The list and the grid are both shrunk at the same index, so later selections still map
        ' each row to the right task.
        _tasks.RemoveAt(index)
        Grid.Rows.RemoveAt(index)
    End Sub

    Private Sub BtnReject_Click(sender As Object, e As EventArgs) Handles BtnReject.Click
        If Grid.SelectedRows.Count = 0 Then
            MessageBox.Show("Please select a task to reject.")
            Return
        End If

        Dim index = Grid.SelectedRows(0).Index
        Dim task = _tasks(index)

        task.Fields.Remove("FinishChangePendingApproval")
        _mspProvider.UpdateTask(Nothing, task)

        MessageBox.Show($"Rejected finish date change for: {task.Name}")
        _tasks.RemoveAt(index)
        Grid.Rows.RemoveAt(index)
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub
End Class
