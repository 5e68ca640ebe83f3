' Appends one pipe-delimited line per Record call to ComponentCatalogImportAudit.log in the
' add-in's working folder. Each line holds the UTC time, status, Windows user, source path,
' imported and skipped counts, and a message. Nothing is written when no working folder is set,
' and any error while building or writing the line is swallowed, so Record never throws to its
' caller.
Option Explicit On
Imports System.IO

Public Class ComponentCatalogImportAuditService
    Private Const AuditFileName As String = "ComponentCatalogImportAudit.log"

    Public Sub Record(status As String, sourcePath As String, importedCount As Integer,
                      skippedCount As Integer, Optional message As String = "")
        Try
            Dim folder As String = Globals.ThisAddIn.WorkingFolder
            If String.IsNullOrWhiteSpace(folder) Then Exit Sub

            Directory.CreateDirectory(folder)
            Dim auditPath As String = Path.Combine(folder, AuditFileName)
            Dim userName As String = Environment.UserName
            ' The "o" round-trip format of UTC time ends in Z, so it reads the same on any machine
            ' and parses back exactly.
            Dim timestamp As String = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)
            Dim line As String = String.Join("|", {
                timestamp,
                Sanitize(status),
                Sanitize(userName),
                Sanitize(sourcePath),
                importedCount.ToString(Globalization.CultureInfo.InvariantCulture),
                skippedCount.ToString(Globalization.CultureInfo.InvariantCulture),
                Sanitize(message)
            })

            File.AppendAllText(auditPath, line & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps each value inside one column and one line. For example, "a|b" followed by CR LF and
    ''' "c" becomes "a/b  c". Nothing or empty becomes an empty field.
    ''' </summary>
    Private Function Sanitize(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("|", "/").Replace(Microsoft.VisualBasic.vbCr, " ").Replace(Microsoft.VisualBasic.vbLf, " ").Trim()
    End Function
End Class
