' Adapts BoxEngine to IDocumentProvider by turning each document id into a BoxRef and forwarding
' to the matching engine call. Check-out maps to a Box lock, check-in to an upload followed by an
' unlock, and undo check-out to an unlock alone.
Imports System.Collections.Generic

Namespace DocumentProviders


Public Class BoxProvider
    Implements IDocumentProvider

    Private ReadOnly engine As BoxEngine

    Public Sub New(engine As BoxEngine)
        ' Constructor that accepts an instance of BoxEngine
        Me.engine = engine
    End Sub

    ''' <summary>
    ''' The document id is used as the Box file id unchanged; FullUrl is left unset.
    ''' </summary>
    Private Function ResolveRef(docId As String) As BoxRef
        Return New BoxRef With {.FileId = docId}
    End Function


    Public Function CheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.CheckOut
        Dim box = ResolveRef(docId)
        Return engine.Lock(box.FileId)
    End Function

    Public Function CheckIn(docId As String, user As String, localPath As String, comment As String) As Boolean Implements IDocumentProvider.CheckIn
        Dim box = ResolveRef(docId)
        Dim ok = engine.UploadNewVersion(box.FileId, localPath)
        ' Unlocking happens only after a successful upload, so a failed check-in leaves the file
        ' locked; the unlock result is ignored, and the return value reflects the upload alone.
        If ok Then engine.Unlock(box.FileId)
        Return ok
    End Function

    Public Function UndoCheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.UndoCheckOut
        Dim box = ResolveRef(docId)
        Return engine.Unlock(box.FileId)
    End Function

    Public Function Download(docId As String, targetPath As String) As Boolean Implements IDocumentProvider.Download
        Dim box = ResolveRef(docId)
        Return engine.Download(box.FileId, targetPath)
    End Function

    ' INTERFACE DEFINED IN IDocumentProvider
    Public Function UploadNewVersion(docId As String, localPath As String) As Boolean Implements IDocumentProvider.UploadNewVersion
        Dim box = ResolveRef(docId)
        Return engine.UploadNewVersion(box.FileId, localPath)
    End Function

    Function GetVersions(docId As String) As List(Of DocumentVersion) Implements IDocumentProvider.GetVersions
        Dim box = ResolveRef(docId)
        Return engine.GetVersions(box.FileId)
    End Function

    Function GetFileUrl(fileName As String) As String Implements IDocumentProvider.GetFileUrl
        ' A blank name yields Nothing; any other name is placed into the Box web path as given,
        ' without encoding.
        If String.IsNullOrWhiteSpace(fileName) Then Return Nothing
        Return $"https://app.box.com/file/{fileName}"
    End Function

End Class

End Namespace
