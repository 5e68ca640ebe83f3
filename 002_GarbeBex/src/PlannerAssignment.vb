''' <summary>
''' Holds one assignee's actual work hours and order hint for a Planner task.
''' </summary>
Public Class PlannerAssignment
    Public Property ActualWorkHours As Double
    Public Property OrderHint As String
End Class
