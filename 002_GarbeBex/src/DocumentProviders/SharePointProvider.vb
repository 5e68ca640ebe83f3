' Carries out SharePoint document operations by resolving each document URL to an SPFileRef and
' routing the call to a Graph engine or a classic engine. Every operation starts with a fresh
' resolution. The CapabilityMatrix built in the constructor decides which engine is tried first
' and whether the other is tried after a False result. Check-out and upload try Graph first and
' then classic, check-in tries classic first and then Graph, undo uses only classic, download uses
' only Graph, and version history picks one engine without falling back.
Imports System.Collections.Generic

Namespace DocumentProviders

    Public Class SharePointProvider
        Implements IDocumentProvider

        Private ReadOnly graphEngine As GraphEngine
        Private ReadOnly classicEngine As ClassicEngine
        Private ReadOnly capabilities As CapabilityMatrix
        Private ReadOnly token As String
        Private ReadOnly siteUrl As String
        ''' <summary>
        ''' Base location used by GetFileUrl; it plays no part in resolution or in the engines.
        ''' </summary>
        Private ReadOnly fileUrl As String

        Public Sub New(accessToken As String, siteUrl As String, fileUrl As String)
            Me.token = accessToken
            Me.siteUrl = siteUrl
            Me.fileUrl = fileUrl

            Me.graphEngine = New GraphEngine(token)
            ' siteUrl goes only to the classic engine; Graph calls address the file by the ids
            ' that the resolver finds.
            Me.classicEngine = New ClassicEngine(token, siteUrl)
            ' Both engines carry every operation (Graph has no undo of a check-out); the preferences
            ' pick the route each operation tries first.
            Me.capabilities = New CapabilityMatrix With {
                .GraphCheckoutSupported = True, .GraphCheckinSupported = True, .GraphUploadSupported = True,
                .GraphVersionHistorySupported = True, .ClassicCheckoutSupported = True, .ClassicCheckinSupported = True,
                .ClassicUndoCheckoutSupported = True, .ClassicUploadSupported = True, .ClassicVersionHistorySupported = True,
                .PreferGraphForCheckout = True, .PreferGraphForUpload = True, .PreferGraphForVersionHistory = True,
                .PreferClassicForCheckin = True}
        End Sub

        ' -------------------------------------------------------
        '  Resolve full URL → SPFileRef
        ' -------------------------------------------------------
        Private Function ResolveFileRef(docId As String) As SPFileRef
            ' A new resolver on each call means every operation repeats the site, drives and item
            ' lookups; nothing is cached between calls.
            Dim resolver As New SPFileRefResolver(token)
            Return resolver.Resolve(docId)
        End Function

        ' -------------------------------------------------------
        '  Capability‑driven routing
        ' -------------------------------------------------------

        Public Function CheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.CheckOut
            Dim fileRef As SPFileRef = ResolveFileRef(docId)

            ' Prefer Graph 
            If capabilities.PreferGraphForCheckout AndAlso capabilities.GraphCheckoutSupported Then
                If graphEngine.CheckOut(fileRef) Then Return True
            End If
            If capabilities.ClassicCheckoutSupported Then
                If classicEngine.CheckOut(fileRef) Then Return True
            End If

            ' Reached when every permitted engine returned False, so callers get True or an
            ' exception, never False.
            Throw New NotSupportedException("Checkout is not supported by this SharePoint tenant.")
        End Function

        Public Function CheckIn(docId As String, user As String, localPath As String, comment As String) As Boolean Implements IDocumentProvider.CheckIn
            Dim fileRef As SPFileRef = ResolveFileRef(docId)

            ' Prefer Classic
            If capabilities.PreferClassicForCheckin AndAlso capabilities.ClassicCheckinSupported Then
                ' Classic is tried first; a False result falls through to Graph with the same
                ' comment.
                If classicEngine.CheckIn(fileRef, comment, 0) Then Return True
            End If

            If capabilities.GraphCheckinSupported Then
                If graphEngine.CheckIn(fileRef, comment) Then Return True
            End If

            Throw New NotSupportedException("Check-in is not supported by this SharePoint tenant.")
        End Function

        Public Function UndoCheckOut(docId As String, user As String) As Boolean Implements IDocumentProvider.UndoCheckOut
            Dim fileRef As SPFileRef = ResolveFileRef(docId)

            If capabilities.ClassicUndoCheckoutSupported Then
                ' Returns the classic result directly, so False is possible here, unlike check-out
                ' and check-in.
                Return classicEngine.UndoCheckOut(fileRef)
            End If

            Throw New NotSupportedException("Undo checkout is not supported by this SharePoint tenant.")
        End Function

        Public Function UploadNewVersion(docId As String, localPath As String) As Boolean Implements IDocumentProvider.UploadNewVersion
            Dim fileRef As SPFileRef = ResolveFileRef(docId)

            If capabilities.PreferGraphForUpload AndAlso capabilities.GraphUploadSupported Then
                If graphEngine.UploadNewVersion(fileRef, localPath) Then Return True
            End If
            If capabilities.ClassicUploadSupported Then
                If classicEngine.UploadNewVersion(fileRef, localPath) Then Return True
            End If

            Throw New NotSupportedException("Upload is not supported by this SharePoint tenant.")
        End Function

        Public Function Download(docId As String, targetPath As String) As Boolean Implements IDocumentProvider.Download
            Dim fileRef As SPFileRef = ResolveFileRef(docId)
            ' There is no capability check or fallback: Graph is the only route for downloads.
            Return graphEngine.Download(fileRef, targetPath)
        End Function

        Public Function GetVersions(docId As String) As List(Of DocumentVersion) Implements IDocumentProvider.GetVersions
            Dim fileRef As SPFileRef = ResolveFileRef(docId)
            If capabilities.PreferGraphForVersionHistory AndAlso capabilities.GraphVersionHistorySupported Then
                ' When Graph is preferred, its result is returned as it is and classic is never
                ' consulted, even for an empty list. The throw below is reached only when neither
                ' branch applies.
                Return graphEngine.GetVersions(fileRef)
            Else
                If capabilities.ClassicVersionHistorySupported Then
                    Return classicEngine.GetVersions(fileRef)
                End If
            End If

            Throw New NotSupportedException("Version history is not supported by this SharePoint tenant.")
        End Function

        Public Function GetFileUrl(fileName As String) As String Implements IDocumentProvider.GetFileUrl
            If String.IsNullOrWhiteSpace(fileName) Then
                ' A blank name returns the base URL itself, which may also be Nothing.
                Return fileUrl
            End If

            If String.IsNullOrWhiteSpace(fileUrl) Then
                Return Nothing
            End If

            ' Trailing slashes are trimmed first, so a base of docs/lib/ with a.docx gives
            ' docs/lib/a.docx without a doubled slash.
            Return $"{fileUrl.TrimEnd("/"c)}/{fileName}"
        End Function

    End Class

End Namespace
