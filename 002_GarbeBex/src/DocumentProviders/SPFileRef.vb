' Holds a SharePoint file's Graph identifiers and its URLs; FullUrl also serves as the key for
' local edit locks.
Namespace DocumentProviders

    Public Class SPFileRef
        Public Property DriveId As String
        Public Property ItemId As String
        Public Property SiteId As String
        Public Property WebId As String
        Public Property ServerRelativeUrl As String

        Public Property FileName As String
        Public Property FullUrl As String

    End Class

End Namespace
