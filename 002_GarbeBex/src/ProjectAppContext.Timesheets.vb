Partial Public NotInheritable Class ProjectAppContext

    ''' <summary>
    ''' The PM identity of the running ingestion cycle, set by RunTimesheetIngestionCycle before
    ''' the queue is processed.
    ''' </summary>
    Private _timesheetPmIdentity As String

    ''' <summary>
    ''' Queue callback: 001 hands over the claimed workbook in its processing folder and the sidecar
    ''' envelope, and the ingestion service authorises each row against the PM running the cycle.
    ''' </summary>
    Private Function ApplyTimesheetEnvelopeToProject(ByVal ingestionService As TimesheetSync.Core.TimesheetIngestionService,
                                                     ByVal workbookPath As String,
                                                     ByVal envelope As TimesheetSync.Core.TimesheetSubmissionEnvelope) As TimesheetSync.Core.TimesheetIngestionResult
        Return ingestionService.IngestSubmissionWorkbook(workbookPath, envelope, _timesheetPmIdentity)
    End Function
End Class
