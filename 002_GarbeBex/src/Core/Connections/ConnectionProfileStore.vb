' Persists the profile collection as one JSON file using DataContractJsonSerializer, and creates
' the folder and an empty collection file on first use.
Imports System.IO
Imports System.Runtime.Serialization.Json

Namespace Core.Connections
Public Class ConnectionProfileStore
    Private ReadOnly _filePath As String

    Public Sub New(filePath As String)
        _filePath = filePath
    End Sub

    ''' <summary>
    ''' Load calls this, so reading a missing file first writes an empty collection and then reads
    ''' it back.
    ''' </summary>
    Public Sub EnsureStoreExists()
        Dim dir = Path.GetDirectoryName(_filePath)
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If

        If Not File.Exists(_filePath) Then
            Save(New ConnectionProfileCollection())
        End If
    End Sub

    ''' <summary>
    ''' An empty or malformed file yields an empty collection; I/O errors go to the caller. Startup
    ''' then asks to create a profile, and the next Save overwrites the old file.
    ''' </summary>
    Public Function Load() As ConnectionProfileCollection
        EnsureStoreExists()

        Try
            ' FileShare.Read lets other readers open the file during the read but keeps writers
            ' out.
            Using stream As FileStream = New FileStream(_filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                If stream.Length = 0 Then
                    Return New ConnectionProfileCollection()
                End If

                Dim serializer As New DataContractJsonSerializer(GetType(ConnectionProfileCollection))
                Return DirectCast(serializer.ReadObject(stream), ConnectionProfileCollection)
            End Using
        Catch ex As IOException
            Throw
        Catch
            Return New ConnectionProfileCollection()
        End Try
    End Function

    Public Sub Save(model As ConnectionProfileCollection)
        Dim dir = Path.GetDirectoryName(_filePath)
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If

        ' FileMode.Create truncates any existing content, and FileShare.None keeps other readers
        ' and writers out until the stream closes.
        Using stream As FileStream = New FileStream(_filePath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim serializer As New DataContractJsonSerializer(GetType(ConnectionProfileCollection))
            serializer.WriteObject(stream, model)
            stream.Flush()
        End Using
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _filePath
        End Get
    End Property
End Class
End Namespace
