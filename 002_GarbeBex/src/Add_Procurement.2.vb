''' <summary>
''' Rebuilds a "Project Procurement" section in the current Project plan from a material spreadsheet
''' that the user picks in Excel. It removes any earlier section with that name, finds each needed
''' column by its header text in row 1, and stops with a message if a header is missing. It then
''' adds a top-level summary task. Each row whose extended cost is over 100 becomes its own task,
''' and the rest are pooled into one "C item Summary" task. Every task added after the summary is
''' indented under it and marked complete. The cleanup label then closes Excel and clears Project's
''' undo list.
''' </summary>
Module Add_Procurement
    Private Const MSG_NO_TASKS = _
"There are no tasks in the current project. Try again after the " _
& "project has one or more tasks."
    Private oExcelApplication As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly oExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook
    Private ExcelPath As String
    Function Add_Procurement_items() As Boolean
        On Error GoTo HandleErr
        Dim x As Integer
        Dim P_line As Long
        Dim d As Integer
        Dim bo As Long
        Dim PN As Integer
        Dim sonum As Integer
        Dim ext As Integer
        If MyProject.Tasks.Count = 0 _
 Then MessageBox.Show(MSG_NO_TASKS) : Exit Function
        Dim t_count As Integer
        Dim pos As Integer
        Dim pos1 As Integer
        Dim ltask As Microsoft.Office.Interop.MSProject.Task
        Dim d_start As Date
        Dim d_end As Date
        Dim s1_rng As Microsoft.Office.Interop.Excel.Range

        For Each ltask In MyProject.Tasks
            ' Only the first task with this exact name is deleted, so the macro can be rerun
            ' without adding a second copy of the section.
            If ltask.Name = "Project Procurement" Then
                ltask.Delete()
                Exit For
            End If
        Next
        ' Both bounds start at the project start, so the pooled summary's range always includes
        ' it; for example, pooled rows expected on day 5 and received on day 20 give a range from
        ' the project start to day 20.
        d_start = MyProject.ProjectStart
        d_end = MyProject.ProjectStart

        oExcelApplication = CreateObject("Excel.Application")

        oExcelApplication.Visible = True
        ExcelPath = oExcelApplication.GetOpenFilename _
                ("*.xl*,*.xl*", ,
                 "Select Oracle Material File")
        If Dir(ExcelPath) = "" Then
            MessageBox.Show("File Not Found, Macro Ended")
            GoTo cleanup
        End If
        oExcelApplication.Visible = False
        oExcelApplication.Workbooks.Open(ExcelPath)
        ' Only Sheet1 of the first open workbook is read, and the header scan stops at the first
        ' empty cell in row 1, so columns after a blank header are never found.
        s1_rng = oExcelApplication.Workbooks(1).Worksheets("Sheet1").Range("A1")
        While s1_rng.Value IsNot Nothing
            Select Case s1_rng.Text
                Case "Sales Order"
                    sonum = s1_rng.Column
                Case "Part Number"
                    PN = s1_rng.Column
                Case "Expected Date"
                    pos = s1_rng.Column
                Case "Recieved Date"
                    pos1 = s1_rng.Column
                Case "Description"
                    d = s1_rng.Column
                Case "Unit Cost"
                    bo = s1_rng.Column
                Case "Qty"
                    x = s1_rng.Column
                Case "Extended Cost"
                    ext = s1_rng.Column
            End Select
            s1_rng = s1_rng.Off(0, 1)
        End While

        ' Columns are 1-based, so zero means the header was not seen; Qty is the only header that
        ' is not required.
        If sonum = 0 Then
            MessageBox.Show("Sales order Field Not Found, Macro Ended")
            GoTo cleanup
        End If
        If PN = 0 Then
            MessageBox.Show("Part Number Field Not Found, Macro Ended")
            GoTo cleanup
        End If
        If pos = 0 Then
            MessageBox.Show("Expected Date Field Not Found, Macro Ended")
            GoTo cleanup
        End If

        If pos1 = 0 Then
            MessageBox.Show("Required Date Field Not Found, Macro Ended")
            GoTo cleanup
        End If

        If d = 0 Then
            MessageBox.Show("Description Field Not Found, Macro Ended")
            GoTo cleanup
        End If

        If ext = 0 Then
            MessageBox.Show("Extended Cost Field Not Found, Macro Ended")
            GoTo cleanup
        End If

        If bo = 0 Then
            MessageBox.Show("Unit Cost Field Not Found, Macro Ended")
            GoTo cleanup
        End If

        ' t_count keeps the summary's row so every task added after it can later be found and
        ' indented.
        MyProject.Tasks.Add("Project Procurement")
        MyProject.Tasks(MyProject.Tasks.Count).Manual = False

        t_count = MyProject.Tasks.Count

        msProjectApp.EditGoTo(MyProject.Tasks.Count)
        ' Outdents until the summary sits at outline level 1, wherever the last task was nested.
        Do While MyProject.Tasks(MyProject.Tasks.Count).OutlineLevel <> 1
            msProjectApp.OutlineOutdent(1)
        Loop
        Dim rng2 As Microsoft.Office.Interop.Excel.Range
        rng2 = oExcelApplication.Workbooks(1).Worksheets("Sheet1").Range("A2")
        ' read excel file and add items to the file
        While rng2.Value IsNot Nothing
            ' Example: an extended cost of 150 becomes a task named by its part number, while 100
            ' or less is added to P_line, which as a Long keeps only whole numbers.
            If rng2.Off(0, ext - 1).Value > 100 Then
                MyProject.Tasks.Add(rng2.Off(0, PN - 1).Text)
                MyProject.Tasks(MyProject.Tasks.Count).Manual = False
                MyProject.Tasks(MyProject.Tasks.Count).Start = rng2.Off(0, pos - 1).Value
                MyProject.Tasks(MyProject.Tasks.Count).Finish = rng2.Off(0, pos1 - 1).Value
                MyProject.Tasks(MyProject.Tasks.Count).Cost = rng2.Off(0, ext - 1).Value
            Else

                P_line = P_line + rng2.Off(0, ext - 1).Value

                If rng2.Off(0, pos - 1).Value <= d_start Then
                    d_start = rng2.Off(0, pos - 1).Value
                End If

                If rng2.Off(0, pos1 - 1).Value > d_end Then
                    d_end = rng2.Off(0, pos1 - 1).Value
                End If
            End If

            rng2 = rng2.Off(1, 0)
        End While

        ' This task is added even when no row was pooled, in which case its cost is zero and it
        ' starts and ends at the project start.
        MyProject.Tasks.Add("C item Summary")
        MyProject.Tasks(MyProject.Tasks.Count).Start = d_start
        MyProject.Tasks(MyProject.Tasks.Count).Finish = d_end
        MyProject.Tasks(MyProject.Tasks.Count).Cost = P_line

        ' Count minus t_count is the number of tasks added after the summary; each one is selected
        ' by its row and indented one level under the summary.
        For x = 1 To MyProject.Tasks.Count - t_count
            MyProject.Application.EditGoTo(t_count + x)
            MyProject.Application.OutlineIndent(1)
            MyProject.Tasks(t_count + x).PercentComplete = 100

        Next

' Reached after success, a missing file or header, or a handled error.
cleanup:
        If oExcelApplication IsNot Nothing Then
            oExcelApplication.Quit()
            oExcelApplication = Nothing
        End If
        MyProject.Activate()
        MyProject.Application.UndoClear()
        Exit Function

HandleErr:
        ' The error is logged only when Gdebug is set, but it is always shown before cleanup.
        If Err.Number <> 0 Then
            If Globals.ThisAddIn.Gdebug Then

                AppendLog("Add procurement Error" & Err.Number & " :" & Err.Description)
            End If

            MessageBox.Show("Add procurement Error" & Err.Number & " :" & Err.Description)
            GoTo cleanup
        End If
    End Function

End Module
