Imports System.Xml.Linq

''' <summary>UserRoles.xml in the session's repository, written as UserRoleManager writes it.</summary>
Public NotInheritable Class RoleFiles
    Public Shared ReadOnly FilePath As String = Path.Combine(AddinSession.Repository, "UserRoles.xml")

    ''' <summary>The role file's text naming these admins and quote-import users.</summary>
    Public Shared Function Roles(admins As String(), Optional quoteUsers As String() = Nothing) As String
        Return New XElement("UserRoles",
                            New XElement("Admins", admins.Select(Function(a) New XElement("User", New XAttribute("Identity", a)))),
                            New XElement("QuoteImportUsers", If(quoteUsers, {}).Select(Function(a) New XElement("User", New XAttribute("Identity", a))))).ToString()
    End Function

    ''' <summary>Runs body with the role file as given (Nothing: no role file), then puts the earlier file back.</summary>
    Public Shared Sub WithRoles(roles As String, body As Action)
        AddinSession.Ensure()
        Dim saved As String = If(File.Exists(FilePath), File.ReadAllText(FilePath), Nothing)
        If roles Is Nothing Then File.Delete(FilePath) Else File.WriteAllText(FilePath, roles)
        Try
            body()
        Finally
            If saved Is Nothing Then File.Delete(FilePath) Else File.WriteAllText(FilePath, saved)
        End Try
    End Sub
End Class
