' A roadmap plan's identity and name, plus a variant that also carries a description.
Namespace Jira.Domain
    Public Class RoadmapPlan
        Public Property Id As Long
        Public Property Name As String
    End Class

    Public Class RoadmapPlanDetails
        Inherits RoadmapPlan

        Public Property Description As String
    End Class
End Namespace
