''' <summary>
''' Property-only classes that mirror an issue's JSON shape: an issue holds an id, a key and a
''' Fields object, which nests status, assignee, issue type, time tracking and progress objects
''' exposing only the values JiraMapper reads. Dates stay raw strings here and are parsed later.
''' </summary>
Public Class JiraIssue
    Public Property Id As String
    Public Property Key As String
    Public Property Fields As JiraIssueFields
End Class

Public Class JiraIssueFields
    Public Property Summary As String
    Public Property Description As String
    Public Property DueDate As String
    Public Property StartDate As String

    Public Property Status As JiraStatus
    Public Property Assignee As JiraUser
    Public Property IssueType As JiraIssueType
    Public Property TimeTracking As JiraTimeTracking
    Public Property Progress As JiraProgress

    ' Optional custom fields
    Public Property CustomWorkType As String
    ''' <summary>
    ''' When this has no value, the mapper falls back to outline level 1.
    ''' </summary>
    Public Property CustomOutlineLevel As Integer?
End Class

Public Class JiraStatus
    Public Property Name As String
End Class

Public Class JiraUser
    Public Property DisplayName As String
End Class

Public Class JiraIssueType
    Public Property Name As String
End Class

Public Class JiraTimeTracking
    ''' <summary>
    ''' Both estimate forms are nullable, and the mapper prefers seconds over hours when both are
    ''' set.
    ''' </summary>
    Public Property OriginalEstimateSeconds As Integer?
    Public Property OriginalEstimateHours As Double?
End Class

Public Class JiraProgress
    Public Property Percent As Double?
End Class
