''' <summary>
''' Roadmap team: id, name and a per-iteration capacity that may be Nothing.
''' </summary>
Public Class RoadmapTeam

    Public Property Id As Long
    Public Property Name As String
    Public Property CapacityPerIteration As Integer?
End Class
