' Reads a quote margin workbook that the user picks and turns its rows into project tasks. For
' each row, the part number is looked up with GetID, first in the standard component list and then
' in the CS list. A standard match is built by Create_item, and a CS match by GetCSTasks. A part
' found in neither list becomes a plain top-level task. GetID and the item builders share
' module-level state: myDataSource must be set before each GetID call, and GetID fills MYID and
' MY_COMP_NAME. MYINDEX and the LastCLIN setting number the items, and MoveClin runs once after
' the loop.
Imports System
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop.MSProject
Imports System.Collections.Generic
Imports System.Threading
Imports System.Linq
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Module ImportMarginFile
    Public Function ImportMargin() As Boolean

        Dim Exapp As Excel.Application
        Dim objWkBook As Excel.Workbook = Nothing
        Dim Response As String
        ' Numbering starts again at 1 on each import, and LastCLIN is saved to match.
        MYINDEX = 1
        My.Settings.LastCLIN = MYINDEX
        Dim sheetRange As Excel.Range
        Dim isOption As Boolean = False
        Dim itemCreated As Object
        On Error GoTo Proc_Err
        ' RenameCustomFields runs only for projects without a server URL.
        If MyProject.ServerURL IsNot Nothing Then
            Dim myx As String = MyProject.ServerURL
        Else
            RenameCustomFields()
        End If

        Exapp = New Excel.Application
        MessageBox.Show("Please locate the Quote Margin file you would you like to use to create the schedule! ")
        ' GetOpenFilename returns the text "False" on cancel, which is why Response is compared
        ' with that string, not with a Boolean.
        Response = Exapp.GetOpenFilename("Margin Files (*.xlsx), *.xlsx", Title:="Quote Margin file to analyse")

        If Response <> "False" Then
            ' The workbook opens read-only, and the False argument skips updating links.
            objWkBook = Exapp.Workbooks.Open(Response, False, True, , "WORKBOOK_PASSWORD_PLACEHOLDER")
            sheetRange = objWkBook.Worksheets(1).UsedRange
            ' Offsets count from the top-left cell of the used range. Example: i = 10 reads row
            ' 11, where Offset(i, 18) is column S (part number), Offset(i, 3) is column D
            ' (quantity) and Offset(i, 2) is column C (notes).
            For i = 10 To sheetRange.Rows.Count
                ' Rows with a zero or empty part number are skipped without creating anything. The
                ' part number is compared as text, as it may hold letters.
                If Not {"", "0"}.Contains(CStr(sheetRange.Range("A1").Offset(i, 18).Value)) Then
                    ' GetID appends myDataSource to its connection string, so this line picks
                    ' which list is searched.
                    myDataSource = "Data Source=C:\Project Files\Component List.xlsx;Extended Properties=Excel 12.0;"
                    MYID = GetID(sheetRange.Range("A1").Offset(i, 18).Value, False, isOption)
                    MY_QTY = sheetRange.Range("A1").Offset(i, 3).Value
                    ' GetID returns 0 when no row matches, which sends the part on to the CS list.
                    If MYID <> 0 Then
                        ' LastCLIN is saved before the increment, so it holds the index given to
                        ' this item.
                        My.Settings.LastCLIN = MYINDEX
                        MYINDEX += 1
                        itemCreated = Create_item()
                        If Not itemCreated Then
                            If Globals.ThisAddIn.Gdebug Then AppendLog("Error Creating item when called from import margin file ")
                            ' A failed standard item ends the whole import. A failed CS item below
                            ' is only reported, and the loop goes on.
                            GoTo Proc_Err
                        End If
                    Else
                        myDataSource = "Data Source=C:\Project Files\CS Component List.xlsx;Extended Properties=Excel 12.0;"
                        MYID = GetID(sheetRange.Range("A1").Offset(i, 18).Value, True, isOption)
                        MY_QTY = sheetRange.Range("A1").Offset(i, 3).Value
                        If MYID <> 0 Then
                            My.Settings.LastCLIN = MYINDEX
                            MYINDEX += 1
                            itemCreated = GetCSTasks(MYID)
                            If itemCreated = False Then
                                MessageBox.Show("Error creating CS item ID: " & MYID)
                                If Globals.ThisAddIn.Gdebug Then AppendLog("Error creating CS item ID: " & MYID)
                            End If
                        Else
                            If Globals.ThisAddIn.Gdebug Then
                                AppendLog("Could Not Find Item ID: " & MYID & vbCr & sheetRange.Range("A1").Offset(i, 18).Value)
                            End If
                            ' The new task is the last one, so Tasks.Count addresses it. It is
                            ' auto-scheduled at outline level 1 and carries column C as its notes.
                            MyProject.Tasks.Add(sheetRange.Range("A1").Offset(i, 18).Value)
                            MyProject.Tasks(MyProject.Tasks.Count).Manual = False
                            MyProject.Tasks(MyProject.Tasks.Count).Notes = sheetRange.Range("A1").Offset(i, 2).Value
                            MyProject.Tasks(MyProject.Tasks.Count).OutlineLevel = 1
                        End If
                    End If
                End If
            Next
        End If
        ' MoveClin also runs when the dialog was cancelled, which reports False.
        MoveClin()
        ImportMargin = Response <> "False"
