' Holds document edit locks in a process-local key-to-user map that is lost when the instance goes
' away. Each public method derives the key with KeyFor outside syncObj, then checks or changes the
' map under that lock, so a check and the write that follows it happen as one step.
Imports System.Collections.Generic

Namespace DocumentProviders

    Public Class MemoryLockStore
        Implements ILocalLockStore

        Private ReadOnly locks As New Dictionary(Of String, String)
        Private ReadOnly syncObj As New Object

        Public Function TryLock(doc As Object, user As String) As Boolean Implements ILocalLockStore.TryLock
            Dim key = KeyFor(doc)

            SyncLock syncObj
                ' Locks are not reentrant: the same user locking twice still gets False.
                If locks.ContainsKey(key) Then Return False
                locks(key) = user
                Return True
            End SyncLock
        End Function

        Public Function Unlock(doc As Object) As Boolean Implements ILocalLockStore.Unlock
            Dim key = KeyFor(doc)

            SyncLock syncObj
                ' Removes the entry regardless of its owner; returns False only when the key has
                ' no lock.
                If Not locks.ContainsKey(key) Then Return False
                locks.Remove(key)
                Return True
            End SyncLock
        End Function

        Public Function IsLocked(doc As Object) As Boolean Implements ILocalLockStore.IsLocked
            Dim key = KeyFor(doc)
            SyncLock syncObj
                Return locks.ContainsKey(key)
            End SyncLock
        End Function

        Public Function IsLockedBy(doc As Object, user As String) As Boolean Implements ILocalLockStore.IsLockedBy
            Dim key = KeyFor(doc)

            SyncLock syncObj
                Return locks.ContainsKey(key) AndAlso locks(key) = user
            End SyncLock
        End Function

        Public Function GetLockOwner(doc As Object) As String Implements ILocalLockStore.GetLockOwner
            Dim key = KeyFor(doc)
            SyncLock syncObj
                If locks.ContainsKey(key) Then
                    Return locks(key)
                End If
                ' Returns Nothing when there is no lock. A lock stored with a Nothing user reads
                ' the same way, so use IsLocked to tell the two apart.
                Return Nothing
            End SyncLock
        End Function

        ' ------------------------------------------------------------
        '  Central key derivation — the ONLY source of truth
        ' ------------------------------------------------------------
        Private Function KeyFor(doc As Object) As String
            ' Keys are FullUrl values compared case-sensitively; an unsupported document type
            ' throws InvalidOperationException before any lock is taken.
            Select Case True
                Case TypeOf doc Is SPFileRef
                    Return DirectCast(doc, SPFileRef).FullUrl

                Case TypeOf doc Is BoxRef
                    Return DirectCast(doc, BoxRef).FullUrl

                Case TypeOf doc Is ConfluenceRef
                    Return DirectCast(doc, ConfluenceRef).FullUrl

                Case Else
                    Throw New InvalidOperationException("Unknown document type.")
            End Select
        End Function


    End Class

End Namespace
