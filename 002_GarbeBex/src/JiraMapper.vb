''' <summary>
''' Turns a deserialized JiraIssue into a ProjectTask. Summary, description and dates are copied
''' directly, while work type, duration and percent complete come from small helpers that return
''' Nothing when their source object or value is absent. Key, status name, assignee name, outline
''' level and work hours are stored in ProviderMetadata. Id and Fields must be present, but Status,
''' Assignee, IssueType, TimeTracking and Progress may be missing.
''' </summary>
Public Class JiraMapper
    Public Function FromJiraIssue(issue As JiraIssue) As ProjectTask
        Dim task As New ProjectTask With {
        .UniqueId = issue.Id.ToString,
        .Name = issue.Fields.Summary,
        .Start = ParseDate(issue.Fields.StartDate),
        .Finish = ParseDate(issue.Fields.DueDate),
        .Notes = issue.Fields.Description,
        .WorkType = ExtractWorkType(issue),
        .Duration = ExtractDuration(issue),
        .PercentComplete = ExtractPercentComplete(issue)
    }

        ' Store extended metadata
        task.ProviderMetadata("JiraKey") = issue.Key
        ' The ?. operators store Nothing under the key when Status or Assignee is absent, so the
        ' entry is written rather than skipped.
        task.ProviderMetadata("JiraStatus") = issue.Fields.Status?.Name
        task.ProviderMetadata("JiraAssignee") = issue.Fields.Assignee?.DisplayName
        task.ProviderMetadata("OutlineLevel") = ExtractOutlineLevel(issue)
        task.ProviderMetadata("WorkHours") = ExtractWorkHours(issue)

        Return task
    End Function

    Private Function ParseDate(value As String) As Date?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim dt As Date
        ' Date.TryParse uses the current culture, and a string it cannot read yields Nothing
        ' instead of throwing.
        If Date.TryParse(value, dt) Then Return dt
        Return Nothing
    End Function

    Private Function ExtractWorkType(issue As JiraIssue) As String
        ' Check for custom mapping, fallback to issue type
        If issue.Fields.CustomWorkType IsNot Nothing Then
            Return issue.Fields.CustomWorkType
        ElseIf issue.Fields.IssueType IsNot Nothing Then
            Return issue.Fields.IssueType.Name
        End If
        Return Nothing
    End Function

    Private Function ExtractDuration(issue As JiraIssue) As Double?
        ' Duration is the same number as the WorkHours metadata entry, so both end up holding, for
        ' example, 7.5.
        Dim hours = ExtractWorkHours(issue)
        If hours.HasValue Then
            Return hours.Value
        End If
        Return Nothing
    End Function

    Private Function ExtractWorkHours(issue As JiraIssue) As Double?
        If issue.Fields.TimeTracking Is Nothing Then Return Nothing
        If issue.Fields.TimeTracking.OriginalEstimateSeconds.HasValue Then
            ' Seconds are turned into hours with floating division, for example 27000 / 3600.0 =
            ' 7.5.
            Return issue.Fields.TimeTracking.OriginalEstimateSeconds.Value / 3600.0
        ElseIf issue.Fields.TimeTracking.OriginalEstimateHours.HasValue Then
            Return issue.Fields.TimeTracking.OriginalEstimateHours.Value
        End If
        Return Nothing
    End Function

    Private Function ExtractPercentComplete(issue As JiraIssue) As Double?
        If issue.Fields.Progress Is Nothing Then Return Nothing
        If issue.Fields.Progress.Percent.HasValue Then
            Return issue.Fields.Progress.Percent.Value
        End If
        Return Nothing
    End Function

    Private Function ExtractOutlineLevel(issue As JiraIssue) As Integer
        If issue.Fields.CustomOutlineLevel.HasValue Then
            Return issue.Fields.CustomOutlineLevel.Value
        End If
        ' When no level is given, the task is treated as top level.
        Return 1
    End Function

End Class