' The normal path falls through to here too, and a failed standard item jumps here. Err.Number is
' then 0, so only the shared cleanup runs.
Proc_Err:
        If Err.Number <> 0 Then
            MessageBox.Show("Error: " & Err.Number & " Description: " & Err.Description)
        End If
        sheetRange = Nothing
        ' objWkBook is still Nothing when the dialog was cancelled. Close(False) discards any
        ' changes.
        If objWkBook Is Nothing Then

        Else
            objWkBook.Close(False)
        End If
        ' Quit runs on every path, so the Excel instance started above does not stay open.
        Exapp.Quit()
        Exapp = Nothing

    End Function
    ''' <summary>
    ''' Looks the part number up in Sheet1 of the workbook named by myDataSource, queried as a table
    ''' through ACE OLEDB. It returns the matching ID, or 0 if there is no match or an error, and
    ''' also sets MYID and MY_COMP_NAME.
    ''' </summary>
    Public Function GetID(PartNumber As String, CS_Comp As Boolean, isOption As Boolean) As Integer

        MYID = 0
        MY_COMP_NAME = ""
        If Globals.ThisAddIn.Gdebug Then
            AppendLog("Getting the ID from the provided part number: " & PartNumber)
        End If
        On Error GoTo ProcErr
        Dim objConnection As New ADODB.Connection     ' Dim variables
        Dim objRecordset As New ADODB.Recordset
        Dim sSQLSelect As String

        objConnection.Open("Provider=Microsoft.ACE.OLEDB.12.0;" & myDataSource) 'Connect to the XL workbook

        sSQLSelect = "SELECT * FROM [Sheet1$] WHERE Part_Number = ? ORDER BY Part_Number"
        Dim objCommand As New ADODB.Command
        objCommand.ActiveConnection = objConnection
        objCommand.CommandText = sSQLSelect
        ' The part number is passed as a parameter rather than joined into the SQL, and a Nothing
        ' part number becomes an empty string.
        objCommand.Parameters.Append(objCommand.CreateParameter("Part_Number", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, If(PartNumber, "")))
        objRecordset.Open(objCommand, , ADODB.CursorTypeEnum.adOpenStatic)
        GetID = 0
        ' When several rows match, the last row's ID and name win. The name comes from Part_Number
        ' for the CS list and from Component_Name for the standard list.
        Do While Not objRecordset.EOF
            If Not IsDBNull(objRecordset.Fields("Part_Number").Value) Then
                GetID = objRecordset.Fields("ID").Value
                If CS_Comp Then
                    MY_COMP_NAME = objRecordset.Fields("Part_Number").Value
                    If objRecordset.Fields("Entry_Type").Value = "Option" Then
                        isOption = True
                    Else
                        isOption = False
                    End If
                Else
                    MY_COMP_NAME = objRecordset.Fields("Component_Name").Value
                End If
            End If
            objRecordset.MoveNext()
        Loop
        Sleep(100)
        objRecordset.Close()

        objConnection.Close()
        objRecordset = Nothing
        objConnection = Nothing


ProcErr:
        ' This error code gets its own message about the file and sheet. Any other error is logged
        ' when debugging, shown, and returns 0.
        If Err.Number = -2147217865 Then
            MessageBox.Show("Missing the Component List.xlsx file in C:\Project Files" & vbCr & "Component List must be in worksheet named Sheet1")
        ElseIf Err.Number <> 0 Then
            If Globals.ThisAddIn.Gdebug Then AppendLog("Initialize form Error" & Err.Number & " :" & Err.Description)
            MessageBox.Show("Initialize Error" & Err.Number & " :" & Err.Description)
            Err.Clear()
            ' State is nonzero only while the object is open, so only open objects are closed
            ' here.
            If objRecordset.State Then
                objRecordset.Close()
            End If
            If objConnection.State Then
                objConnection.Close()
            End If
            Return 0

        End If


        ' On success Err.Number is 0, so the error branch is skipped and the found ID, or 0, is
        ' returned.
        Return GetID
    End Function
End Module
