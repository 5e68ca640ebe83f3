' Defines the contract every document backend implements: check-out, check-in, undo, download,
' upload and version listing by document ID, plus file-URL resolution. The Boolean results report
' whether the operation succeeded.
Namespace DocumentProviders
Public Interface IDocumentProvider
    Function CheckOut(docId As String, user As String) As Boolean
    Function CheckIn(docId As String, user As String, localPath As String, comment As String) As Boolean
    Function UndoCheckOut(docId As String, user As String) As Boolean
    Function Download(docId As String, targetPath As String) As Boolean
    Function UploadNewVersion(docId As String, localPath As String) As Boolean
    Function GetVersions(docId As String) As List(Of DocumentVersion)
    Function GetFileUrl(fileName As String) As String
End Interface
End Namespace
