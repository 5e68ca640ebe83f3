' Adapts ConfluenceEngine to IDocumentProvider, using document IDs of the form
' pageId:attachmentId. Check-out state is kept only in the injected ILocalLockStore. Check-in is
' allowed only when the caller holds that lock, and the lock is released only after the upload
' succeeds. Download, upload and version listing pass straight through to the engine without any
' lock check.
Namespace DocumentProviders
Public Class ConfluenceProvider
    Implements IDocumentProvider

    Private ReadOnly engine As ConfluenceEngine
    Private ReadOnly localState As ILocalLockStore
    Public Sub New(engine As ConfluenceEngine, localState As ILocalLockStore)
        Me.engine = engine
        Me.localState = localState
    End Sub
    ''' <summary>
    ''' "123:456" gives PageId 123 and AttachmentId 456. An ID without a colon throws
    ''' IndexOutOfRangeException, and parts after a second colon are ignored.
    ''' </summary>
    Private Function ResolveRef(docId As String) As ConfluenceRef
        Dim parts = docId.Split(":"c)
        Return New ConfluenceRef() With {.PageId = parts(0), .AttachmentId = parts(1)}
    End Function
    Public Function CheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.CheckOut
        Dim cRef As ConfluenceRef = ResolveRef(docId)
        ' Success depends only on the local lock; the server is not contacted.
        Return localState.TryLock(cRef, user)
    End Function
    Public Function CheckIn(docId As String, user As String, localPath As String, comment As String) As Boolean Implements IDocumentProvider.CheckIn
        Dim cRef = ResolveRef(docId)

        If Not localState.IsLockedBy(cRef, user) Then
            Return False
        End If

        Dim success = engine.UploadNewVersion(cRef.PageId, cRef.AttachmentId, localPath)
        ' A failed upload leaves the lock held, so the same user can retry the check-in.
        If success Then localState.Unlock(cRef)

        ' ConfluenceEngine does not support comment yet.
        Return success
    End Function
    Public Function UndoCheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.UndoCheckOut
        Dim cRef As ConfluenceRef = ResolveRef(docId)
        If Not localState.IsLockedBy(cRef, user) Then
            Return False
        End If
        Return localState.Unlock(cRef)
    End Function
    Public Function Download(docId As String, targetPath As String) As Boolean Implements IDocumentProvider.Download
        Dim cRef As ConfluenceRef = ResolveRef(docId)
        Return engine.DownloadAttachment(cRef.PageId, cRef.AttachmentId, targetPath)
    End Function
    ''' <summary>
    ''' Unlike CheckIn, this does not check the lock.
    ''' </summary>
    Public Function UploadNewVersion(docId As String, localPath As String) As Boolean Implements IDocumentProvider.UploadNewVersion
        Dim cRef = ResolveRef(docId)
        Return engine.UploadNewVersion(cRef.PageId, cRef.AttachmentId, localPath)
    End Function
    Public Function GetVersions(docId As String) As List(Of DocumentVersion) Implements IDocumentProvider.GetVersions
        Dim ref = ResolveRef(docId)
        Return engine.GetAttachmentVersions(ref.PageId, ref.AttachmentId)
    End Function

    ''' <summary>
    ''' Returns the name unchanged, or Nothing for null or whitespace input.
    ''' </summary>
    Public Function GetFileUrl(fileName As String) As String Implements IDocumentProvider.GetFileUrl
        If String.IsNullOrWhiteSpace(fileName) Then
            Return Nothing
        End If

        Return fileName
    End Function
End Class
End Namespace
