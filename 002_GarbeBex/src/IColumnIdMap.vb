''' <summary>
''' Looks up numeric column ids by column name in a dictionary passed in. GetColumnId throws
''' KeyNotFoundException for an unknown name, while TryGetColumnId returns False and sets id to 0.
''' </summary>
Public Interface IColumnIdMap
    Function GetColumnId(columnName As String) As Long
    Function TryGetColumnId(columnName As String, ByRef id As Long) As Boolean
End Interface

Public Class ColumnIdMap
    Implements IColumnIdMap

    Private ReadOnly _map As Dictionary(Of String, Long)

    Public Sub New(map As Dictionary(Of String, Long))
        ' The dictionary is kept by reference, so later changes to it are seen here, and name
        ' matching uses its own comparer.
        _map = map
    End Sub

    Public Function GetColumnId(columnName As String) As Long Implements IColumnIdMap.GetColumnId
        Return _map(columnName)
    End Function

    Public Function TryGetColumnId(columnName As String, ByRef id As Long) As Boolean Implements IColumnIdMap.TryGetColumnId
        Return _map.TryGetValue(columnName, id)
    End Function
End Class
