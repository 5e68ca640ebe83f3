' Holds the Box file id that BoxProvider hands to BoxEngine.
Namespace DocumentProviders

Public Class BoxRef
    Public Property FileId As String
    Public Property FullUrl As String
End Class
End Namespace
