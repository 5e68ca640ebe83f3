' Keeps document edit locks as a key-to-user map that is written to a JSON file after each change,
' so locks survive a restart. Each public method derives the key through KeyFor before taking
' syncObj, then reads or changes the map under that lock. TryLock and Unlock rewrite the whole
' file through Save while they still hold the lock.
Imports System.IO
Imports System.Text.Json

Namespace DocumentProviders

    Public Class JsonLockStore
        Implements ILocalLockStore

        ''' <summary>
        ''' The path is relative, so the file lives in the process's current working directory.
        ''' </summary>
        Private ReadOnly path As String = "locks.json"
        Private ReadOnly locks As Dictionary(Of String, String)
        Private ReadOnly syncObj As New Object

        Public Sub New()
            If File.Exists(path) Then
                Dim json = File.ReadAllText(path)
                locks = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(json)
                ' A file that contains the JSON literal null deserializes to Nothing, which is
                ' replaced here by an empty map so that later ContainsKey calls work.
                If locks Is Nothing Then locks = New Dictionary(Of String, String)
            Else
                locks = New Dictionary(Of String, String)
            End If
        End Sub

        ''' <summary>
        ''' Writes the full map on every change; both callers hold syncObj, so two writes cannot
        ''' interleave.
        ''' </summary>
        Private Sub Save()
            Dim json = JsonSerializer.Serialize(locks)
            File.WriteAllText(path, json)
        End Sub

        Public Function TryLock(doc As Object, user As String) As Boolean Implements ILocalLockStore.TryLock
            Dim key = KeyFor(doc)

            SyncLock syncObj
                ' Locks are not reentrant: a second TryLock by the user who already holds the key
                ' also returns False.
                If locks.ContainsKey(key) Then Return False
                locks(key) = user
                Save()
                Return True
            End SyncLock
        End Function

        Public Function Unlock(doc As Object) As Boolean Implements ILocalLockStore.Unlock
            Dim key = KeyFor(doc)

            SyncLock syncObj
                ' The entry is removed whoever owns it; False means there was no lock to remove.
                If Not locks.ContainsKey(key) Then Return False
                locks.Remove(key)
                Save()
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
                Return Nothing
            End SyncLock
        End Function

        ' -------------------------------------------------------
        '  Central key derivation — the ONLY source of truth
        ' -------------------------------------------------------
        Private Function KeyFor(doc As Object) As String
            ' Keys are FullUrl strings, which the dictionary compares case-sensitively, so two
            ' references with the same FullUrl share one lock. Any other type throws before
            ' syncObj is taken.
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
