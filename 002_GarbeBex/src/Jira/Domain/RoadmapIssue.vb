' Plain data for a Jira roadmap issue: its key, parent, type, team, optional dates and optional
' estimate, all settable.
Namespace Jira.Domain
    Public Class RoadmapIssue
        Public Property Key As String
        Public Property Summary As String
        Public Property IssueType As String
        Public Property ParentKey As String
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property Estimate As Double?
        Public Property TeamId As String
    End Class
End Namespace
