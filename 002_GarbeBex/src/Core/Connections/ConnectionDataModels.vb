' Defines the data-contract shapes for connection profiles and for mapping project files to
' profiles. A ConnectionProfile owns one RepositoryConfiguration and a list of
' PlanningProviderConfiguration entries. Its Normalize method repairs missing IDs, names and child
' objects. Normalize also makes sure exactly one enabled provider is primary whenever any provider
' is enabled, so callers can run it after loading or editing a profile.
Imports System.Runtime.Serialization

Namespace Core.Connections

    <DataContract>
    Public Class ProjectProfileMapping

        ''' <summary>
        ''' Both members are serialized under these explicit camelCase names rather than the
        ''' property names.
        ''' </summary>
        <DataMember(Name:="projectFile")>
        Public Property ProjectFile As String

        <DataMember(Name:="profileId")>
        Public Property ProfileId As String
    End Class

    <DataContract>
    Public Class ConnectionProfile

        <DataMember(Order:=1)>
        Public Property ProfileId As String

        <DataMember(Order:=2)>
        Public Property ProfileName As String

        <DataMember(Order:=3)>
        Public Property IsDefault As Boolean

        <DataMember(Order:=4)>
        Public Property Repository As RepositoryConfiguration

        <DataMember(Order:=5)>
        Public Property PlanningProviders As List(Of PlanningProviderConfiguration)

        <DataMember(Order:=6)>
        Public Property CreatedUtc As Date

        <DataMember(Order:=7)>
        Public Property UpdatedUtc As Date

        <DataMember(Order:=8)>
        Public Property UseIncognitoBrowser As Boolean

        <DataMember(Order:=9)>
        Public Property ProjectOnlineMigrationMode As Boolean

        ''' <summary>
        ''' The constructor fills in the child objects and stamps both timestamps with the current
        ''' UTC time.
        ''' </summary>
        Public Sub New()
            Me.Repository = New RepositoryConfiguration()
            Me.PlanningProviders = New List(Of PlanningProviderConfiguration)()
            Me.CreatedUtc = Date.UtcNow
            Me.UpdatedUtc = Date.UtcNow
        End Sub

        ''' <summary>
        ''' Normalize can be called repeatedly, but each call refreshes UpdatedUtc even when nothing
        ''' else changed.
        ''' </summary>
        Public Sub Normalize()
            If String.IsNullOrWhiteSpace(Me.ProfileId) Then
                Me.ProfileId = Guid.NewGuid().ToString("N")
            End If

            If String.IsNullOrWhiteSpace(Me.ProfileName) Then
                Me.ProfileName = "New Profile"
            End If

            If Me.Repository Is Nothing Then
                Me.Repository = New RepositoryConfiguration()
            End If

            If Me.PlanningProviders Is Nothing Then
                Me.PlanningProviders = New List(Of PlanningProviderConfiguration)()
            End If

            ' Only providers that are both enabled and primary count here; a disabled provider's
            ' primary flag does not.
            Dim primaryCount As Integer = Me.PlanningProviders.Where(Function(p) p.IsPrimary AndAlso p.IsEnabled).Count()

            ' With no enabled primary, the first enabled provider in list order is promoted; if no
            ' provider is enabled, no flags change.
            If primaryCount = 0 AndAlso Me.PlanningProviders.Any(Function(p) p.IsEnabled) Then
                Me.PlanningProviders.First(Function(p) p.IsEnabled).IsPrimary = True
            ElseIf primaryCount > 1 Then
                ' With several enabled primaries, the first in list order wins. For example, with
                ' [A, B primary, C primary] all enabled, B stays primary and C is cleared.
                Dim firstPrimary As PlanningProviderConfiguration = Me.PlanningProviders.First(Function(p) p.IsPrimary AndAlso p.IsEnabled)

                ' Every other provider is cleared, including disabled ones.
                For Each provider In Me.PlanningProviders.Where(Function(p) p IsNot firstPrimary)
                    provider.IsPrimary = False
                Next
            End If

            Me.UpdatedUtc = Date.UtcNow
        End Sub

    End Class

    <DataContract>
    Public Class RepositoryConfiguration

        <DataMember(Order:=1)>
        Public Property ProviderType As RepositoryProviderType

        <DataMember(Order:=2)>
        Public Property CanonicalLocation As String

        <DataMember(Order:=3)>
        Public Property LocalWorkingDirectory As String

        <DataMember(Order:=4)>
        Public Property LocalCustomSolutionsPath As String

        <DataMember(Order:=5)>
        Public Property UserAccount As String

    End Class

    <DataContract>
    Public Class PlanningProviderConfiguration

        <DataMember(Order:=1)>
        Public Property ProviderType As PlanningProviderType

        <DataMember(Order:=2)>
        Public Property Name As String

        <DataMember(Order:=3)>
        Public Property IsEnabled As Boolean

        <DataMember(Order:=4)>
        Public Property IsPrimary As Boolean

        <DataMember(Order:=5)>
        Public Property Settings As Dictionary(Of String, String)

        ''' <summary>
        ''' Settings created here compare keys case-insensitively, so "credentialkey" finds
        ''' "CredentialKey". New providers start enabled.
        ''' </summary>
        Public Sub New()
            Me.Settings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Me.IsEnabled = True
        End Sub

    End Class

End Namespace
