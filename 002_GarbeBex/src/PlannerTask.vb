' Local model of a Planner task used by the pull and push services. It holds identifiers, dates,
' progress, ordering and concurrency tags, and per-assignee assignment data.
Imports Microsoft.Graph.Models
Public Class PlannerTask
    Public Property Id As String
    Public Property Title As String
    Public Property PlanId As String
    Public Property BucketId As String

    Public Property StartDateTime As DateTime?
    Public Property DueDateTime As DateTime?
    Public Property CompletedDateTime As DateTime?

    ''' <summary>
    ''' The pull service treats 100 here, or any CompletedDateTime, as completion and zeroes
    ''' remaining work.
    ''' </summary>
    Public Property PercentComplete As Integer
    Public Property Priority As Integer?

    Public Property OrderHint As String
    ''' <summary>
    ''' Copied into the Project task on pull and sent back as the last known tag on push calls.
    ''' </summary>
    Public Property ETag As String

    ' Actual assignments (resolved to UPNs in live Graph mode)
    Public Property Assignments As New Dictionary(Of String, PlannerAssignment)(StringComparer.OrdinalIgnoreCase)

    ' Checklists, Description live in Details
    Public Property Details As PlannerTaskDetails

End Class
