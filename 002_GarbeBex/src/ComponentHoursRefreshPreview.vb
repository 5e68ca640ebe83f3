''' <summary>
''' Gathers hour proposals in a list that starts empty, with counts of processed files and rows and
''' any error message.
''' </summary>
Class ComponentHoursRefreshPreview
    Public Property Proposals As New List(Of ComponentTaskHoursProposal)
    Public Property ProcessedFiles As Integer
    Public Property ProcessedRows As Integer
    Public Property ErrorMessage As String
End Class
