' Wraps Box REST calls for one file id: locking and unlocking with a PUT on the file resource,
' uploading new content to the upload host, downloading content to disk and listing versions.
' Every call goes through the single HttpCore built from the constructor's token, so all requests
' share that token. Lock, Unlock and UploadNewVersion report only whether the status code was a
' success. Download and GetVersions turn any exception into False or an empty list.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Net.Http

Namespace DocumentProviders


Public Class BoxEngine
    Private ReadOnly http As HttpCore
    Private ReadOnly baseUrl As String = "https://api.box.com/2.0"

    Public Sub New(token As String)
        http = New HttpCore(token)
    End Sub

    Public Function Lock(fileId As String) As Boolean

        Dim url As String = $"{baseUrl}/files/{fileId}"
        ' Setting a lock object on the file is what locks it; Unlock sends the same PUT with lock
        ' set to null.
        Dim body As String = "{""lock"":{""type"":""lock""}}"

        Dim response = http.Put(url, Encoding.UTF8.GetBytes(body))
        Return response.IsSuccessStatusCode
    End Function

    Public Function Unlock(fileId As String) As Boolean

        Dim url As String = $"{baseUrl}/files/{fileId}"
        Dim body As String = "{""lock"":null}"

        Dim response = http.Put(url, Encoding.UTF8.GetBytes(body))
        Return response.IsSuccessStatusCode
    End Function

    Public Function UploadNewVersion(fileId As String,
                                 path As String) As Boolean

        ' File content goes to Box's upload host, as a multipart form whose "file" part holds it.
        Dim url As String = $"https://upload.box.com/api/2.0/files/{fileId}/content"

        ' The whole file is read into memory, and a missing path throws here instead of returning
        ' False.
        Dim data As Byte() = File.ReadAllBytes(path)

        Using content As New Net.Http.MultipartFormDataContent()
            content.Add(New Net.Http.ByteArrayContent(data), "file", IO.Path.GetFileName(path))
            Using response = http.Post(url, content)

                Return response.IsSuccessStatusCode
            End Using
        End Using
    End Function

    Public Function Download(fileId As String, target As String) As Boolean
        Dim url As String = $"{baseUrl}/files/{fileId}/content"

        Try
            ' Any failure, in the request or in writing the target, is reported as False;
            ' WriteAllBytes replaces an existing target file.
            Dim data As Byte() = http.GetBytes(url)
            IO.File.WriteAllBytes(target, data)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetVersions(fileId As String) _
                                As List(Of DocumentVersion)

        Dim url As String = $"{baseUrl}/files/{fileId}/versions"
        Dim versions As New List(Of DocumentVersion)

        ' A missing property, a value that is not a JSON string or an unparsable date throws, and
        ' the catch then returns a new empty list instead of the versions gathered so far.
        Try
            Using doc = http.GetJson(url)
                Dim entries = doc.RootElement.GetProperty("entries")
                For Each v In entries.EnumerateArray()
                    versions.Add(New DocumentVersion With {
                .Id = v.GetProperty("id").GetString(),
                .Label = v.GetProperty("version_number").GetString(),
                .LastModified = DateTime.Parse(
                                  v.GetProperty("modified_at").GetString()),
                .LastModifiedBy = v.GetProperty("modified_by") _
                                  .GetProperty("name").GetString()
            })
                Next
            End Using
            Return versions
        Catch
            Return New List(Of DocumentVersion)()
        End Try
    End Function
End Class
End Namespace
