''' <summary>
''' Resource record; tasks whose RID string equals its RID are grouped under its Capacity.
''' </summary>
Public Class ACSResource
    Public Property RID As String
    Public Property Capacity As Integer
End Class
