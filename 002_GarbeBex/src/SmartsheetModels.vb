''' <summary>
''' Sheet, row and cell shapes: a sheet holds rows, each cell is keyed by a numeric column id, and a
''' row response wraps its rows in Result.
''' </summary>
Public Class SmartsheetSheet
    Public Property Id As Long
    Public Property Name As String
    Public Property Rows As List(Of SmartsheetRow)
End Class

Public Class SmartsheetRow
    Public Property Id As Long?
    Public Property Cells As List(Of SmartsheetCell)
End Class

Public Class SmartsheetCell
    Public Property ColumnId As Long
    Public Property Value As Object
    Public Property DisplayValue As String
End Class

Public Class SmartsheetRowResponse
    Public Property Result As List(Of SmartsheetRow)
End Class
