' Keeps a serializable set of connection profiles, an optional selected profile id and mappings
' from project files to profile ids consistent with each other. Normalize cleans a loaded
' instance: it deduplicates profiles by id, canonicalizes mapping paths, and drops mappings or a
' selection that point to no profile. Every lookup and write compares ids and paths
' case-insensitively and sends paths through CanonicalizeProjectFile, so stored and queried keys
' line up. SetProjectMapping does not check that the profile exists, so such a mapping survives
' until the next Normalize.
Imports System.Runtime.Serialization

Namespace Core.Connections
    <DataContract>
    Public Class ConnectionProfileCollection
        <DataMember(Order:=1)> Public Property Version As Integer = 1
        <DataMember(Order:=2)> Public Property SelectedProfileId As String
        <DataMember(Order:=3)> Public Property Profiles As List(Of ConnectionProfile) = New List(Of ConnectionProfile)
        <DataMember(Order:=4)> Public Property ProjectMappings As List(Of ProjectProfileMapping) = New List(Of ProjectProfileMapping)

        ''' <summary>
        ''' Each profile is normalized before the grouping, so duplicates are detected on ids as
        ''' they stand after their own Normalize. Of duplicate ids, the earliest in list order wins.
        ''' </summary>
        Public Sub Normalize()
            If Profiles Is Nothing Then Profiles = New List(Of ConnectionProfile)()
            For Each p In Profiles
                p.Normalize()
            Next

            ' Ensure unique ids.
            Profiles = Profiles.GroupBy(Function(p) p.ProfileId, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First()).ToList()

            If ProjectMappings Is Nothing Then ProjectMappings = New List(Of ProjectProfileMapping)()

            For Each m In ProjectMappings
                If m Is Nothing Then Continue For
                m.ProjectFile = CanonicalizeProjectFile(m.ProjectFile)
                m.ProfileId = (If(m.ProfileId, String.Empty)).Trim()
            Next

            ' The order matters. Blank entries are removed first, then the first mapping per path
            ' is kept, and only then is it checked against Profiles. For example, if
            ' "C:\x.mpp"→"gone" precedes "c:\X.mpp"→"a", both collapse to the first, which is then
            ' dropped, so the path ends up unmapped instead of falling back to "a".
            ProjectMappings = ProjectMappings _
                .Where(Function(m) m IsNot Nothing AndAlso
                                   Not String.IsNullOrWhiteSpace(m.ProjectFile) AndAlso
                                   Not String.IsNullOrWhiteSpace(m.ProfileId)) _
                .GroupBy(Function(m) m.ProjectFile, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(g) g.First()) _
                .Where(Function(m) Profiles.Any(Function(p) String.Equals(p.ProfileId, m.ProfileId, StringComparison.OrdinalIgnoreCase))) _
                .ToList()

            ' A blank selection is left as it is. Only a non-blank id with no matching profile is
            ' cleared.
            If Not String.IsNullOrWhiteSpace(SelectedProfileId) AndAlso
               Not Profiles.Any(Function(p) String.Equals(p.ProfileId, SelectedProfileId, StringComparison.OrdinalIgnoreCase)) Then
                SelectedProfileId = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Expects Profiles to be non-null, as the initializer or Normalize guarantees. Matching is
        ''' case-insensitive, and blank input gives Nothing.
        ''' </summary>
        Public Function TryGetById(profileId As String) As ConnectionProfile
            If String.IsNullOrWhiteSpace(profileId) Then Return Nothing
            Return Profiles.FirstOrDefault(Function(p) String.Equals(p.ProfileId, profileId, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Upsert(profile As ConnectionProfile)
            ' Normalizing first makes the lookup use the same id form that will be stored.
            profile.Normalize()
            Dim existing = TryGetById(profile.ProfileId)
            If existing Is Nothing Then
                Profiles.Add(profile)
            Else
                ' Replacing in place keeps the profile's position in the list, and with it its
                ' precedence in Normalize's deduplication.
                Dim idx = Profiles.IndexOf(existing)
                Profiles(idx) = profile
            End If
        End Sub

        ''' <summary>
        ''' Returns the stored id even if that profile has since vanished, so callers should resolve
        ''' it with TryGetById.
        ''' </summary>
        Public Function TryGetMappedProfileId(projectFile As String) As String
            Dim canon = CanonicalizeProjectFile(projectFile)
            If String.IsNullOrWhiteSpace(canon) OrElse ProjectMappings Is Nothing Then Return Nothing

            Dim hit = ProjectMappings.FirstOrDefault(Function(m) m IsNot Nothing AndAlso String.Equals(m.ProjectFile, canon, StringComparison.OrdinalIgnoreCase))
            Return If(hit Is Nothing, Nothing, hit.ProfileId)
        End Function

        Public Sub SetProjectMapping(projectFile As String, profileId As String)
            Dim canon = CanonicalizeProjectFile(projectFile)
            If String.IsNullOrWhiteSpace(canon) Then Return

            If ProjectMappings Is Nothing Then ProjectMappings = New List(Of ProjectProfileMapping)()

            Dim existing = ProjectMappings.FirstOrDefault(Function(m) m IsNot Nothing AndAlso String.Equals(m.ProjectFile, canon, StringComparison.OrdinalIgnoreCase))
            ' A blank profileId means "unmap this project" rather than storing an empty id, which
            ' Normalize would drop anyway.
            If String.IsNullOrWhiteSpace(profileId) Then
                If existing IsNot Nothing Then ProjectMappings.Remove(existing)
                Return
            End If

            If existing Is Nothing Then
                ' Stores the canonical path and trimmed id, the same form Normalize produces, so
                ' later lookups match without renormalizing.
                ProjectMappings.Add(New ProjectProfileMapping With {.ProjectFile = canon, .ProfileId = profileId.Trim()})
            Else
                existing.ProfileId = profileId.Trim()
            End If
        End Sub

        ''' <summary>
        ''' Only rooted paths are resolved, e.g. "C:\a\..\b.mpp" becomes "C:\b.mpp". Relative or
        ''' invalid paths come back trimmed, and blank input gives String.Empty.
        ''' </summary>
        Public Shared Function CanonicalizeProjectFile(projectFile As String) As String
            If String.IsNullOrWhiteSpace(projectFile) Then Return String.Empty
            Dim s = projectFile.Trim()
            Try
                If System.IO.Path.IsPathRooted(s) Then
                    Return System.IO.Path.GetFullPath(s)
                End If
            Catch
                ' Ignore invalid paths.
            End Try
            Return s
        End Function
    End Class
End Namespace
