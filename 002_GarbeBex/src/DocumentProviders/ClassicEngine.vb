' Drives the classic SharePoint REST API to check files out and in, undo a check-out, upload or
' download content, and list versions, with each file addressed by its server-relative URL. Every
' request goes through Exec, which adds the bearer token. Write calls also add a form digest that
' GetDigest fetches from /_api/contextinfo and caches per instance. All calls block on .Result,
' and failures come back as False or an empty list rather than as exceptions.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

Namespace DocumentProviders
Public Class ClassicEngine
    ''' <summary>
    ''' Shared by all instances, so the token is set on each request in Exec and not in the default
    ''' headers. That lets engines holding different tokens use the same client.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient()
    Private ReadOnly http As HttpCore
    Private ReadOnly accessToken As String
    Private ReadOnly site As String
    ''' <summary>
    ''' Cached form digest and its UTC expiry. They stay Nothing and MinValue until the first write
    ''' call.
    ''' </summary>
    Private digest As String
    Private digestExpiry As DateTime

    Public Sub New(token As String, siteUrl As String)
        http = New HttpCore(token)
        accessToken = token
        site = siteUrl.TrimEnd("/"c)
    End Sub

    ''' <summary>
    ''' Reuses the cached digest until its expiry and otherwise asks the server for a new one. With
    ''' FormDigestTimeoutSeconds = 1800 the expiry is set to now + 1740 s, so a digest is renewed a
    ''' minute before the server would reject it. A response without d.GetContextWebInformation
    ''' makes GetProperty throw KeyNotFoundException.
    ''' </summary>
    Private Function GetDigest() As String
        If digest IsNot Nothing AndAlso DateTime.UtcNow < digestExpiry Then
            Return digest
        End If

        Dim resp = http.Post($"{site}/_api/contextinfo")
        Dim jsonStr = resp.Content.ReadAsStringAsync().Result

        Using doc = JsonDocument.Parse(jsonStr)
            Dim root = doc.RootElement.GetProperty("d").GetProperty("GetContextWebInformation")
            digest = root.GetProperty("FormDigestValue").GetString()
            digestExpiry = DateTime.UtcNow.AddSeconds(root.GetProperty("FormDigestTimeoutSeconds").GetInt32() - 60)
        End Using

        Return digest
    End Function

    ''' <summary>
    ''' Builds and sends one request but does not check its status, so each caller decides from
    ''' IsSuccessStatusCode. A digest is only fetched when needsDigest is True, which the GET calls
    ''' leave off.
    ''' </summary>
    Private Function Exec(method As HttpMethod, rel As String,
                          Optional body As Byte() = Nothing,
                          Optional needsDigest As Boolean = False) As HttpResponseMessage

        Dim req = New HttpRequestMessage(method, $"{site}{rel}")
        req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
        If needsDigest Then req.Headers.Add("X-RequestDigest", GetDigest())
        If body IsNot Nothing Then req.Content = New ByteArrayContent(body)

        Return client.SendAsync(req).Result
    End Function

    ' ServerRelativeUrl is already percent-escaped (Uri.AbsolutePath), so only the OData quote is
    ' doubled.
    Private Shared Function EscapePath(p As String) As String
        Return p.Replace("'", "''")
    End Function

    Public Function CheckOut(f As SPFileRef) As Boolean
        ' EscapePath doubles single quotes inside the OData string literal, e.g.
        ' /sites/a/O'Neil.docx becomes /sites/a/O''Neil.docx.
        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/CheckOut()"
        Return Exec(HttpMethod.Post, rel, needsDigest:=True).IsSuccessStatusCode
    End Function

    ''' <summary>
    ''' versionType goes into checkintype as a plain number.
    ''' </summary>
    Public Function CheckIn(f As SPFileRef, comment As String, versionType As Integer) As Boolean
        ' Doubling quotes keeps the comment inside its literal, e.g. it's ok becomes it''s ok.
        Dim encodedComment = comment.Replace("'", "''") ' SharePoint single quote escaping
        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/CheckIn(comment='{encodedComment}', checkintype={versionType})"
        Return Exec(HttpMethod.Post, rel, needsDigest:=True).IsSuccessStatusCode
    End Function

    Public Function UndoCheckOut(f As SPFileRef) As Boolean
        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/UndoCheckOut()"
        Return Exec(HttpMethod.Post, rel, needsDigest:=True).IsSuccessStatusCode
    End Function

    Public Function UploadNewVersion(f As SPFileRef, path As String) As Boolean
        ' Bad input throws here instead of returning False, so callers must handle both outcomes.
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Throw New ArgumentException("Upload path is invalid or file does not exist.", NameOf(path))

        ' $value addresses the raw file content, and a PUT to it replaces the bytes as a new
        ' version.
        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/$value"
        Return Exec(HttpMethod.Put, rel, File.ReadAllBytes(path), needsDigest:=True).IsSuccessStatusCode
    End Function

    Public Function Download(f As SPFileRef, target As String) As Boolean
        If String.IsNullOrWhiteSpace(target) Then Throw New ArgumentException("Target path is invalid.", NameOf(target))

        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/$value"
        ' A GET needs no digest, so none is fetched.
        Dim resp = Exec(HttpMethod.Get, rel)

        If Not resp.IsSuccessStatusCode Then Return False

        ' Loads the whole body into memory and overwrites any existing file at target.
        File.WriteAllBytes(target, resp.Content.ReadAsByteArrayAsync().Result)
        Return True
    End Function


    ''' <summary>
    ''' A failed request also returns an empty list, so an empty result does not tell "no versions"
    ''' apart from "error". Only Id, Label, LastModified and LastModifiedBy are filled. ID is taken
    ''' as raw JSON text, so 512 becomes "512". Created is parsed with DateTime.Parse under the
    ''' current culture.
    ''' </summary>
    Public Function GetVersions(f As SPFileRef) As List(Of DocumentVersion)
        Dim rel = $"/_api/web/getfilebyserverrelativeurl('{EscapePath(f.ServerRelativeUrl)}')/versions"
        Dim resp = Exec(HttpMethod.Get, rel)
        If Not resp.IsSuccessStatusCode Then
            Return New List(Of DocumentVersion)()
        End If

        Dim jsonStr = resp.Content.ReadAsStringAsync().Result
        Dim versions As New List(Of DocumentVersion)()

        Using doc = JsonDocument.Parse(jsonStr)
            Dim results = doc.RootElement.GetProperty("d").GetProperty("results")

            For Each elem In results.EnumerateArray()
                Dim docVersion As New DocumentVersion() With {
                .Id = elem.GetProperty("ID").GetRawText(),
                .Label = elem.GetProperty("VersionLabel").GetString(),
                .LastModified = DateTime.Parse(elem.GetProperty("Created").GetString()),
                .LastModifiedBy = elem.GetProperty("CreatedBy").GetProperty("Title").GetString()
            }
                versions.Add(docVersion)
            Next
        End Using

        Return versions
    End Function
End Class
End Namespace
