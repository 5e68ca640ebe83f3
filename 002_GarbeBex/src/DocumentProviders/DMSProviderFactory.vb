' Chooses a document provider by the host of a file URL. It matches the lowercased host by
' substring, so contoso.sharepoint.com picks SharePoint, and the other two patterns pick Box or
' Confluence. Any other host throws NotSupportedException. The helper methods find an ID in the
' path segment that follows a marker segment.
Namespace DocumentProviders
Public Class DMSProviderFactory
    Public Shared Function Create(accessToken As String, fileUrl As String) As IDocumentProvider
        ' A relative or malformed URL makes the Uri constructor throw UriFormatException before
        ' any routing happens.
        Dim uri = New Uri(fileUrl)
        Dim host = uri.Host.ToLower()

        ' Route based on hostname patterns
        If host.Contains("sharepoint.com") Then
            ' Extract SharePoint site URL and reconstruct proper URL
            Dim siteUrl = $"{uri.Scheme}://{uri.Host}"
            Return New SharePointProvider(accessToken, siteUrl, fileUrl)
        ElseIf host.Contains("box.com") Then
            ' Extract Box file ID from URL path
            Dim fileId = ExtractBoxFileId(uri)
            ' Because the ID extraction above throws when the path has no "file" segment, a Box
            ' URL without one fails before the engine is created.
            Dim engine = New BoxEngine(accessToken)
            Return New BoxProvider(engine)
        ElseIf host.Contains("atlassian.net") Then
            ' Simple Confluence support: one URL per attachment (pageId:attachmentId)
            Dim baseUrl = $"{uri.Scheme}://{uri.Host}"
            ' For /wiki/spaces/S/pages/123/attachment/456 these yield 123 and 456. If either
            ' marker is missing, InvalidOperationException is thrown.
            Dim pageId = ExtractConfluencePageId(uri)
            Dim attachmentId = ExtractConfluenceAttachmentId(uri)

            Dim engine = New ConfluenceEngine(accessToken, baseUrl)

            Dim localLockStore As ILocalLockStore = Nothing

            Return New ConfluenceProvider(engine, localLockStore)
        Else
            Throw New NotSupportedException($"No provider available for URL: {fileUrl}")
        End If
    End Function
    Private Shared Function ExtractBoxFileId(uri As Uri) As String
        ' Box URLs typically: https://company.box.com/file/{fileId}
        Dim pathParts = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Array.IndexOf matches exactly and is case-sensitive, so "File" is not found, and the
        ' first occurrence wins.
        Dim fileIndex = Array.IndexOf(pathParts, "file")

        If fileIndex >= 0 AndAlso fileIndex + 1 < pathParts.Length Then
            Return pathParts(fileIndex + 1)
        End If

        Throw New InvalidOperationException("Unable to extract Box file ID.")
    End Function

    Private Shared Function ExtractConfluencePageId(uri As Uri) As String
        ' Confluence URLs typically: https://company.atlassian.net/wiki/spaces/.../pages/{pageId}/...
        Dim pathParts = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim pageIndex = Array.IndexOf(pathParts, "pages")

        If pageIndex >= 0 AndAlso pageIndex + 1 < pathParts.Length Then
            Return pathParts(pageIndex + 1)
        End If

        Throw New InvalidOperationException("Unable to extract Confluence page ID.")
    End Function
    Private Shared Function ExtractConfluenceAttachmentId(uri As Uri) As String
        ' Some Confluence links include the attachment ID directly in the URL
        Dim pathParts = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim attachmentIndex = Array.IndexOf(pathParts, "attachment")

        If attachmentIndex >= 0 AndAlso attachmentIndex + 1 < pathParts.Length Then
            Return pathParts(attachmentIndex + 1)
        End If

        Throw New InvalidOperationException("Unable to extract Confluence attachment ID.")
    End Function
End Class
End Namespace
