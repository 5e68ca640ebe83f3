''' <summary>
''' Converts between Smartsheet sheets and rows, the canonical RowData and ProjectTask.
''' </summary>
Public Interface ISmartsheetMapper
    Function MapSheet(sheet As SmartsheetSheet) As SheetData
    Function FromSmartsheetRow(row As SmartsheetRow) As RowData
    Function ToProjectTask(row As RowData) As ProjectTask
    Function TaskToRow(task As ProjectTask) As RowData
    Function ToSmartsheetRow(row As RowData) As Object
End Interface
