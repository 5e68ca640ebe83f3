' Holds the page and attachment IDs that locate a Confluence attachment.
Namespace DocumentProviders
Public Class ConfluenceRef
    Public Property PageId As String
    Public Property AttachmentId As String
    Public Property FullUrl As String
End Class
End Namespace
