' Rebuilds a "Project Procurement" group in the active Project plan from an Excel material file
' the user picks. Any existing task with that name is deleted first. Excel is started, the needed
' columns are found by header text in row 1 of Sheet1, and rows from row 2 down are read. Rows
' costing over 100 become their own tasks. The rest are pooled into one "C item Summary" task, and
' every added task is then indented under the procurement task and set to 100% complete. All
' exits, errors included, pass through Theend, which quits Excel and clears Project's undo list.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports MSProject = Microsoft.Office.Interop.MSProject

Module Add_Procurement
    Private Const MSG_NO_TASKS As String = "There are no tasks in the current project. Try again after the project has one or more tasks."

    Private oExcelApplication As Excel.Application
    Private ReadOnly oExcelWorkbook As Excel.Workbook
    Private ExcelPath As String
    Public Function add_procurement() As Boolean
        On Error GoTo ErrHandler
        ''gettasks excel
        Dim currentRange As Excel.Range
        Dim salesOrderCol As Integer
        Dim partNumberCol As Integer
        Dim expectedDateCol As Integer
        Dim receivedDateCol As Integer
        Dim descriptionCol As Integer
        Dim unitCostCol As Integer
        Dim qtyCol As Integer
        Dim extendedCostCol As Integer
        Dim extratasks As Integer
        Dim itemIndex As Integer
        Dim lastTask As Integer
        Dim mstsk As MSProject.Task
        Dim estdate As Date
        Dim eenddate As Date
        Dim costtotal As Long
        If MyProject.Tasks.Count = 0 Then
            MessageBox.Show(MSG_NO_TASKS)
            Exit Function
        End If
        For Each mstsk In MyProject.Tasks
            ' Only the first task with this name is deleted, and the loop stops right after, so it
            ' does not go on enumerating the collection it just changed.
            If mstsk.Name = "Project Procurement" Then
                mstsk.Delete()
                Exit For
            End If
        Next mstsk
        ' Both dates start at the project start and can only move outward. If the project starts 1
        ' Mar and the C rows run from 5 Mar to 10 Mar, the summary spans 1 Mar to 10 Mar.
        estdate = MyProject.ProjectStart
        eenddate = MyProject.ProjectStart
        oExcelApplication = CreateObject("Excel.Application")
        oExcelApplication.Visible = True
        ExcelPath = CStr(oExcelApplication.GetOpenFilename("*.xl*,*.xl*",, "Select Oracle Material File"))
        If Dir(ExcelPath) = "" Then
            MessageBox.Show("File Not Found, Macro Ended")
            GoTo Theend
        End If
        oExcelApplication.Visible = False
        oExcelApplication.Workbooks.Open(ExcelPath)
        ' get data in excel
        currentRange = oExcelApplication.Workbooks(1).Worksheets("Sheet1").Range("A1")
        ' The scan stops at the first empty header cell, so a header to the right of a gap is
        ' never found and its column stays 0. Matches are on the exact text, spelling included.
        Do While Not IsNothing(currentRange.Value)
            Select Case currentRange.Text
                Case "Sales Order"
                    salesOrderCol = currentRange.Column
                Case "Part Number"
                    partNumberCol = currentRange.Column
                Case "Expected Date"
                    expectedDateCol = currentRange.Column
                Case "Recieved Date"
                    receivedDateCol = currentRange.Column
                Case "Description"
                    descriptionCol = currentRange.Column
                Case "Unit Cost"
                    unitCostCol = currentRange.Column
                Case "Qty"
                    qtyCol = currentRange.Column
                Case "Extended Cost"
                    extendedCostCol = currentRange.Column
            End Select
            currentRange = currentRange.Offset(0, 1)
        Loop
        ' Only seven columns are required; a missing Qty column does not stop the run.
        If salesOrderCol = 0 Then
            MessageBox.Show("Sales order Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If partNumberCol = 0 Then
            MessageBox.Show("Part Number Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If expectedDateCol = 0 Then
            MessageBox.Show("Expected Date Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If receivedDateCol = 0 Then
            MessageBox.Show("Required Date Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If descriptionCol = 0 Then
            MessageBox.Show("Description Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If extendedCostCol = 0 Then
            MessageBox.Show("Extended Cost Field Not Found, Macro Ended")

            GoTo Theend
        End If
        If unitCostCol = 0 Then
            MessageBox.Show("Unit Cost Field Not Found, Macro Ended")

            GoTo Theend
        End If
        MyProject.Tasks.Add("Project Procurement")
        ' This is the index of the procurement task; every task added below lands at extratasks +
        ' 1 and later.
        extratasks = MyProject.Tasks.Count
        msProjectApp.EditGoTo(MyProject.Tasks.Count)
        ' The task is outdented until it is top-level, whatever outline level the last task had.
        Do While Not MyProject.Tasks(MyProject.Tasks.Count).OutlineLevel = 1
            msProjectApp.OutlineOutdent()
        Loop
        currentRange = oExcelApplication.Workbooks(1).Worksheets("Sheet1").Range("A2")
        Do While Not IsNothing(currentRange.Value)
            ' Column numbers are 1-based and the offset counts from column A, hence the minus 1.
            ' If Extended Cost is in column D (4), the offset is 3. A cost of exactly 100 goes to
            ' the C items.
            If (currentRange.Offset(0, extendedCostCol - 1).Value > 100) Then
                MyProject.Tasks.Add(currentRange.Offset(0, partNumberCol - 1).Text)
                MyProject.Tasks(MyProject.Tasks.Count).Start = currentRange.Offset(0, expectedDateCol - 1).Value
                MyProject.Tasks(MyProject.Tasks.Count).Finish = currentRange.Offset(0, receivedDateCol - 1).Value
                MyProject.Tasks(MyProject.Tasks.Count).Cost = currentRange.Offset(0, extendedCostCol - 1).Value
            Else
                ' The running total is held in a Long, so each addition stores a whole number.
                costtotal += currentRange.Offset(0, extendedCostCol - 1).Value
                ' Using <= lets an equal date replace the current one, and only earlier dates move
                ' the start.
                If (currentRange.Offset(0, expectedDateCol - 1).Value <= estdate) Then
                    estdate = currentRange.Offset(0, expectedDateCol - 1).Value
                End If
                If (currentRange.Offset(0, receivedDateCol - 1).Value > eenddate) Then
                    eenddate = currentRange.Offset(0, receivedDateCol - 1).Value
                End If
            End If
            ' Reading stops at the first row whose column A is empty.
            currentRange = currentRange.Offset(1, 0)
        Loop
        MyProject.Tasks.Add("C item Summary")
        MyProject.Tasks(MyProject.Tasks.Count).Start = estdate
        MyProject.Tasks(MyProject.Tasks.Count).Finish = eenddate
        MyProject.Tasks(MyProject.Tasks.Count).Cost = costtotal
        itemIndex = 1
        ' This count includes the C item Summary, so that task is indented and completed too.
        lastTask = MyProject.Tasks.Count
        ' With the procurement task at 20, two large rows at 21 and 22 and the summary at 23,
        ' tasks 21 to 23 are each indented one level under task 20.
        Do Until extratasks + itemIndex > lastTask
            MyProject.Application.EditGoTo(extratasks + itemIndex)
            MyProject.Application.OutlineIndent()
            MyProject.Tasks(extratasks + itemIndex).PercentComplete = 100
            itemIndex += 1
        Loop
        ' Only a full run returns True; validation exits reach Theend with the default False.
        add_procurement = True

Theend:
        ' Excel is quit whenever it was started, a cancelled file dialog included.
        If oExcelApplication IsNot Nothing Then
            oExcelApplication.Quit()
            oExcelApplication = Nothing
        End If
        MyProject.Activate()
        MyProject.Application.UndoClear()

        Exit Function
ErrHandler:
        If Err.Number <> 0 Then
            If Globals.ThisAddIn.Gdebug Then
                AppendLog("Add procurement Error" & Err.Number & " :" & Err.Description)
            End If
            MessageBox.Show("Add procurement Error" & Err.Number & " :" & Err.Description)
            GoTo Theend
        End If
    End Function
End Module
