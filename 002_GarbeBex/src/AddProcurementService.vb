' Imports a material list from an Excel workbook into the active Microsoft Project plan as a
' "Project Procurement" section. AddProcurement removes any earlier section and asks for a
' workbook. It maps the workbook's header row to the required columns through
' ResolveProcurementColumns, GetHeaderColumns, ResolveColumn and ColumnLetterToIndex. It then adds
' one task per row costing more than 100 and rolls the cheaper rows into one "C item Summary"
' task. Every exit, whether normal, early or on error, passes through one cleanup label that
' restores a trailing Deliverables task, quits Excel and clears the undo list.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject


Public NotInheritable Class AddProcurementService

    Private Const MSG_NO_TASKS As String = "There are no tasks in the current project. Try again after the project has one or more tasks."
    ''' <summary>
    ''' Shared Excel instance created in AddProcurement and quit and set to Nothing at its cleanup
    ''' label, so it lives only for one run.
    ''' </summary>
    Private Shared oExcelApplication As Microsoft.Office.Interop.Excel.Application
    Private Shared ReadOnly oExcelWorkbook As Excel.Workbook
    Private Shared ExcelPath As String
    ''' <summary>
    ''' Returns False on every path because the result is never assigned; callers learn the outcome
    ''' only from the message boxes.
    ''' </summary>
    Public Shared Function AddProcurement() As Boolean
        ExcelPath = ""

        ' Context setup runs before On Error is set, so a failure here goes to the caller instead
        ' of the handler.
        Dim ctx As ProjectAppContext = ProjectAppContext.Instance
        ctx.InitializeProject()

        Dim proj As Project = ctx.Project
        Dim app As Microsoft.Office.Interop.MSProject.Application = ctx.App
        Dim tsk As Task
        Dim Isdlvrb As Boolean
        Dim j As Integer
        'Get Project
        On Error GoTo Error_Handler

        If proj.Tasks.Count = 0 Then
            MessageBox.Show(MSG_NO_TASKS)
            GoTo error_handler_exit
        End If

        ' Only the first task named "Project Procurement" is deleted, along with whatever
        ' EditDelete removes with the selected row, so a rerun replaces the earlier import.
        For Each tsk In proj.Tasks
            If Not tsk Is Nothing Then
                If tsk.Name = "Project Procurement" Then
                    proj.Application.EditGoTo(tsk.ID)
                    proj.Application.EditDelete()
                    Exit For
                End If
            End If
        Next

        ' A trailing "Deliverables" task is removed here and re-added after the procurement tasks,
        ' or when the run stops early (cancel, missing column, error). It is re-added after the
        ' indent loop because that loop indents every task after the
        ' section header. Only its name, outline level and scheduling mode are restored.
        If proj.Tasks.Count > 0 Then
            If Not proj.Tasks.Item(proj.Tasks.Count) Is Nothing Then
                If proj.Tasks.Item(proj.Tasks.Count).Name = "Deliverables" Then
                    Isdlvrb = True
                    proj.Tasks.Item(proj.Tasks.Count).Delete()
                End If
            End If
        End If
        'Create Summary Task
        Dim MinDt As Date = CDate(proj.ProjectStart)
        ' Both bounds start at the project start, so the C item span always includes it; with a
        ' start of 1 Mar and cheap rows expected 20 Feb and required 10 Mar, the span becomes 20
        ' Feb to 10 Mar.
        Dim Maxdt As Date = CDate(proj.ProjectStart)

        'Select Oracle Material File
        Dim Workpath As Object
        Dim objWorksheet As Excel.Worksheet
        Dim rngLoaded As Excel.Range
        Dim ColSO As Integer, ColPN As Integer, ColEDate As Integer, ColRDate As Integer, ColDesc As Integer, ColUCost As Integer, ColQTY As Integer, ColECost As Integer
        Dim SOTask As Task
        Dim Cost As Long
        Dim SOTaskID As Integer

        oExcelApplication = CreateObject("Excel.Application")
        oExcelApplication.Visible = True
        ' GetOpenFilename returns the Boolean False on cancel and the chosen path as a string
        ' otherwise, hence the type test before the comparison.
        Workpath = oExcelApplication.GetOpenFilename("*.xl*,*.xl*", Title:="Select Oracle Material File")
        If TypeOf Workpath Is Boolean Then
            If Workpath = False Then
                GoTo error_handler_exit
            End If
        End If

        ExcelPath = Workpath
        If Dir(ExcelPath) = "" Then
            MessageBox.Show("File Not Found, Macro Ended")
            GoTo error_handler_exit
        End If

        oExcelApplication.Visible = False
        oExcelApplication.Workbooks.Open(ExcelPath)

        ' Only the sheet named "Sheet1" of the first open workbook is read, and row 1 of that
        ' sheet is taken as the header row.
        objWorksheet = oExcelApplication.Workbooks.Item(1).Worksheets("Sheet1")
        If Not ResolveProcurementColumns(objWorksheet, ColSO, ColPN, ColEDate, ColRDate, ColDesc,
            ColUCost, ColQTY, ColECost) Then
            GoTo error_handler_exit
        End If

        ' The new header's ID is kept so that the indent loop below can find every task added
        ' after it.
        SOTask = proj.Tasks.Add("Project Procurement", proj.Tasks.Count + 1)
        SOTask.Manual = False
        SOTaskID = SOTask.ID

        app.EditGoTo(SOTask.ID)
        ' Outdents until the header is top level, since appending after an indented task can give
        ' it a deeper outline level.
        Do While Not SOTask.OutlineLevel = 1
            app.OutlineOutdent(1)
        Loop

        ' Data rows run from row 2 down until column A is empty; all column numbers are 1-based,
        ' hence the "- 1" in each Offset.
        rngLoaded = objWorksheet.Range("A2")
        'Create Summary Task for all the SO and Add first level Tasks
        Do Until rngLoaded.Value Is Nothing
            ' Rows costing more than 100 each get their own task, named by the part number text
            ' and dated from expected to required date.
            If rngLoaded.Offset(0, ColECost - 1).Value() > 100 Then
                tsk = proj.Tasks.Add(rngLoaded.Offset(0, ColPN - 1).Text, proj.Tasks.Count + 1)
                tsk.Manual = False
                tsk.Start = rngLoaded.Offset(0, ColEDate - 1).Value
                tsk.Finish = rngLoaded.Offset(0, ColRDate - 1).Value
                tsk.Cost = rngLoaded.Offset(0, ColECost - 1).Value
            Else
                ' Cheaper rows add only to the running cost and widen the date span; Cost is a
                ' Long, so each sum is rounded to a whole number.
                Cost = Cost + rngLoaded.Offset(0, ColECost - 1).Value
                If rngLoaded.Offset(0, ColEDate - 1).Value <= MinDt Then
                    MinDt = CDate(rngLoaded.Offset(0, ColEDate - 1).Value)
                End If
                If rngLoaded.Offset(0, ColRDate - 1).Value > Maxdt Then
                    Maxdt = CDate(rngLoaded.Offset(0, ColRDate - 1).Value)
                End If
            End If
            rngLoaded = rngLoaded.Offset(1, 0)
        Loop
        ' The summary is added last, so it also falls inside the indent range below.
        SOTask = proj.Tasks.Add("C item Summary", proj.Tasks.Count + 1)
        SOTask.Start = MinDt
        SOTask.Finish = Maxdt
        SOTask.Cost = Cost
        ' Indents every task after the header by one level and marks it 100% complete; with header
        ' ID 10 and 14 tasks, tasks 11 to 14 are changed and the loop exits at j = 5.
        For j = 1 To proj.Tasks.Count
            If SOTaskID + j <= proj.Tasks.Count Then
                proj.Application.EditGoTo(SOTaskID + j)
                proj.Application.OutlineIndent(1)
                proj.Tasks.Item(SOTaskID + j).PercentComplete = 100
            Else
                Exit For
            End If
        Next
