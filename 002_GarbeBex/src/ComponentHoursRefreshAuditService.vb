' Appends one pipe-delimited line per call to ComponentHoursRefreshAudit.log in the working
' folder, describing a ComponentTaskHoursProposal. Both methods write a UTC timestamp, a fixed tag
' in column two, the user, and the proposal's component and task, followed by sample size, median
' and average. The tag tells the two line shapes apart, since the CustomSolutions line carries
' three extra columns. Nothing is written for a Nothing proposal or an unset working folder, and
' write errors are swallowed, so neither method throws.
Option Explicit On
Imports System.IO

Friend Class ComponentHoursRefreshAuditService
    Private Const AuditFileName As String = "ComponentHoursRefreshAudit.log"

    Public Sub RecordAppliedChange(userName As String, sourceFolder As String,
                                   proposal As ComponentTaskHoursProposal)
        ' This check sits before the Try, so a missing proposal returns without touching the
        ' folder or the file.
        If proposal Is Nothing Then Exit Sub

        Try
            Dim folder As String = Globals.ThisAddIn.WorkingFolder
            If String.IsNullOrWhiteSpace(folder) Then Exit Sub

            Directory.CreateDirectory(folder)
            Dim auditPath As String = Path.Combine(folder, AuditFileName)
            Dim timestamp As String = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)
            ' Twelve columns: time, tag, user, id, component, task, current hours, proposed hours,
            ' sample size, median, average and source folder. Numbers use the invariant culture,
            ' so the log does not depend on the machine's locale.
            Dim line As String = String.Join("|", {
                timestamp,
                "ComponentCatalog",
                Sanitize(userName),
                proposal.ComponentId.ToString(Globalization.CultureInfo.InvariantCulture),
                Sanitize(proposal.ComponentName),
                Sanitize(proposal.TaskName),
                proposal.CurrentHours.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.ProposedHours.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.SampleSize.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.MedianHours.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.AverageHours.ToString(Globalization.CultureInfo.InvariantCulture),
                Sanitize(sourceFolder)
            })

            File.AppendAllText(auditPath, line & Environment.NewLine)
        Catch
        End Try
    End Sub

    Public Sub RecordAppliedCustomSolutionChange(userName As String, sourceFolder As String,
                                                 proposal As ComponentTaskHoursProposal,
                                                 customTaskId As Integer, customTaskName As String,
                                                 customWorkType As String,
                                                 previousTaskWork As Integer, updatedTaskWork As Integer)
        If proposal Is Nothing Then Exit Sub

        Try
            Dim folder As String = Globals.ThisAddIn.WorkingFolder
            If String.IsNullOrWhiteSpace(folder) Then Exit Sub

            Directory.CreateDirectory(folder)
            Dim auditPath As String = Path.Combine(folder, AuditFileName)
            Dim timestamp As String = DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture)
            ' The first eleven columns keep the catalog line's positions. Columns seven and eight
            ' hold the passed previous and updated task work instead of the proposal's hours. The
            ' line then adds the custom task id, name, work type and source folder, for fifteen
            ' columns in all.
            Dim line As String = String.Join("|", {
                timestamp,
                "CustomSolutions",
                Sanitize(userName),
                proposal.ComponentId.ToString(Globalization.CultureInfo.InvariantCulture),
                Sanitize(proposal.ComponentName),
                Sanitize(proposal.TaskName),
                previousTaskWork.ToString(Globalization.CultureInfo.InvariantCulture),
                updatedTaskWork.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.SampleSize.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.MedianHours.ToString(Globalization.CultureInfo.InvariantCulture),
                proposal.AverageHours.ToString(Globalization.CultureInfo.InvariantCulture),
                customTaskId.ToString(Globalization.CultureInfo.InvariantCulture),
                Sanitize(customTaskName),
                Sanitize(customWorkType),
                Sanitize(sourceFolder)
            })

            File.AppendAllText(auditPath, line & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pipes become slashes and CR or LF become spaces, so user text can't add columns or lines.
    ''' Nothing or empty gives an empty field.
    ''' </summary>
    Private Function Sanitize(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return value.Replace("|", "/").Replace(Microsoft.VisualBasic.vbCr, " ").Replace(Microsoft.VisualBasic.vbLf, " ").Trim()
    End Function
End Class
