' Holds one entry of a document's version history; Created may be absent.
Namespace DocumentProviders

    Public Class DocumentVersion
        Public Property VersionId As String
        Public Property Label As String
        Public Property Created As DateTime?
        Public Property Comment As String
    End Class

End Namespace