' Reached on success, on every early exit and from the error handler, so this cleanup runs once
' per call.
error_handler_exit:
        If Isdlvrb Then
            Dim dlvrb As Task
            dlvrb = proj.Tasks.Add("Deliverables", proj.Tasks.Count + 1)
            dlvrb.OutlineLevel = 1
            dlvrb.Manual = False
        End If
        If oExcelApplication IsNot Nothing Then
            oExcelApplication.Quit()
            oExcelApplication = Nothing
        End If
        proj.Activate()
        ' Clears the undo list, so none of the import's edits can be undone from Project.
        proj.Application.UndoClear()

        Exit Function
Error_Handler:
        ' Logs to the dev log only when Gdebug is on, but always shows the message, then jumps to
        ' the shared cleanup.
        If Err.Number <> 0 Then
            If Globals.ThisAddIn.Gdebug = True Then
                Add_dev_item.AppendLog("Add procurement Error" & Err.Number & " :" & Err.Description)
            End If

            MessageBox.Show("Add procurement Error" & Err.Number & " :" & Err.Description)
            GoTo error_handler_exit
        Else
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' All eight columns are resolved, possibly prompting for each one, before any check runs; the
    ''' first required column still at 0 stops the run with its own message. Qty is resolved but not
    ''' required.
    ''' </summary>
    Private Shared Function ResolveProcurementColumns(worksheet As Excel.Worksheet,
                                                      ByRef colSO As Integer,
                                                      ByRef colPN As Integer,
                                                      ByRef colEDate As Integer,
                                                      ByRef colRDate As Integer,
                                                      ByRef colDesc As Integer,
                                                      ByRef colUCost As Integer,
                                                      ByRef colQTY As Integer,
                                                      ByRef colECost As Integer) As Boolean
        Dim headers As Dictionary(Of String, Integer) = GetHeaderColumns(worksheet)

        colSO = ResolveColumn(headers, "Sales Order", {"Sales Order", "SO", "Order Number", "SalesOrder", "Sales_Order"})
        colPN = ResolveColumn(headers, "Part Number", {"Part Number", "PartNumber", "Part #", "Part", "Item Number", "Item"})
        colEDate = ResolveColumn(headers, "Expected Date", {"Expected Date", "Expected", "ETA", "Need By", "Need Date", "Planned Date"})
        colRDate = ResolveColumn(headers, "Required Date", {"Required Date", "Recieved Date", "Received Date", "Date Received", "Receipt Date"})
        colDesc = ResolveColumn(headers, "Description", {"Description", "Item Description", "Part Description", "Desc"})
        colUCost = ResolveColumn(headers, "Unit Cost", {"Unit Cost", "Unit Price", "Price", "Cost"})
        colQTY = ResolveColumn(headers, "Qty", {"Qty", "QTY", "Quantity", "Ordered Qty", "Order Qty"})
        colECost = ResolveColumn(headers, "Extended Cost", {"Extended Cost", "Ext Cost", "Total Cost", "Amount", "Line Total"})

        If colSO = 0 Then
            MessageBox.Show("Sales order Field Not Found, Macro Ended")
            Return False
        End If

        If colPN = 0 Then
            MessageBox.Show("Part Number Field Not Found, Macro Ended")
            Return False
        End If

        If colEDate = 0 Then
            MessageBox.Show("Expected Date Field Not Found, Macro Ended")
            Return False
        End If

        If colRDate = 0 Then
            MessageBox.Show("Required Date Field Not Found, Macro Ended")
            Return False
        End If

        If colDesc = 0 Then
            MessageBox.Show("Description Field Not Found, Macro Ended")
            Return False
        End If

        If colECost = 0 Then
            MessageBox.Show("Extended Cost Field Not Found, Macro Ended")
            Return False
        End If

        If colUCost = 0 Then
            MessageBox.Show("Unit Cost Field Not Found, Macro Ended")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Scans row 1 from A to the right and stops at the first cell whose Value is Nothing. Each
    ''' trimmed header maps to its 1-based column; matching ignores case and the first of any
    ''' duplicates wins.
    ''' </summary>
    Private Shared Function GetHeaderColumns(worksheet As Excel.Worksheet) As Dictionary(Of String, Integer)
        Dim headers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim rngHeader As Excel.Range = worksheet.Range("A1")

        Do Until rngHeader.Value Is Nothing
            Dim headerText As String = CStr(rngHeader.Text).Trim()
            ' Cells that show only blanks are skipped but don't end the scan.
            If headerText <> "" AndAlso Not headers.ContainsKey(headerText) Then
                headers.Add(headerText, rngHeader.Column)
            End If
            rngHeader = rngHeader.Offset(0, 1)
        Loop

        Return headers
    End Function

    ''' <summary>
    ''' Tries the aliases in order and returns the first match, so "Qty" and "QTY" resolve alike in
    ''' the case-insensitive dictionary. If none matches, the user is prompted, with the first alias
    ''' as the default.
    ''' </summary>
    Private Shared Function ResolveColumn(headers As Dictionary(Of String, Integer),
                                          label As String,
                                          aliases As String()) As Integer
        For Each alias_ As String In aliases
            If headers.ContainsKey(alias_) Then
                Return headers(alias_)
            End If
        Next

        Dim defaultMapValue As String = aliases(0)
        Dim mapValue As String = InputBox(
            "Column not found for '" & label & "'." & vbCrLf &
            "Enter header text, column letter (A, B...), or column number.",
            "Map ERP Column",
            defaultMapValue)

        ' Cancel or an empty entry compares equal to Nothing for a VB string, so the column counts
        ' as not found.
        If mapValue = Nothing Then
            Return 0
        End If

        mapValue = mapValue.Trim()
        ' A header name is tried before a number or letters, so typing "Item" picks that header
        ' rather than the letter column ITEM.
        If headers.ContainsKey(mapValue) Then
            Return headers(mapValue)
        End If

        Dim parsedNumber As Integer
        ' A positive number is taken as a column as it stands, even past the last header.
        If Integer.TryParse(mapValue, parsedNumber) AndAlso parsedNumber > 0 Then
            Return parsedNumber
        End If

        Dim columnFromLetter As Integer = ColumnLetterToIndex(mapValue)
        If columnFromLetter > 0 Then
            Return columnFromLetter
        End If

        MessageBox.Show("Column mapping value '" & mapValue & "' was not recognized for " & label & ".")
        Return 0
    End Function

    ''' <summary>
    ''' Reads letters as a base-26 number with A = 1 and no zero digit, so "AB" = 1 × 26 + 2 = 28;
    ''' any character outside A to Z after upper-casing gives 0.
    ''' </summary>
    Private Shared Function ColumnLetterToIndex(columnRef As String) As Integer
        If String.IsNullOrWhiteSpace(columnRef) Then
            Return 0
        End If

        Dim normalized As String = columnRef.Trim().ToUpperInvariant()
        Dim index As Integer = 0
        For Each ch As Char In normalized
            If ch < "A"c OrElse ch > "Z"c Then
                Return 0
            End If
            index = index * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next

        Return index
    End Function

End Class
