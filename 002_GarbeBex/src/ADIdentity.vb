''' <summary>
''' Plain record of one directory user: UPN, display name and object id.
''' </summary>
Public Class ADIdentity
    Public UPN As String
    Public DisplayName As String
    Public ObjectId As String
End Class
