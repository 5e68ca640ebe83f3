Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

Namespace DocumentProviders
''' <summary>
''' Talks to the Confluence REST content API for page attachments, addressed by page ID and
''' attachment ID.
''' </summary>
Public Class ConfluenceEngine
    Private ReadOnly http As HttpCore
    Private ReadOnly baseUrl As String

    ''' <summary>
    ''' Initializes a new Confluence engine.
    ''' </summary>
    Public Sub New(token As String, baseUrl As String)
        Me.http = New HttpCore(token)
        Me.baseUrl = baseUrl.TrimEnd("/"c)
    End Sub

    ''' <summary>
    ''' Downloads an attachment to the local path.
    ''' </summary>
    ''' <param name="pageId">Confluence page ID.</param>
    ''' <param name="attachmentId">Attachment ID.</param>
    ''' <param name="target">Target path to save the file.</param>
    Public Function DownloadAttachment(pageId As String, attachmentId As String, target As String) As Boolean
        Dim url = $"{baseUrl}/rest/api/content/{pageId}/child/attachment/{attachmentId}/download"
        ' Any failure, including a non-success status raised by GetBytes or a write error, is
        ' reported as False rather than thrown.
        Try
            Dim bytes = http.GetBytes(url)
            File.WriteAllBytes(target, bytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads a new version of an attachment from the provided path.
    ''' </summary>
    ''' <param name="pageId">Confluence page ID.</param>
    ''' <param name="attachmentId">Attachment ID.</param>
    ''' <param name="path">Path to the new file version.</param>
    Public Function UploadNewVersion(pageId As String, attachmentId As String, path As String) As Boolean
        Dim url = $"{baseUrl}/rest/api/content/{pageId}/child/attachment/{attachmentId}/data"
        ' This method has no try block, so a missing or unreadable file throws from ReadAllBytes.
        Dim fileBytes = File.ReadAllBytes(path)
        Dim content = New MultipartFormDataContent()
        content.Add(New ByteArrayContent(fileBytes), "file", System.IO.Path.GetFileName(path))
        ' Confluence refuses a multipart post without this header.
        content.Headers.Add("X-Atlassian-Token", "no-check")

        Dim resp = http.Post(url, content)
        Return resp.IsSuccessStatusCode
    End Function

    ''' <summary>
    ''' Gets version history for an attachment.
    ''' </summary>
    ''' <param name="pageId">Confluence page ID.</param>
    ''' <param name="attachmentId">Attachment ID.</param>
    ''' <returns>List of DocumentVersion objects (may include basic metadata).</returns>
    Public Function GetAttachmentVersions(pageId As String, attachmentId As String) As List(Of DocumentVersion)
        Dim url = $"{baseUrl}/rest/api/content/{pageId}/child/attachment/{attachmentId}/version"
        Dim versions As New List(Of DocumentVersion)()

        ' Any request or parse failure returns an empty list, the same result as an attachment
        ' with no versions.
        Try
            Using doc = http.GetJson(url)
                For Each v In doc.RootElement.GetProperty("results").EnumerateArray()
                    ' number is a JSON number, so GetRawText gives its digits as text, for example
                    ' 3 becomes "3". The same text fills both Id and Label.
                    versions.Add(New DocumentVersion With {
                    .Id = v.GetProperty("number").GetRawText(),
                    .Label = v.GetProperty("number").GetRawText(),
                    .LastModified = DateTime.Parse(v.GetProperty("when").GetString()),
                    .LastModifiedBy = v.GetProperty("by").GetProperty("displayName").GetString()
                })
                Next
            End Using
        Catch ex As Exception
            Return New List(Of DocumentVersion)()
        End Try

        Return versions
    End Function
End Class
End Namespace
