''' <summary>
''' Lets the user pick a component and quantity from an Excel worksheet read through ADODB with the
''' ACE OLE DB provider, optionally narrowing the component list by instrument type. Load fills both
''' dropdowns, restores the saved window position and shows the last CLIN, while Shown clears the
''' selections each time the form opens. Choosing a component sets the shared MYID and fills the
''' task-type option and description from GetTaskType and GetCompDesc. Create checks the choice,
''' stores MY_QTY and MY_COMP_NAME and closes with DialogResult OK, while Cancel resets MYID to 0
''' and clears DontAsk.
''' </summary>
Public Class AddItem

    Private userPreferredLocation As Point? = Nothing

    Private Sub AddItem_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Only a Normal-state position is stored, so minimizing or maximizing never overwrites it;
        ' Load reuses it only when both coordinates are nonzero.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.AddItemFormLocationX = Me.Location.X
        My.Settings.AddItemFormLocationY = Me.Location.Y
        My.Settings.Save()
    End Sub

    Private Sub CancelCmd_Click(sender As Object, e As EventArgs) Handles CancelCmd.Click
        Globals.ThisAddIn.DontAsk = False
        ' Callers that read MYID after the form closes see 0, meaning no component, and
        ' DialogResult is not OK.
        MYID = 0
        Me.Close()
    End Sub

    Private Sub CmbComponentID_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbComponentID.SelectedIndexChanged
        Dim myTask As String
        Dim hint As String
        If Globals.ThisAddIn.Gdebug Then AppendLog("Comp ID change")
        ' Items have the form "ID, Name", so the number before the first comma becomes MYID; for
        ' example "12, Cable" gives 12.
        If CmbComponentID.SelectedIndex >= 0 Then
            hint = CmbComponentID.SelectedItem.ToString
            Dim Parts() As String = hint.Split(CChar(","))
            MYID = CInt(Parts(0).Trim)
            If Globals.ThisAddIn.Gdebug Then AppendLog("MyID: " & MYID)
        Else
            ' Index -1 comes from Shown's reset or an empty list; the option buttons and
            ' description keep their old values.
            MYID = 0
            If Globals.ThisAddIn.Gdebug Then AppendLog("MyID is 0. No Component selected")
            Exit Sub
        End If

        ' "HW" is tested first, so a type containing both "HW" and "SW" selects hardware; any
        ' other type falls to the documentation option.
        myTask = GetTaskType(MYID)
        If (myTask.Contains("HW")) Then
            HardwareOption.Checked = True
        ElseIf (myTask.Contains("SW")) Then
            SoftwareOption.Checked = True
        Else
            DocOptionbtn.Checked = True
        End If

        TxtDesc.Text = GetCompDesc(MYID)

    End Sub

    Private Sub CreateCmd_Click(sender As Object, e As EventArgs) Handles CreateCmd.Click
        If CmbComponentID.SelectedIndex < 0 Then
            MessageBox.Show(" Please Select a Component")
            If Globals.ThisAddIn.Gdebug Then AppendLog("Index: " & CmbComponentID.SelectedIndex & " No Component selected")
            Exit Sub
        End If

        ' The designer keeps NumericUpDown's default range of 0 to 100, so a quantity of 0 is
        ' refused below.
        MY_QTY = CType(Me.NumericUpDown1.Value, Integer)
        If MY_QTY < 1 Then
            MessageBox.Show(" Please enter a quantity of at least 1")
            Exit Sub
        End If

        ' The text is split into at most two parts, so only the first comma separates the ID from
        ' the name.
        Dim hint As String = CmbComponentID.Text
        Dim value() As String = hint.Split(New Char() {","c}, 2)
        If value.Length > 1 Then
            ' All the text after the first comma is kept. For example, "12, Cable,
            ' red" gives "Cable, red".
            MY_COMP_NAME = value(1).Trim
        Else
            MY_COMP_NAME = String.Empty
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub NumericUpDown1_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown1.ValueChanged
        ' Keeps MY_QTY in step with the spinner; Create reads the value again before checking it.
        MY_QTY = CType(Me.NumericUpDown1.Value, Integer)
    End Sub

    ''' <summary>
    ''' Shown fires each time the form is opened, not when it regains focus. Selections,
    ''' description and quantity are reset to defaults then.
    ''' </summary>
    Private Sub AddItem_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Resetting a chosen instrument type raises CmbInstType_SelectedIndexChanged with empty
        ' text, which reloads the unfiltered component list.
        CmbComponentID.SelectedIndex = -1
        CmbInstType.SelectedIndex = -1
        NumericUpDown1.Value = 1
        TxtDesc.Text = ""
    End Sub

    Private Sub CmbInstType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbInstType.SelectedIndexChanged
        If Globals.ThisAddIn.Gdebug Then
            AppendLog("Instrument Type Change ")
        End If

        Dim InstrumentType As String = CmbInstType.Text
        On Error GoTo FoundError
        Dim cnnGetData = New ADODB.Connection
        Dim rstGetData = New ADODB.Recordset
        cnnGetData.Open("Provider=Microsoft.ACE.OLEDB.12.0;" & myDataSource)

        Dim strSource As String
        ' An empty type lists every component, as Load does.
        If Len(InstrumentType) = 0 Then
            strSource = "SELECT * FROM [Sheet1$] ORDER BY Component_Name"
        Else
            ' Single quotes are doubled so a type such as "O'Ring" stays inside the SQL string
            ' literal.
            strSource = "SELECT * FROM [Sheet1$] WHERE Instrument_Type ='" & Replace(InstrumentType, "'", "''") & "' ORDER BY Component_Name"
        End If

        rstGetData.Open(strSource, cnnGetData, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim iCount As Integer
        ' The list is cleared only when rows came back, so a type with no matches leaves the
        ' previous list showing.
        If Not rstGetData.EOF Then
            CmbComponentID.Items.Clear()
            TxtDesc.Text = ""
        End If

        Do Until rstGetData.EOF
            ' Unlike Load, only null names are skipped here; empty-string names are still added.
            If Not IsDBNull(rstGetData.Fields("Component_Name").Value) Then
                CmbComponentID.Items.Add(rstGetData.Fields("ID").Value & ", " & rstGetData.Fields("Component_Name").Value)
                iCount = iCount + 1
            End If
            rstGetData.MoveNext()
        Loop
        Sleep(100)
        rstGetData.Close()
        cnnGetData.Close()
        rstGetData = Nothing
        cnnGetData = Nothing

' A successful run falls through to this label with Err.Number 0, so the block below does nothing.
FoundError:
        ' For this error number the missing-file message appears, followed by the general error
        ' message, because both checks match.
        If Err.Number = -2147217865 Then
            MessageBox.Show("Missing the Component List.xlsx file in C:\Project Files" & vbCr & "Component List must be in worksheet named Sheet1")
        End If
        If Err.Number <> 0 Then
            MessageBox.Show("Instrument Type Change Error" & Err.Number & " :" & Err.Description)
            Err.Clear()
            If rstGetData.State <> 0 Then
                rstGetData.Close()
            End If
            If cnnGetData.State <> 0 Then
                cnnGetData.Close()
            End If
        End If
    End Sub

    Private Sub AddItem_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strSource As String
        Dim iCount As Integer
        NumericUpDown1.Value = 1
        If Globals.ThisAddIn.Gdebug Then
            AppendLog("Initialize Add item form ")
        End If

        On Error GoTo FoundError

        Dim cnnGetData = New ADODB.Connection
        Dim rstGetData = New ADODB.Recordset
        ' One connection serves both queries and is closed only after the instrument types are
        ' read.
        cnnGetData.Open("Provider=Microsoft.ACE.OLEDB.12.0;" & myDataSource)

        'Populate Component Item dropdown on initialization
        strSource = "SELECT * FROM [Sheet1$] ORDER BY Component_Name"
        rstGetData.Open(strSource, cnnGetData, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Do Until rstGetData.EOF
            ' Rows are skipped when the name is null or empty, so the "ID, Name" format used by
            ' the selection handler always has a name.
            If Not IsDBNull(rstGetData.Fields("Component_Name").Value) AndAlso (rstGetData.Fields("Component_Name").Value) <> "" Then
                CmbComponentID.Items.Add(rstGetData.Fields("ID").Value & ", " & rstGetData.Fields("Component_Name").Value)
                iCount = iCount + 1
            End If
            rstGetData.MoveNext()
        Loop

        Sleep(100)
        rstGetData.Close()
        rstGetData = Nothing

        'Populate Instrument types dropdown during initialize
        Dim rstGetTypes As ADODB.Recordset = New ADODB.Recordset

        ' DISTINCT lists each instrument type once, in sorted order.
        strSource = "SELECT DISTINCT Instrument_Type FROM [Sheet1$] ORDER BY Instrument_Type"
        rstGetTypes.Open(strSource, cnnGetData, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Do Until rstGetTypes.EOF
            If Not IsDBNull(rstGetTypes.Fields("Instrument_Type").Value) AndAlso (rstGetTypes.Fields("Instrument_Type").Value) <> "" Then
                CmbInstType.Items.Add(rstGetTypes.Fields("Instrument_Type").Value)
            End If
            rstGetTypes.MoveNext()
        Loop
        rstGetTypes.Close()
        rstGetTypes = Nothing
        cnnGetData.Close()
        cnnGetData = Nothing

        'Update the form with the last CLIN number
        If (MYINDEX < 10) Then
            TxtIndexNum.Text = "00" & My.Settings.LastCLIN
        Else
            If (MYINDEX < 100) Then
                TxtIndexNum.Text = "0" & My.Settings.LastCLIN
            Else
                TxtIndexNum.Text = My.Settings.LastCLIN
            End If
        End If

        ' Change Auto Complete options
        CmbInstType.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        CmbInstType.AutoCompleteSource = AutoCompleteSource.ListItems

        ' A zero in either coordinate counts as never saved, so the form then centers on its
        ' parent.
        If My.Settings.AddItemFormLocationX <> 0 AndAlso My.Settings.AddItemFormLocationY <> 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.AddItemFormLocationX, My.Settings.AddItemFormLocationY)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

' As in the type handler, normal completion reaches this label with no error set.
FoundError:
        If Err.Number = -2147217865 Then
            MessageBox.Show("Missing the Component List.xlsx file in C:\Project Files" & vbCr & "Component List must be in worksheet named Sheet1")
        End If
        If Err.Number <> 0 Then
            If Globals.ThisAddIn.Gdebug Then
                AppendLog("Initialize form Error" & Err.Number & " :" & Err.Description)
            End If

            MessageBox.Show("Initialize Error" & Err.Number & " :" & Err.Description)
            Err.Clear()
            ' rstGetData is already Nothing once the component query has finished, so it is
            ' checked before its State is read.
            If rstGetData IsNot Nothing AndAlso rstGetData.State <> 0 Then
                rstGetData.Close()
            End If
            If cnnGetData.State <> 0 Then
                cnnGetData.Close()
            End If
        End If
    End Sub

End Class
