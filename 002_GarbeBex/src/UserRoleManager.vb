''' <summary>
''' Keeps the admin and quote-import roles in UserRoles.xml in the root of the shared repository:
''' the active profile's repository location, else the repository directory kept in the registry.
''' Without the file nobody holds a role. Reads and writes go through the file's repository lock.
''' </summary>
Public Class UserRoleManager
    Private Const RoleFileName As String = "UserRoles.xml"
    Private Const WildcardIdentity As String = "*"

    Public Function IsCurrentUserAdmin() As Boolean
        Return MatchesCurrentUser(GetAssignments().Admins)
    End Function

    Public Function CanCurrentUserImportQuote() As Boolean
        Dim quoteImportUsers As List(Of String) = GetAssignments().QuoteImportUsers
        Return quoteImportUsers.Contains(WildcardIdentity) OrElse MatchesCurrentUser(quoteImportUsers)
    End Function

    ''' <summary>
    ''' True when the role file exists. Otherwise the user may set it up now: the role dialog opens
    ''' with the current user as the first admin, and the file is written on Save. Declining,
    ''' cancelling or having no repository gives False.
    ''' </summary>
    Public Function EnsureRoleFileInitializedInteractive() As Boolean
        Dim repositoryRoot As String = ResolveRepositoryRoot(True)
        If String.IsNullOrWhiteSpace(repositoryRoot) Then Return False

        Dim roleFilePath As String = IO.Path.Combine(repositoryRoot, RoleFileName)
        If IO.File.Exists(roleFilePath) Then Return True

        Dim answer As DialogResult = MessageBox.Show(
            "UserRoles.xml was not found in the shared repository:" & vbCrLf & repositoryRoot & vbCrLf & vbCrLf &
            "Set up user roles now, with you as the first admin?",
            "User Roles", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If answer <> DialogResult.Yes Then Return False

        Dim initialAssignments As New UserRoleAssignments()
        initialAssignments.Admins.Add(GetCurrentIdentities()(0))

        Using dialog As New RoleManagementDialog(initialAssignments)
            If dialog.ShowDialog() <> DialogResult.OK Then Return False
            WriteAssignments(roleFilePath, dialog.BuildAssignments())
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Empty lists when no repository or no role file is there.
    ''' </summary>
    Public Function GetAssignments() As UserRoleAssignments
        Dim assignments As New UserRoleAssignments()
        Dim repositoryRoot As String = ResolveRepositoryRoot(False)
        If String.IsNullOrWhiteSpace(repositoryRoot) Then Return assignments

        Dim roleFilePath As String = IO.Path.Combine(repositoryRoot, RoleFileName)
        If Not IO.File.Exists(roleFilePath) Then Return assignments

        Using RepositoryExportFileLock.Acquire(roleFilePath & ".lock", TimeSpan.FromSeconds(30))
            Dim document As XDocument = XDocument.Load(roleFilePath)
            ReadRoleList(document.Root.Element("Admins"), assignments.Admins, assignments.AdminComments)
            ReadRoleList(document.Root.Element("QuoteImportUsers"), assignments.QuoteImportUsers, assignments.QuoteImportUserComments)
        End Using

        Return assignments
    End Function

    ''' <summary>
    ''' Only a current admin may replace the roles; False otherwise or when no repository is chosen.
    ''' </summary>
    Public Function SaveAssignmentsInteractive(assignments As UserRoleAssignments) As Boolean
        If assignments Is Nothing OrElse Not IsCurrentUserAdmin() Then Return False

        Dim repositoryRoot As String = ResolveRepositoryRoot(True)
        If String.IsNullOrWhiteSpace(repositoryRoot) Then Return False

        WriteAssignments(IO.Path.Combine(repositoryRoot, RoleFileName), assignments)
        Return True
    End Function

    ''' <summary>
    ''' The same order the timesheet queue uses: the profile's location first, then the stored
    ''' repository directory, which is asked for only when prompt is True.
    ''' </summary>
    Private Function ResolveRepositoryRoot(prompt As Boolean) As String
        Dim repositoryRoot As String = New TemplateFileManager().GetDefaultProviderUrl().Trim()
        If Not String.IsNullOrWhiteSpace(repositoryRoot) Then Return repositoryRoot

        Dim repositorySettings As New RepositoryDirectorySettings()
        Return If(prompt, repositorySettings.GetOrPromptRepositoryDirectory(), repositorySettings.GetRepositoryDirectory())
    End Function

    Private Sub WriteAssignments(roleFilePath As String, assignments As UserRoleAssignments)
        Dim document As New XDocument(
            New XElement("UserRoles",
                BuildRoleList("Admins", assignments.Admins, assignments.AdminComments),
                BuildRoleList("QuoteImportUsers", assignments.QuoteImportUsers, assignments.QuoteImportUserComments)))

        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(roleFilePath))
        Using RepositoryExportFileLock.Acquire(roleFilePath & ".lock", TimeSpan.FromSeconds(30))
            document.Save(roleFilePath)
        End Using
    End Sub

    Private Shared Function BuildRoleList(elementName As String, identities As List(Of String), comments As Dictionary(Of String, String)) As XElement
        Dim listElement As New XElement(elementName)
        For Each identity As String In identities
            Dim userElement As New XElement("User", New XAttribute("Identity", identity))
            Dim comment As String = Nothing
            If comments.TryGetValue(identity, comment) AndAlso Not String.IsNullOrWhiteSpace(comment) Then
                userElement.Add(New XAttribute("Comment", comment))
            End If
            listElement.Add(userElement)
        Next
        Return listElement
    End Function

    Private Shared Sub ReadRoleList(listElement As XElement, identities As List(Of String), comments As Dictionary(Of String, String))
        If listElement Is Nothing Then Return

        For Each userElement As XElement In listElement.Elements("User")
            Dim identity As String = NormalizeIdentity(CStr(userElement.Attribute("Identity")))
            If String.IsNullOrWhiteSpace(identity) OrElse identities.Contains(identity) Then Continue For
            identities.Add(identity)

            Dim comment As String = CStr(userElement.Attribute("Comment"))
            If Not String.IsNullOrWhiteSpace(comment) Then comments(identity) = comment.Trim()
        Next
    End Sub

    Private Shared Function MatchesCurrentUser(identities As List(Of String)) As Boolean
        Return GetCurrentIdentities().Any(Function(candidate) identities.Contains(candidate))
    End Function

    ''' <summary>
    ''' The names the role dialog shows for the current user: the logon name, the Windows account
    ''' name and logon name @ DNS domain, all lower-case. The logon name comes first.
    ''' </summary>
    Private Shared Function GetCurrentIdentities() As List(Of String)
        Dim candidates As New List(Of String)()
        Dim userName As String = NormalizeIdentity(Environment.UserName)
        candidates.Add(userName)

        Try
            candidates.Add(NormalizeIdentity(Security.Principal.WindowsIdentity.GetCurrent()?.Name))
        Catch
        End Try

        Dim domain As String = NormalizeIdentity(Environment.GetEnvironmentVariable("USERDNSDOMAIN"))
        If Not String.IsNullOrWhiteSpace(domain) Then candidates.Add(userName & "@" & domain)

        Return candidates.Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Distinct().ToList()
    End Function

    Private Shared Function NormalizeIdentity(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Trim().ToLowerInvariant()
    End Function
End Class
