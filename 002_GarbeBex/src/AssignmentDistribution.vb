''' <summary>
''' Per-user split of work: a UPN with its actual and remaining hours.
''' </summary>
Public Class AssignmentDistribution
    Public Property UPN As String
    Public Property ActualWorkHours As Double
    Public Property RemainingWorkHours As Double

End Class
