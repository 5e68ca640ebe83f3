''' <summary>
''' Describes hours for one component task: current and proposed whole-number values, decimal
''' average, median and percent change over the historical values, their sample size, and a
''' ShouldUpdate flag; HistoricalValues stays Nothing until assigned.
''' </summary>
Class ComponentTaskHoursProposal
    Public Property ComponentId As Integer
    Public Property ComponentName As String
    Public Property TaskName As String
    Public Property CurrentHours As Integer
    Public Property ProposedHours As Integer
    Public Property SampleSize As Integer
    Public Property AverageHours As Decimal
    Public Property MedianHours As Decimal
    Public Property PercentChange As Decimal
    Public Property ShouldUpdate As Boolean
    Public Property HistoricalValues As List(Of Integer)
End Class
