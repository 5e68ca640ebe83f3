Public Class AddItem
    Private userPreferredLocation As Point? = Nothing
    Private ReadOnly componentCatalogService As New ComponentCatalogService()
    Private ReadOnly hideObsoleteByDefault As Boolean = True
    Private componentRows As List(Of ComponentCatalogSummary) = New List(Of ComponentCatalogSummary)()

    ''' <summary>
    ''' Fires on every move, including the Location set in Load, so the settings are saved each
    ''' time the window is in its normal state.
    ''' </summary>
    Private Sub AddItem_Move(sender As Object, e As EventArgs) Handles Me.Move
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.AddItemFormLocationX = Me.Location.X
            My.Settings.AddItemFormLocationY = Me.Location.Y
            My.Settings.Save()
        End If
    End Sub
    Private Sub CancelCmd_Click(sender As Object, e As EventArgs) Handles CancelCmd.Click
        Globals.ThisAddIn.DontAsk = False
        ' Resetting MYID means a cancelled dialog leaves no component selected.
        MYID = 0
        Me.Close()
    End Sub

    Private Sub ComponentIDCMB_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComponentIDCMB.SelectedIndexChanged
        If Globals.ThisAddIn.Gdebug Then AppendLog("Comp ID change")

        If ComponentIDCMB.SelectedIndex >= 0 Then
            ' The data source is the DataTable built in PopulateComponentList, so each item is a
            ' DataRowView with ID and Name columns.
            Dim SelectedItem As DataRowView = DirectCast(ComponentIDCMB.SelectedItem, DataRowView)
            MYID = CInt(SelectedItem("ID"))
            If Globals.ThisAddIn.Gdebug Then AppendLog("MyID: " & MYID)
            NumericUpDown1.Focus() ' Move focus to NumericUpDown1 after selecting a component
        Else
            MYID = 0
            If Globals.ThisAddIn.Gdebug Then AppendLog("MyID is 0. No Component selected")
            ' Leaving here skips the type and description lookups when no component is selected.
            Exit Sub ' Not found, exit the sub.
        End If
        ' "HW" is checked before "SW", so a type containing both counts as Hardware. Any other
        ' type, including empty, becomes Documentation.
        Dim TASK_TYPE As String = GetTaskType(MYID)
        'What type of task is this: Hardware, Software or Documentation.
        If TASK_TYPE.Contains("HW") Then
            HardwareOption.Checked = True
        ElseIf TASK_TYPE.Contains("SW") Then
            SoftwareOption.Checked = True
        Else
            DocOptionbtn.Checked = True
        End If
        TxtDesc.Text = GetCompDesc(MYID)
    End Sub
    Private Sub CreateCmd_Click(sender As Object, e As EventArgs) Handles CreateCmd.Click
        If Me.ComponentIDCMB.SelectedIndex < 0 Then
            MessageBox.Show(" Please Select a Component")
            If Globals.ThisAddIn.Gdebug Then AppendLog("Index: " & Me.ComponentIDCMB.SelectedIndex & " No Component selected")
        Else
            'Save the user input
            MY_QTY = Convert.ToInt32(NumericUpDown1.Value) ' Convert the decimal value to Integer.
            If MY_QTY < 1 Then
                MessageBox.Show(" Please enter a quantity of at least 1")
                Exit Sub
            End If
            Dim selectedItem As DataRowView = DirectCast(Me.ComponentIDCMB.SelectedItem, DataRowView)
            MY_COMP_NAME = selectedItem("Name").ToString()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub NumericUpDown1_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown1.ValueChanged
        'Each window that updates the qty is a single add on window that is closed after the button is clicked. 
        MY_QTY = Convert.ToInt32(NumericUpDown1.Value) ' Convert the decimal value to Integer.
    End Sub

    ''' <summary>
    ''' Shown fires each time the dialog is opened, not when it regains focus, so the selection,
    ''' quantity and description are reset only on opening.
    ''' </summary>
    Private Sub AddItem_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Reset form controls to their default values
        Me.ComponentIDCMB.SelectedIndex = -1 ' Set to -1 to deselect any selected item
        Me.NumericUpDown1.Value = 1.0
        Me.TxtDesc.Text = ""
    End Sub

    Private Sub CmbInstType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbInstType.SelectedIndexChanged
        If Globals.ThisAddIn.Gdebug Then AppendLog("Instrument Type Change ")
        ' Populate the component list based on the selected instrument type.
        PopulateComponentList(Me.CmbInstType.Text)
    End Sub

    Private Sub AddItem_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.NumericUpDown1.Value = 1.0
        Me.ComponentIDCMB.SelectedIndex = -1 ' Set to -1 to deselect any selected item
        Me.ComponentIDCMB.Text = ""
        Me.CmbInstType.SelectedIndex = -1 ' Set to -1 to deselect any selected item
        Me.CmbInstType.Text = ""
        Me.TxtDesc.Text = ""
        If Globals.ThisAddIn.Gdebug Then AppendLog("Initialize Add item form ")
        'Drop-down list are cleared and rebuilt each time. 
        componentRows = componentCatalogService.GetComponentSummaries(Not hideObsoleteByDefault)
        PopulateInstrumentTypeList()
        ' An empty filter lists all named components before any group is chosen.
        PopulateComponentList(String.Empty)
        'Display the last CLIN 
        If MYINDEX < 10 Then
            ' The zero padding depends on MYINDEX, not on LastCLIN. Below 10 adds "00", below 100
            ' adds "0". For example, MYINDEX 7 with LastCLIN 7 shows "007".
            Me.TxtIndexNum.Text = "00" & My.Settings.LastCLIN
        ElseIf MYINDEX < 100 Then
            Me.TxtIndexNum.Text = "0" & My.Settings.LastCLIN
        Else
            Me.TxtIndexNum.Text = My.Settings.LastCLIN
        End If

        Me.CmbInstType.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        Me.CmbInstType.AutoCompleteSource = AutoCompleteSource.ListItems

        ' Restores the saved position only when both X and Y are nonzero. A window saved at X=0 or
        ' Y=0 is centered on its parent instead.
        If (My.Settings.AddItemFormLocationX <> 0 AndAlso My.Settings.AddItemFormLocationY <> 0) Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.AddItemFormLocationX, My.Settings.AddItemFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If
    End Sub

    Private Sub PopulateInstrumentTypeList()
        Me.CmbInstType.Items.Clear()
        For Each category As String In componentCatalogService.GetDistinctInstrumentTypes(Not hideObsoleteByDefault)
            Me.CmbInstType.Items.Add(category)
        Next
    End Sub

    Private Sub PopulateComponentList(instType As String)
        Me.TxtDesc.Text = ""

        Dim filteredTable As New DataTable()
        filteredTable.Columns.Add("ID", GetType(Integer))
        filteredTable.Columns.Add("Name", GetType(String))

        For Each row As ComponentCatalogSummary In componentRows
            ' Rows without a name are skipped so the list has no blank entries.
            If String.IsNullOrWhiteSpace(row.Name) Then
                Continue For
            End If

            ' An empty or blank group shows every component. Otherwise the group must match,
            ' ignoring case.
            If Not String.IsNullOrWhiteSpace(instType) AndAlso
               Not String.Equals(row.InstrumentType, instType, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            filteredTable.Rows.Add(row.ID, row.Name)
        Next

        Me.ComponentIDCMB.DataSource = filteredTable
        Me.ComponentIDCMB.DisplayMember = "Name"
        Me.ComponentIDCMB.ValueMember = "ID"
        ' Clearing the selection runs the change handler, which sets MYID to 0 until the user
        ' picks an item.
        Me.ComponentIDCMB.SelectedIndex = -1
    End Sub

    Private Sub TxtDesc_TextChanged(sender As Object, e As EventArgs) Handles TxtDesc.TextChanged

    End Sub
End Class
