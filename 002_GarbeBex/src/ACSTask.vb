''' <summary>
''' Task record for scheduling; a positive Lag acts as a minimum, then is overwritten with the
''' solved lag, and RID links the task to a resource.
''' </summary>
Public Class ACSTask
    Public Property Name As String
    Public Property ID As Integer
    Public Property Duration As Integer
    Public Property Demand As Integer
    Public Property StartDate As Integer
    Public Property EndDate As Integer
    Public Property Lag As Integer
    Public Property RID As String
End Class
