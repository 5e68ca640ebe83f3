' Appends one pipe-delimited line per quote import to QuoteImportAudit.log in the working folder.
' Each line holds the UTC timestamp, status, Windows user, quote path, quote id, line count and
' message. Nothing is written when no working folder is set, and any error is swallowed, so Record
' never throws.
Option Explicit On
Imports System.IO

Public Class QuoteImportAuditService
    Private Const AuditFileName As String = "QuoteImportAudit.log"

    Public Sub Record(status As String, quotePath As String, quoteId As String, lineCount As Integer, Optional message As String = "")
        Try
            Dim folder As String = Globals.ThisAddIn.WorkingFolder
            If String.IsNullOrWhiteSpace(folder) Then Exit Sub

            Directory.CreateDirectory(folder)
            Dim auditPath As String = Path.Combine(folder, AuditFileName)
            Dim userName As String = Environment.UserName
            ' The round-trip "o" form of UTC time ends in Z and parses back exactly, whatever the
            ' machine's culture.
            Dim timestamp As String = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)
            Dim sanitizedMessage As String = Sanitize(message)
            Dim sanitizedQuotePath As String = Sanitize(quotePath)
            Dim sanitizedQuoteId As String = Sanitize(quoteId)
            Dim line As String = String.Join("|", {
                timestamp,
                Sanitize(status),
                Sanitize(userName),
                sanitizedQuotePath,
                sanitizedQuoteId,
                lineCount.ToString(Globalization.CultureInfo.InvariantCulture),
                sanitizedMessage
            })

            File.AppendAllText(auditPath, line & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pipes become slashes and CR or LF become spaces, so a path or message can't add columns or
    ''' lines. Nothing or empty gives an empty field.
    ''' </summary>
    Private Function Sanitize(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("|", "/").Replace(Microsoft.VisualBasic.vbCr, " ").Replace(Microsoft.VisualBasic.vbLf, " ").Trim()
    End Function
End Class
