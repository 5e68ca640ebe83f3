' Calls Microsoft Graph v1.0 drive-item endpoints to check files out and in, upload and download
' content, and list versions, addressing each file by the DriveId and ItemId of an SPFileRef.
' Requests go through HttpCore, which carries the bearer token. Server errors come back as False
' or an empty list. Only invalid local paths throw ArgumentException.
Imports System.Net.Http

Namespace DocumentProviders
Public Class GraphEngine
    Private ReadOnly http As HttpCore

    Public Sub New(token As String)
        http = New HttpCore(token)
    End Sub

    Public Function CheckOut(f As SPFileRef) As Boolean
        Dim url = $"https://graph.microsoft.com/v1.0/drives/{f.DriveId}/items/{f.ItemId}/checkout"
        ' An empty body makes HttpCore.Post send empty application/json content.
        Dim resp = http.Post(url, "")
        Return resp.IsSuccessStatusCode
    End Function

    Public Function CheckIn(f As SPFileRef, comment As String) As Boolean
        Dim url = $"https://graph.microsoft.com/v1.0/drives/{f.DriveId}/items/{f.ItemId}/checkin"
        ' Serializes to {"comment":"..."}, and a null comment gives {"comment":null}.
        Dim json = System.Text.Json.JsonSerializer.Serialize(New With {.comment = comment})
        Dim content = New StringContent(json, Text.Encoding.UTF8, "application/json")
        Return http.Post(url, content).IsSuccessStatusCode
    End Function

    Public Function UploadNewVersion(f As SPFileRef, path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) OrElse Not IO.File.Exists(path) Then Throw New ArgumentException("Upload path is invalid or file does not exist.", NameOf(path))

        Dim url = $"https://graph.microsoft.com/v1.0/drives/{f.DriveId}/items/{f.ItemId}/content"
        Dim bytes = IO.File.ReadAllBytes(path)
        ' Sends the whole file in one PUT to /content, which replaces the item's bytes.
        Return http.Put(url, bytes).IsSuccessStatusCode
    End Function

    Public Function Download(f As SPFileRef, target As String) As Boolean
        If String.IsNullOrWhiteSpace(target) Then Throw New ArgumentException("Target path is invalid.", NameOf(target))

        Dim url = $"https://graph.microsoft.com/v1.0/drives/{f.DriveId}/items/{f.ItemId}/content"
        Dim resp = http.Get(url)

        If Not resp.IsSuccessStatusCode Then Return False

        ' Buffers the full body and overwrites any existing file at target.
        IO.File.WriteAllBytes(target, resp.Content.ReadAsByteArrayAsync().Result)
        Return True
    End Function

    ''' <summary>
    ''' Graph version ids such as "1.0" fill both Id and Label. A version whose lastModifiedBy has
    ''' no user makes GetProperty throw. A failed request returns an empty list.
    ''' </summary>
    Public Function GetVersions(f As SPFileRef) As List(Of DocumentVersion)
        Dim url = $"https://graph.microsoft.com/v1.0/drives/{f.DriveId}/items/{f.ItemId}/versions"
        Dim resp = http.Get(url)
        If Not resp.IsSuccessStatusCode Then
            Return New List(Of DocumentVersion)()
        End If

        Dim jsonStr = resp.Content.ReadAsStringAsync().Result
        Dim versions As New List(Of DocumentVersion)()

        Using doc = System.Text.Json.JsonDocument.Parse(jsonStr)
            For Each v In doc.RootElement.GetProperty("value").EnumerateArray()
                Dim obj = New DocumentVersion With {
                .Id = v.GetProperty("id").GetString(),
                .Label = v.GetProperty("id").GetString(),
                .LastModified = DateTime.Parse(v.GetProperty("lastModifiedDateTime").GetString()),
                .LastModifiedBy = v.GetProperty("lastModifiedBy").GetProperty("user").GetProperty("displayName").GetString()
            }
                versions.Add(obj)
            Next
        End Using

        Return versions
    End Function
End Class
End Namespace
