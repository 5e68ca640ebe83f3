''' <summary>
''' The two role lists of UserRoles.xml. Identities are trimmed and lower-case, "*" among the quote
''' import users stands for every user, and comments are keyed by identity.
''' </summary>
Public Class UserRoleAssignments
    Public Property Admins As New List(Of String)()
    Public Property AdminComments As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property QuoteImportUsers As New List(Of String)()
    Public Property QuoteImportUserComments As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class
