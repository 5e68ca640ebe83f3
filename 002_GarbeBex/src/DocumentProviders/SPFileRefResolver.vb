Imports System.Net.Http
Imports System.Text.Json
Imports System.IO

Namespace DocumentProviders

    ''' <summary>
    ''' Turns a full file URL into Graph identifiers with three requests that depend on each other
    ''' in order: site, then drives, then item.
    ''' </summary>
    Public Class SPFileRefResolver

        Private ReadOnly http As HttpCore

        Public Sub New(token As String)
            http = New HttpCore(token)
        End Sub

        ' -------------------------------------------------------
        '  Resolve a full SharePoint URL to Graph DriveId + ItemId
        ' -------------------------------------------------------
        Public Function Resolve(fullUrl As String) As SPFileRef
            ' Throws UriFormatException for a relative or malformed URL.
            Dim uri As New Uri(fullUrl)
            Dim host As String = uri.Host
            Dim serverRelative As String = uri.AbsolutePath.Trim("/"c)

            Dim fileRef As New SPFileRef With {
            .FullUrl = fullUrl,
            .FileName = Path.GetFileName(uri.LocalPath)
        }

            ' -------------------------------------------------------
            '  Step 1: Resolve SITE (full site URL — not subsite)
            ' -------------------------------------------------------
            Dim sitePath = ExtractSitePath(uri)
            '  "https://sharepoint.com/sites/<SITEPATH>"

            Dim siteUrl = $"https://graph.microsoft.com/v1.0/sites/{host}:/sites/{sitePath}"
            If String.IsNullOrEmpty(sitePath) Then
                siteUrl = RootOrTeamsSiteUrl(uri)
            End If
            ' Only the segment right after "sites" is used, so a URL inside a subsite resolves to
            ' its top-level site.
            Using siteJson As JsonDocument = http.GetJson(siteUrl)
                Dim siteRoot = siteJson.RootElement

                ' GetProperty throws KeyNotFoundException when the response lacks id or webId.
                fileRef.SiteId = siteRoot.GetProperty("id").GetString()
                fileRef.WebId = siteRoot.GetProperty("webId").GetString()
            End Using

            ' -------------------------------------------------------
            '  Step 2: Resolve DRIVE (library) from site path
            ' -------------------------------------------------------
            Dim drivesUrl = $"https://graph.microsoft.com/v1.0/sites/{fileRef.SiteId}/drives"
            Dim drive As JsonElement
            ' The drive is cloned because this JsonDocument is disposed at End Using, while step 3
            ' still reads the drive's name.
            Using drivesJson As JsonDocument = http.GetJson(drivesUrl)
                ' The library whose URL contains the file wins, otherwise Documents, otherwise the first drive
                drive = FindDriveByUrl(drivesJson.RootElement, uri).Clone()
                fileRef.DriveId = drive.GetProperty("id").GetString()
            End Using

            ' -------------------------------------------------------
            '  Step 3: Resolve ITEM inside the drive
            ' -------------------------------------------------------
            '  Graph expects: /drives/{driveId}/root:/{libraryRelativePath}
            Dim libraryRelative = ExtractLibraryRelativePath(uri, drive)

            ' The segments come from AbsolutePath, which keeps percent-escapes, so the path is
            ' sent in escaped form.
            Dim itemUrl = $"https://graph.microsoft.com/v1.0/drives/{fileRef.DriveId}/root:/{libraryRelative}"
            Using itemJson As JsonDocument = http.GetJson(itemUrl)
                Dim itemRoot = itemJson.RootElement

                fileRef.ItemId = itemRoot.GetProperty("id").GetString()
            End Using

            ' Store server-relative URL for classic API fallback
            fileRef.ServerRelativeUrl = uri.AbsolutePath

            Return fileRef
        End Function

        Private Function ExtractSitePath(uri As Uri) As String
            '  Returns something like:
            '  Given https://tenant.sharepoint.com/sites/PM/Mgmt Platform/Projects/_PROJECT/Project_Overview2.docx,
            '  This returns "PM"

            '  Step 1: Tokenize the uri path
            Dim segments As String() = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)

            '  Step 2: extract only the segment after the "sites/" segment
            '  ... segments.. {"sites", "PM", "Mgmt Platform", "Projects", ...}
            Dim siteIndex As Integer = Array.IndexOf(segments, "sites")
            ' Returns an empty string when there is no "sites" segment or nothing follows it.
            ' "sites" is matched case-sensitively.
            If siteIndex >= 0 AndAlso siteIndex + 1 < segments.Length Then
                Return segments(siteIndex + 1)
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' A site with no drives makes the final First call throw InvalidOperationException.
        ''' </summary>
        Private Function FindDriveForPath(drivesJson As JsonElement) As JsonElement
            Dim driveArray = drivesJson.GetProperty("value")

            '  Default to the Documents library
            For Each drive In driveArray.EnumerateArray()
                ' A drive without a name, or with a null name, never matches. The name comparison
                ' ignores case.
                If drive.TryGetProperty("name", Nothing) _
                AndAlso String.Equals(drive.GetProperty("name").GetString(),
                                      "Documents",
                                      StringComparison.OrdinalIgnoreCase) Then
                    Return drive
                End If
            Next

            ' Final fallback: first drive
            Return driveArray.EnumerateArray().First()
        End Function

        Private Function RootOrTeamsSiteUrl(uri As Uri) As String
            Dim segments As String() = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If segments.Length > 1 AndAlso segments(0) = "teams" Then
                Return $"https://graph.microsoft.com/v1.0/sites/{uri.Host}:/teams/{segments(1)}"
            End If
            Return $"https://graph.microsoft.com/v1.0/sites/{uri.Host}"
        End Function

        Private Function FindDriveByUrl(drivesJson As JsonElement, uri As Uri) As JsonElement
            Dim filePath As String = uri.AbsolutePath.TrimEnd("/"c) & "/"
            Dim best As JsonElement = Nothing
            Dim bestLength As Integer = -1
            For Each d In drivesJson.GetProperty("value").EnumerateArray()
                Dim drivePath As String = DriveUrlPath(d)
                If drivePath IsNot Nothing AndAlso drivePath.Length > bestLength AndAlso
                   filePath.StartsWith(drivePath & "/", StringComparison.OrdinalIgnoreCase) Then
                    best = d
                    bestLength = drivePath.Length
                End If
            Next
            Return If(bestLength >= 0, best, FindDriveForPath(drivesJson))
        End Function

        Private Function DriveUrlPath(drive As JsonElement) As String
            Dim webUrl As JsonElement
            If Not drive.TryGetProperty("webUrl", webUrl) OrElse webUrl.ValueKind <> JsonValueKind.String Then Return Nothing
            Dim driveUri As System.Uri = Nothing
            If Not System.Uri.TryCreate(webUrl.GetString(), UriKind.Absolute, driveUri) Then Return Nothing
            Return driveUri.AbsolutePath.TrimEnd("/"c)
        End Function

        Private Function ExtractLibraryRelativePath(uri As Uri, drive As JsonElement) As String
            '  Graph expects the path relative to the drive root.
            ' 
            '  Given  https://tenant.sharepoint.com/sites/PM/Mgmt Platform/Projects/_PROJECT/Project_Overview2.docx,
            '  This returns "_PROJECT/Project_Overview2.docx" when drive name matches "Projects"

            '  Step 1: Tokenize the uri path
            '  ... segments.. {"sites", "PM", "Mgmt Platform", "Projects", "_PROJECT", "Project_Overview2.docx"}
            Dim segments As String() = uri.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)

            Dim drivePath As String = DriveUrlPath(drive)
            If drivePath IsNot Nothing AndAlso uri.AbsolutePath.StartsWith(drivePath & "/", StringComparison.OrdinalIgnoreCase) Then
                Return uri.AbsolutePath.Substring(drivePath.Length + 1)
            End If

            '  Step 2: drives name must occur after "sites/" and the "/sites/SITENAME/" path
            Dim driveName As String = If(drive.TryGetProperty("name", Nothing),
                                         drive.GetProperty("name").GetString(), "")

            ' Takes the first segment equal to the drive name, ignoring case, so an earlier folder
            ' with the same name wins.
            Dim driveIndex As Integer = Array.FindIndex(segments,
                                                        Function(s) String.Equals(s, driveName, StringComparison.OrdinalIgnoreCase))

            If driveIndex >= 0 Then
                ' A URL ending at the drive segment gives an empty path.
                Return String.Join("/", segments.Skip(driveIndex + 1))
            End If

            '  Step 3: Fallback: assume the path after "sites/SITENAME/" is relative to drive
            Dim siteIndex As Integer = Array.IndexOf(segments, "sites")
            ' The library segment is kept. Example: {"sites","PM","Lib","a.docx"} gives
            ' "Lib/a.docx".
            If siteIndex >= 0 AndAlso siteIndex + 2 < segments.Length Then
                Return String.Join("/", segments.Skip(siteIndex + 2))
            End If

            '  Final fallback: use entire path
            Return String.Join("/", segments)
        End Function

    End Class

End Namespace
