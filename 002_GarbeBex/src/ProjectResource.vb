''' <summary>
''' Project resource record with identity, contact details, a type code and named custom fields.
''' </summary>
Public Class ProjectResource
    Public Id As Integer
    Public Name As String
    Public Initials As String
    Public PrimaryEmail As String
    Public ResourceTypeCode As Integer
    Public Fields As New Dictionary(Of String, Object)
End Class
