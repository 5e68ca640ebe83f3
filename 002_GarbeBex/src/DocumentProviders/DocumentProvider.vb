Imports System.Collections.Generic

Namespace DocumentProviders

    ' -----------------------------------------------------------------
    '  High‑level provider abstraction
    ' -----------------------------------------------------------------
    Public Interface IDocumentProvider
        ''' <summary>
        ''' SharePointProvider treats docId as a full file URL and resolves it again on every call.
        ''' </summary>
        Function CheckOut(docId As String, user As String) As Boolean
        Function CheckIn(docId As String, user As String, localPath As String, comment As String) As Boolean
        Function UndoCheckOut(docId As String, user As String) As Boolean

        Function UploadNewVersion(docId As String, localPath As String) As Boolean
        Function Download(docId As String, targetPath As String) As Boolean

        ''' <summary>
        ''' The SharePoint implementation throws NotSupportedException when no route is available
        ''' instead of returning an empty list.
        ''' </summary>
        Function GetVersions(docId As String) As List(Of DocumentVersion)
        Function GetFileUrl(fileName As String) As String

    End Interface

    ''' <summary>
    ''' The implementations shown accept only SPFileRef, BoxRef and ConfluenceRef, and throw
    ''' InvalidOperationException for any other document object.
    ''' </summary>
    Public Interface ILocalLockStore

        ' Attempts to lock a document. akin to checkout.
        ' Returns True if the lock was acquired, False otherwise.
        ' If True, document should be available for editing.
        ' If False, then exclusive edit lock has already been obtained.
        Function TryLock(doc As Object, user As String) As Boolean

        ' Unlocks a document. akin to undo check out.
        Function Unlock(doc As Object) As Boolean

        ' Returns True if the doc is locked
        Function IsLocked(doc As Object) As Boolean

        ' Returns True if the doc is locked by the user
        ' This is done by cross-referencing lock records with session user
        ' It is essential that the user is authenticated prior to calling this
        Function IsLockedBy(doc As Object, user As String) As Boolean

        ''' <summary>
        ''' Returns Nothing when the document is not locked.
        ''' </summary>
        Function GetLockOwner(doc As Object) As String

    End Interface


End Namespace
