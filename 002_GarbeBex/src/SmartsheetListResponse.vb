''' <summary>
''' Response model for Smartsheet list API
''' </summary>
Public Class SmartsheetListResponse
    ''' <summary>
    ''' Data may be Nothing after deserialization, so check it before iterating.
    ''' </summary>
    Public Property Data As List(Of SmartsheetSheetSummary)
End Class

Public Class SmartsheetSheetSummary
    Public Property Id As Long
    Public Property Name As String
End Class
