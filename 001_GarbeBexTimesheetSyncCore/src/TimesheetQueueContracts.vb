''' <summary>
''' Defines the statuses and result shapes reported when queued timesheet workbooks are processed. A
''' TimesheetQueueResult describes one workbook and its sidecar file with a queue-level status. A
''' TimesheetIngestionResult collects one TimesheetTaskIngestionResult per task row and recounts its
''' row totals from that list on every read. TimesheetIngestionAuditRecord holds per-workbook audit
''' fields, all as strings, including a SHA-256 of the workbook.
''' </summary>
Public Enum TimesheetQueueStatus
	IngestedAndArchived
	FailedAndArchived
	SkippedInvalidEnvelope
	SkippedAlreadyClaimed
	PartiallyIngestedAndArchived
End Enum

Public Enum TimesheetTaskIngestionStatus
	Ingested
	RejectedUnauthorized
	RejectedValidation
End Enum

Public Class TimesheetTaskIngestionResult
	Public Property ProjectGuid As String
	Public Property ProjectName As String
	Public Property TaskGuid As String
	Public Property TaskId As String
	Public Property Status As TimesheetTaskIngestionStatus
	Public Property Message As String
End Class

Public Class TimesheetIngestionResult
	''' <summary>
	''' The list starts empty, so all three counts read zero until rows are added; assigning Nothing
	''' to this property would make them throw.
	''' </summary>
	Public Property TaskResults As New List(Of TimesheetTaskIngestionResult)()
	Public Property Message As String

	''' <summary>
	''' Nothing entries are counted here but skipped by IngestedRows and RejectedRows, so those two
	''' can sum to less than TotalRows.
	''' </summary>
	Public ReadOnly Property TotalRows As Integer
		Get
			Return TaskResults.Count
		End Get
	End Property

	Public ReadOnly Property IngestedRows As Integer
		Get
			Dim count As Integer = 0

			For Each taskResult In TaskResults

				If taskResult IsNot Nothing AndAlso taskResult.Status = TimesheetTaskIngestionStatus.Ingested Then
					count += 1
				End If

			Next

			Return count
		End Get
	End Property

	Public ReadOnly Property RejectedRows As Integer
		Get
			Dim count As Integer = 0

			For Each taskResult In TaskResults

				' Every status other than Ingested counts as rejected, including any status value
				' added to the enum later.
				If taskResult IsNot Nothing AndAlso taskResult.Status <> TimesheetTaskIngestionStatus.Ingested Then
					count += 1
				End If

			Next

			Return count
		End Get
	End Property
End Class

Public Class TimesheetQueueResult
	Public Property WorkbookPath As String
	Public Property SidecarPath As String
	Public Property Status As TimesheetQueueStatus
	Public Property Message As String

	Public Sub New(workbookPath As String, sidecarPath As String, status As TimesheetQueueStatus, message As String)
		Me.WorkbookPath = workbookPath
		Me.SidecarPath = sidecarPath
		Me.Status = status
		Me.Message = message
	End Sub
End Class

Public Class TimesheetIngestionAuditRecord
	Public Property ProcessedUtc As String
	Public Property SubmissionId As String
	Public Property ResourceEmail As String
	Public Property PmIdentity As String
	Public Property WorkbookFileName As String
	Public Property WorkbookSha256 As String
	Public Property Status As String
	Public Property Message As String
End Class
