''' <summary>
''' Plain containers: a sheet holds a list of rows, and each row keeps its cells in a dictionary
''' with string keys.
''' </summary>
Public Class RowData
    Public Property Id As String
    Public Property MsProjectUid As String
    Public Property ContainerId As String
    Public Property Cells As Dictionary(Of String, Object)
End Class

Public Class SheetData
    Public Property Id As String
    Public Property Name As String
    Public Property Rows As List(Of RowData)
End Class
