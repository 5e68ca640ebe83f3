''' <summary>
''' Holds the rows of one sync run, split into created, updated and unchanged lists that each start
''' empty.
''' </summary>
Public Class SyncResult

    Public Property Created As List(Of RowData) = New List(Of RowData)()
    Public Property Updated As List(Of RowData) = New List(Of RowData)()
    Public Property Unchanged As List(Of RowData) = New List(Of RowData)()
End Class
