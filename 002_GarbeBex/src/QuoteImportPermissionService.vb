''' <summary>
''' Grants quote import to admins, otherwise to users the role manager allows, and supplies the
''' denial message.
''' </summary>
Public Class QuoteImportPermissionService

    Public Function CanUseQuoteImport() As Boolean
        Dim roleManager = New UserRoleManager()
        If roleManager.IsCurrentUserAdmin() Then
            Return True
        End If
        Return roleManager.CanCurrentUserImportQuote()
    End Function

    Public Function GetDeniedMessage() As String
        Return "You do not have permission to import quote margins. Contact an administrator to update UserRoles.xml in the repository."
    End Function
End Class
