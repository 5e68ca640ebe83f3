' Builds per-component, per-task hour proposals from a folder of historical .xlsx workbooks and
' writes the accepted ones into the component catalog. BuildPreview opens the first worksheet of
' each workbook through Excel interop and pools hour samples by component ID and task name. For
' each pair with samples, it proposes the rounded median and sets ShouldUpdate from the
' sample-size and percent-change thresholds. ApplyPreview writes the flagged proposals into a
' freshly loaded catalog, saves it and records audit entries, then pushes the new hours into
' custom-solution tasks whose tokens match the task. The token map comes from
' ComponentHoursTaskMappings.xml, which is created from built-in defaults if absent, and is cached
' in _taskTokenMap for the life of the instance.
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports Excel = Microsoft.Office.Interop.Excel

Friend Class ComponentHoursRefreshService
	''' <summary>
	''' Created in the constructor and used for both reading the catalog (BuildPreview,
	''' ApplyPreview) and saving it (ApplyPreview).
	''' </summary>
	Private ReadOnly _catalogService As ComponentCatalogService
	''' <summary>
	''' Filled lazily by GetTaskTokenMap on first use and never reset, so edits to the mapping file
	''' after that are not seen by this instance. Keys are normalized task names such as
	''' "architecturedesign"; values are sets of normalized tokens.
	''' </summary>
	Private _taskTokenMap As Dictionary(Of String, HashSet(Of String))
	''' <summary>
	''' These exact strings serve as history-key suffixes, as the Select Case labels in GetTaskValue
	''' and SetTaskValue, and, once normalized, as the worksheet headers looked for. A new task
	''' needs a Case in both of those methods, or reads give 0 and writes are dropped.
	''' </summary>
	Private Shared ReadOnly TaskNames() As String = {
	 "Architecture_Design",
	 "Software_Implementation",
	 "Code_Review",
	 "Documentation",
	 "HW_Design",
	 "Procurement",
	 "Material_Costs",
	 "Build",
	 "Testing",
	 "Engineering_Release",
	 "Integration"
    }

	Public Sub New()
		_catalogService = New ComponentCatalogService()
	End Sub

	Public Function GetOrCreateTaskMappingFilePath() As String
		' Called for its side effect: it creates the mapping file if missing, so the returned path
		' normally points at an existing file. Creation errors are swallowed there, though.
		GetTaskTokenMap()
		Return GetTaskMapFilePath()
	End Function

	Public Function BuildPreview(ByVal sourceFolder As String, ByVal options As ComponentHoursRefreshOptions) As ComponentHoursRefreshPreview
		Dim preview As New ComponentHoursRefreshPreview()
		' Each early return fills only ErrorMessage; the file and row counts stay unset.
		If String.IsNullOrWhiteSpace(sourceFolder) OrElse Not Directory.Exists(sourceFolder) Then
			preview.ErrorMessage = "Source folder was not found."
			Return preview
		End If

		If options Is Nothing Then options = New ComponentHoursRefreshOptions()
		' Only top-level .xlsx files are read; subfolders and other Excel formats are ignored.
		Dim excelFiles() As String = Directory.GetFiles(sourceFolder, "*.xlsx", SearchOption.TopDirectoryOnly)
		If excelFiles Is Nothing OrElse excelFiles.Length = 0 Then
			preview.ErrorMessage = "No .xlsx files were found in the selected folder."
			Return preview
		End If

		Dim components As List(Of ComponentCatalogEditableItem) = _catalogService.GetEditableComponents()
		If components Is Nothing OrElse components.Count = 0 Then
			preview.ErrorMessage = "No active components were found in ComponentCatalog.xml."
			Return preview
		End If

		' One case-insensitive dictionary collects samples from every workbook, so rows for the
		' same component and task across several files pool into one list.
		Dim historyByKey As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
		Dim processedFiles As Integer = 0
		Dim processedRows As Integer = 0
		For Each filePath As String In excelFiles
			If String.IsNullOrWhiteSpace(filePath) Then Continue For
			Dim fileName = Path.GetFileName(filePath)
			' Skips Excel's "~$" owner files, which sit next to a workbook while it is open.
			If fileName.StartsWith("~$", StringComparison.OrdinalIgnoreCase) Then Continue For
			' processedRows is passed ByRef and keeps growing across files. A file counts as
			' processed only when it opened and had a component ID column.
			If ReadHistoryFromWorkbook(filePath, historyByKey, processedRows) Then
				processedFiles += 1
			End If
		Next

		Dim proposals As New List(Of ComponentTaskHoursProposal)()
		For Each component In components
			If component Is Nothing Then Continue For
			For Each taskName In TaskNames
				Dim key As String = BuildHistoryKey(component.ID, taskName)
				' Pairs with no samples produce no proposal, so components absent from the history
				' never appear in the preview.
				If Not historyByKey.ContainsKey(key) Then Continue For

				Dim values = historyByKey(key)
				If values Is Nothing OrElse values.Count = 0 Then Continue For

				Dim averageHours As Decimal = CalculateAverage(values)
				Dim medianHours As Decimal = CalculateMedian(values)
				Dim currentHours As Integer = GetTaskValue(component, taskName)
				' The proposal is the median rounded away from zero, not the average. For example,
				' samples 4, 5, 8, 9 give a median of 6.5, which becomes 7; the average 6.5 is
				' only reported.
				Dim proposedHours As Integer = CInt(Math.Round(medianHours, MidpointRounding.AwayFromZero))
				Dim percentChange As Decimal = CalculatePercentChange(currentHours, proposedHours)

				Dim proposal As New ComponentTaskHoursProposal() With {
				 .ComponentId = component.ID,
				 .ComponentName = component.Component_Name,
				 .TaskName = taskName,
				 .CurrentHours = currentHours,
				 .ProposedHours = proposedHours,
				 .SampleSize = values.Count,
				 .AverageHours = averageHours,
				 .MedianHours = medianHours,
				 .PercentChange = percentChange,
				 .ShouldUpdate = values.Count >= options.MinSampleSize AndAlso percentChange >= options.MinPercentChange AndAlso currentHours <> proposedHours,
				 .HistoricalValues = New List(Of Integer)(values)
				}
				proposals.Add(proposal)
			Next
		Next

		' Sorted by component name, then by task name alphabetically, both case-insensitive. The
		' order of TaskNames does not carry into the preview.
		proposals.Sort(Function(left, right)
						   Dim comparison = StringComparer.OrdinalIgnoreCase.Compare(left.ComponentName, right.ComponentName)
						   If comparison <> 0 Then Return comparison
						   Return StringComparer.OrdinalIgnoreCase.Compare(left.TaskName, right.TaskName)
					   End Function)

		preview.Proposals = proposals
		preview.ProcessedFiles = processedFiles
		preview.ProcessedRows = processedRows
		Return preview
	End Function

	''' <summary>
	''' Only proposals with ShouldUpdate are considered, and they are checked against a freshly
	''' loaded catalog rather than preview data. Returns True only when at least one catalog value
	''' changed and the save succeeded; message describes the outcome either way. Custom-solution
	''' errors never turn the result to False.
	''' </summary>
	Public Function ApplyPreview(ByVal proposals As List(Of ComponentTaskHoursProposal), ByVal userName As String, ByVal sourceFolder As String, ByRef message As String) As Boolean
		message = String.Empty
		If proposals Is Nothing OrElse proposals.Count = 0 Then
			message = "There are no proposals to apply."
			Return False
		End If

		Dim toApply As New List(Of ComponentTaskHoursProposal)()
		For Each proposal In proposals
			If proposal IsNot Nothing AndAlso proposal.ShouldUpdate Then toApply.Add(proposal)
		Next
		If toApply.Count = 0 Then
			message = "No proposals meet update criteria."
			Return False
		End If

		Dim allComponents As List(Of ComponentCatalogEditableItem) = _catalogService.GetEditableComponents()
		If allComponents Is Nothing OrElse allComponents.Count = 0 Then
			message = "No component catalog entries were found."
			Return False
		End If

		Dim componentsById As New Dictionary(Of Integer, ComponentCatalogEditableItem)()
		For Each component In allComponents
			' When IDs repeat, the first item wins, so later duplicates are never updated.
			If component IsNot Nothing AndAlso Not componentsById.ContainsKey(component.ID) Then
				componentsById(component.ID) = component
			End If
		Next

		Dim applied As New List(Of ComponentTaskHoursProposal)()
		For Each proposal In toApply
			If proposal Is Nothing OrElse Not componentsById.ContainsKey(proposal.ComponentId) Then Continue For
			Dim component = componentsById(proposal.ComponentId)
			Dim currentValue = GetTaskValue(component, proposal.TaskName)
			' Skips values the catalog already holds, for example after an earlier apply or an
			' edit made since the preview.
			If currentValue = proposal.ProposedHours Then Continue For
			SetTaskValue(component, proposal.TaskName, proposal.ProposedHours)
			' Overwrites the caller's proposal object with the value actually replaced, so the
			' audit records the real before-value rather than the preview snapshot.
			proposal.CurrentHours = currentValue
			applied.Add(proposal)
		Next

		If applied.Count = 0 Then
			message = "No changes were applied."
			Return False
		End If

		Dim saveMessage As String = String.Empty
		' The whole list is saved in one call. Audit entries and custom-solution updates happen
		' only after a successful save.
		If Not _catalogService.SaveEditableComponents(allComponents, saveMessage) Then
			message = If(String.IsNullOrWhiteSpace(saveMessage), "Failed to save ComponentCatalog.xml.", saveMessage)
			Return False
		End If

		Dim auditService As New ComponentHoursRefreshAuditService()
		For Each item In applied
			auditService.RecordAppliedChange(userName, sourceFolder, item)
		Next

		Dim customSolutionEntriesUpdated As Integer = 0
		Dim customSolutionWarning As String = String.Empty
		' Exceptions raised in there come back as customSolutionWarning and are appended to the
		' message.
		ApplyCustomSolutionUpdates(applied, userName, sourceFolder, auditService, customSolutionEntriesUpdated, customSolutionWarning)

		message = "Applied " & applied.Count.ToString(CultureInfo.InvariantCulture) & " component-catalog task-hour updates. Updated " & customSolutionEntriesUpdated.ToString(CultureInfo.InvariantCulture) & " custom-solution task entries."
		If Not String.IsNullOrWhiteSpace(customSolutionWarning) Then
			message &= " " & customSolutionWarning
		End If
		Return True
	End Function

	''' <summary>
	''' For each custom solution whose CS_ComponentID has applied proposals, each task is checked
	''' against that component's proposals in list order. UpdateCustomSolution is called once per
	''' solution, and only if one of its tasks changed.
	''' </summary>
	Private Sub ApplyCustomSolutionUpdates(ByVal applied As List(Of ComponentTaskHoursProposal), ByVal userName As String, ByVal sourceFolder As String, ByVal auditService As ComponentHoursRefreshAuditService, ByRef customAppliedCount As Integer, ByRef warningMessage As String)
		customAppliedCount = 0
		warningMessage = String.Empty
		If applied Is Nothing OrElse applied.Count = 0 Then Return

		Try
			Dim customSolutionsManager As New CustomSolutionsManager()
			Dim customSolutions = customSolutionsManager.LoadCustomSolutions(0, True, True, "")
			If customSolutions Is Nothing OrElse customSolutions.Count = 0 Then Return

			Dim proposalsByComponentId As New Dictionary(Of Integer, List(Of ComponentTaskHoursProposal))()
			For Each item In applied
				If item Is Nothing Then Continue For
				If Not proposalsByComponentId.ContainsKey(item.ComponentId) Then
					proposalsByComponentId(item.ComponentId) = New List(Of ComponentTaskHoursProposal)()
				End If
				proposalsByComponentId(item.ComponentId).Add(item)
			Next

			For Each customSolution In customSolutions
				If customSolution Is Nothing OrElse customSolution.CSTasks Is Nothing OrElse customSolution.CSTasks.Count = 0 Then Continue For
				If Not proposalsByComponentId.ContainsKey(customSolution.CS_ComponentID) Then Continue For

				Dim componentProposals As List(Of ComponentTaskHoursProposal) = proposalsByComponentId(customSolution.CS_ComponentID)
				Dim modified As Boolean = False

				For Each customTask In customSolution.CSTasks
					If customTask Is Nothing Then Continue For
					For Each proposal In componentProposals
						If proposal Is Nothing Then Continue For
						If Not IsCustomTaskMatch(customTask, proposal.TaskName) Then Continue For

						' TaskWork is compared with and set to ProposedHours times 60; for
						' example, 7 gives 420. The counter and the audit entry move only when the
						' value differs.
						If customTask.TaskWork <> proposal.ProposedHours * 60 Then
							Dim previousTaskWork As Integer = customTask.TaskWork
							customTask.TaskWork = proposal.ProposedHours * 60
							modified = True
							customAppliedCount += 1
							If auditService IsNot Nothing Then
								auditService.RecordAppliedCustomSolutionChange(userName, sourceFolder, proposal, customTask.TaskID, customTask.TaskName, customTask.WorkType, previousTaskWork, customTask.TaskWork)
							End If
						End If

						' Only the first matching proposal is used for a task, even when it causes
						' no change. A task named just "Design" matches both Architecture_Design
						' and HW_Design through the shared token "design", and whichever comes
						' first in applied wins.
						Exit For
					Next
				Next

				If modified Then
					customSolutionsManager.UpdateCustomSolution(customSolution)
				End If
			Next
		Catch ex As Exception
			' The first exception stops the remaining solutions. Catalog changes saved earlier in
			' ApplyPreview are not undone.
			warningMessage = "Custom solutions were not fully updated: " & ex.Message
		End Try
	End Sub

	''' <summary>
	''' Starts a separate Excel instance for each workbook, opens it read-only and reads only the
	''' first worksheet. Returns False when no component ID column is found or on any exception.
	''' </summary>
	Private Function ReadHistoryFromWorkbook(ByVal filePath As String, ByVal historyByKey As Dictionary(Of String, List(Of Integer)), ByRef processedRows As Integer) As Boolean
		Dim excelApp As Excel.Application = Nothing
		Dim workbook As Excel.Workbook = Nothing
		Dim worksheet As Excel.Worksheet = Nothing
		Dim usedRange As Excel.Range = Nothing

		Try
			excelApp = New Excel.Application()
			workbook = excelApp.Workbooks.Open(filePath, ReadOnly:=True)
			worksheet = CType(workbook.Worksheets(1), Excel.Worksheet)
			usedRange = worksheet.UsedRange

			Dim headerMap = BuildHeaderMap(usedRange)
			' Candidates are tried in order and the first header present wins, so a
			' "CS_ComponentID" column beats "ComponentID", which beats "ID". Normalization makes
			' "CS Component ID" and "cs-component-id" equivalent.
			Dim componentIdColumn As Integer = GetColumn(headerMap, "cscomponentid", "componentid", "id")
			If componentIdColumn <= 0 Then
				Return False
			End If

			Dim taskColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
			For Each taskName In TaskNames
				' Looks each task up by its normalized name, such as "softwareimplementation". A
				' missing header stores 0, and that column is skipped below.
				taskColumns(taskName) = GetColumn(headerMap, NormalizeHeader(taskName))
			Next

			' Row and column indexes are relative to UsedRange, so its first row is taken as the
			' header even if the used area does not begin at row 1 of the sheet.
			Dim lastRow As Integer = usedRange.Rows.Count
			For rowIndex As Integer = 2 To lastRow
				Dim componentId As Integer
				' Rows whose ID text is not an integer are skipped and not counted. A numeric cell
				' holding 12 comes through Value2 as a Double and converts to "12".
				If Not Integer.TryParse(GetCellText(usedRange, rowIndex, componentIdColumn), componentId) Then Continue For

				processedRows += 1
				For Each taskName In TaskNames
					Dim column As Integer = taskColumns(taskName)
					If column <= 0 Then Continue For

					Dim hours As Integer = ParseTaskHours(GetCellText(usedRange, rowIndex, column))
					' -1 marks a blank or unparsable cell; 0 is kept as a real sample.
					If hours < 0 Then Continue For

					Dim key As String = BuildHistoryKey(componentId, taskName)
					If Not historyByKey.ContainsKey(key) Then
						historyByKey(key) = New List(Of Integer)()
					End If
					historyByKey(key).Add(hours)
				Next
			Next

			Return True
		Catch
			Return False
		Finally
			' Releases each COM object that was created, closes the workbook without saving and
			' quits Excel. The null guards let cleanup run after an open that failed partway.
			If usedRange IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(usedRange) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(usedRange)
			If worksheet IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(worksheet) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(worksheet)
			If workbook IsNot Nothing Then workbook.Close(False)
			If workbook IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(workbook) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(workbook)
			If excelApp IsNot Nothing Then excelApp.Quit()
			If excelApp IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(excelApp) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(excelApp)
		End Try
	End Function

	''' <summary>
	''' Headers are stored normalized, and the first column with a given normalized header wins.
	''' Callers must normalize before looking up.
	''' </summary>
	Private Function BuildHeaderMap(ByVal usedRange As Excel.Range) As Dictionary(Of String, Integer)
		Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
		Dim totalColumns As Integer = usedRange.Columns.Count
		For column As Integer = 1 To totalColumns
			Dim header As String = NormalizeHeader(GetCellText(usedRange, 1, column))
			If String.IsNullOrWhiteSpace(header) Then Continue For
			If Not map.ContainsKey(header) Then
				map(header) = column
			End If
		Next
		Return map
	End Function

	''' <summary>
	''' Returns a 1-based column within the used range, or 0 when nothing matched. Callers treat 0
	''' as "absent", and GetCellText returns empty for it.
	''' </summary>
	Private Function GetColumn(ByVal headers As Dictionary(Of String, Integer), ByVal ParamArray candidates() As String) As Integer
		If headers Is Nothing OrElse candidates Is Nothing Then Return 0
		For Each candidate In candidates
			If String.IsNullOrWhiteSpace(candidate) Then Continue For
			Dim normalized = NormalizeHeader(candidate)
			If headers.ContainsKey(normalized) Then Return headers(normalized)
		Next
		Return 0
	End Function

	Private Function GetCellText(ByVal usedRange As Excel.Range, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As String
		If usedRange Is Nothing OrElse columnIndex <= 0 Then Return String.Empty
		Try
			' Value2 yields raw values without cell formatting, so numbers convert with the
			' invariant culture, for example "7.5". A COM error here reads the same as an empty
			' cell.
			Dim rawValue = usedRange.Cells(rowIndex, columnIndex).Value2
			If rawValue Is Nothing Then Return String.Empty
			Return Convert.ToString(rawValue, CultureInfo.InvariantCulture).Trim()
		Catch
			Return String.Empty
		End Try
	End Function

	''' <summary>
	''' Returns -1 for "no value", and negative numbers are clamped to 0. Whole numbers are tried
	''' first, then invariant decimals ("6.5" becomes 7, away from zero), then the current culture
	''' only if the invariant parse fails.
	''' </summary>
	Private Function ParseTaskHours(ByVal value As String) As Integer
		If String.IsNullOrWhiteSpace(value) Then Return -1
		Dim intHours As Integer
		If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, intHours) Then
			Return Math.Max(0, intHours)
		End If
		Dim decimalHours As Decimal
		If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, decimalHours) Then
			Return Math.Max(0, CInt(Math.Round(decimalHours, MidpointRounding.AwayFromZero)))
		End If
		If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, decimalHours) Then
			Return Math.Max(0, CInt(Math.Round(decimalHours, MidpointRounding.AwayFromZero)))
		End If
		Return -1
	End Function

	''' <summary>
	''' Decimal mean; for example, 4, 5, 8, 9 gives 26 / 4 = 6.5.
	''' </summary>
	Private Function CalculateAverage(ByVal values As List(Of Integer)) As Decimal
		If values Is Nothing OrElse values.Count = 0 Then Return 0D
		Dim total As Decimal = 0D
		For Each value In values
			total += value
		Next
		Return total / values.Count
	End Function

	''' <summary>
	''' Sorts a copy so the caller's list keeps its order. An odd count returns the middle value; an
	''' even count averages the two middle values, so 3, 9, 4, 10 sorts to 3, 4, 9, 10 and gives
	''' 6.5.
	''' </summary>
	Private Function CalculateMedian(ByVal values As List(Of Integer)) As Decimal
		If values Is Nothing OrElse values.Count = 0 Then Return 0D
		Dim sortedValues = New List(Of Integer)(values)
		sortedValues.Sort()
		Dim middle = sortedValues.Count \ 2
		If sortedValues.Count Mod 2 = 1 Then
			Return sortedValues(middle)
		End If
		Return (sortedValues(middle - 1) + sortedValues(middle)) / 2D
	End Function

	''' <summary>
	''' Absolute change relative to the current value; for example, 10 to 7 gives 30. Any change
	''' away from 0 counts as 100.
	''' </summary>
	Private Function CalculatePercentChange(ByVal currentValue As Integer, ByVal proposedValue As Integer) As Decimal
		If currentValue = proposedValue Then Return 0D
		If currentValue = 0 Then Return 100D
		Return Math.Abs(((proposedValue - currentValue) * 100D) / currentValue)
	End Function

	Private Function GetTaskValue(ByVal component As ComponentCatalogEditableItem, ByVal taskName As String) As Integer
		If component Is Nothing Then Return 0
		' Matches task names exactly and case-sensitively. Unknown names return 0, which cannot be
		' told apart from a zero-hour task.
		Select Case taskName
			Case "Architecture_Design" : Return component.Architecture_Design
			Case "Software_Implementation" : Return component.Software_Implementation
			Case "Code_Review" : Return component.Code_Review
			Case "Documentation" : Return component.Documentation
			Case "HW_Design" : Return component.HW_Design
			Case "Procurement" : Return component.Procurement
			Case "Material_Costs" : Return component.Material_Costs
			Case "Build" : Return component.Build
			Case "Testing" : Return component.Testing
			Case "Engineering_Release" : Return component.Engineering_Release
			Case "Integration" : Return component.Integration
			Case Else : Return 0
		End Select
	End Function

	Private Sub SetTaskValue(ByVal component As ComponentCatalogEditableItem, ByVal taskName As String, ByVal value As Integer)
		If component Is Nothing Then Return
		' Negative values are stored as 0, and unknown task names are ignored.
		Dim normalizedValue As Integer = Math.Max(0, value)
		Select Case taskName
			Case "Architecture_Design" : component.Architecture_Design = normalizedValue
			Case "Software_Implementation" : component.Software_Implementation = normalizedValue
			Case "Code_Review" : component.Code_Review = normalizedValue
			Case "Documentation" : component.Documentation = normalizedValue
			Case "HW_Design" : component.HW_Design = normalizedValue
			Case "Procurement" : component.Procurement = normalizedValue
			Case "Material_Costs" : component.Material_Costs = normalizedValue
			Case "Build" : component.Build = normalizedValue
			Case "Testing" : component.Testing = normalizedValue
			Case "Engineering_Release" : component.Engineering_Release = normalizedValue
			Case "Integration" : component.Integration = normalizedValue
		End Select
	End Sub

	''' <summary>
	''' Trims, lowercases and removes spaces, underscores and hyphens, so "HW_Design" and "hw
	''' design" both become "hwdesign". Dots and slashes are kept.
	''' </summary>
	Private Function NormalizeHeader(ByVal value As String) As String
		If String.IsNullOrWhiteSpace(value) Then Return String.Empty
		Return value.Trim().ToLowerInvariant().Replace(" ", "").Replace("_", "").Replace("-", "")
	End Function

	''' <summary>
	''' For example, component 42 and "Testing" give "42|Testing". The history dictionary compares
	''' keys case-insensitively.
	''' </summary>
	Private Function BuildHistoryKey(ByVal componentId As Integer, ByVal taskName As String) As String
		Return componentId.ToString(CultureInfo.InvariantCulture) & "|" & taskName
	End Function

	''' <summary>
	''' A single shared token is enough. Tokens come from both the custom task's WorkType and its
	''' TaskName.
	''' </summary>
	Private Function IsCustomTaskMatch(ByVal customTask As CustomTask, ByVal proposalTaskName As String) As Boolean
		If customTask Is Nothing OrElse String.IsNullOrWhiteSpace(proposalTaskName) Then Return False
		Dim targetTokens As HashSet(Of String) = GetDeterministicMatchTokens(proposalTaskName)
		If targetTokens Is Nothing OrElse targetTokens.Count = 0 Then Return False
		Dim sourceTokens As HashSet(Of String) = ExtractNormalizedTokens(customTask.WorkType, customTask.TaskName)
		For Each token In sourceTokens
			If targetTokens.Contains(token) Then Return True
		Next
		Return False
	End Function

	Private Function GetDeterministicMatchTokens(ByVal taskName As String) As HashSet(Of String)
		Dim normalizedTaskName As String = NormalizeHeader(taskName)
		Dim map As Dictionary(Of String, HashSet(Of String)) = GetTaskTokenMap()
		' Tasks missing from the map fall back to one token: their own normalized name.
		If map.ContainsKey(normalizedTaskName) Then Return map(normalizedTaskName)
		Dim fallback As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		AddTokens(fallback, normalizedTaskName)
		Return fallback
	End Function

	Private Function GetTaskTokenMap() As Dictionary(Of String, HashSet(Of String))
		' Entries from the file take precedence over the defaults for the same task, and the
		' defaults fill in tasks the file lacks. If anything fails (folder creation, saving,
		' loading or bad XML), the defaults are cached and no retry happens for this instance.
		If _taskTokenMap IsNot Nothing Then Return _taskTokenMap
		Dim defaults As Dictionary(Of String, HashSet(Of String)) = BuildDefaultTaskTokenMap()
		Dim mapPath As String = GetTaskMapFilePath()
		Try
			EnsureTaskMappingFileExists(mapPath, defaults)
			Dim document As New XmlDocument()
			document.Load(mapPath)
			Dim result As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
			For Each node As XmlNode In document.SelectNodes("/ComponentHoursTaskMappings/Task")
				If node Is Nothing Then Continue For
				Dim taskNameAttribute As String = String.Empty
				Dim attr = node.Attributes("Name")
				If attr IsNot Nothing Then taskNameAttribute = attr.Value
				Dim normalizedTaskName As String = NormalizeHeader(taskNameAttribute)
				If String.IsNullOrWhiteSpace(normalizedTaskName) Then Continue For
				Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
				For Each tokenNode As XmlNode In node.SelectNodes("Token")
					If tokenNode Is Nothing Then Continue For
					Dim normalizedToken As String = NormalizeHeader(tokenNode.InnerText)
					If normalizedToken.Length > 0 Then tokens.Add(normalizedToken)
				Next
				If tokens.Count = 0 Then
					' A Task element with no usable Token children matches on its own normalized
					' name.
					AddTokens(tokens, normalizedTaskName)
				End If
				' A later Task element with the same normalized name replaces an earlier one.
				result(normalizedTaskName) = tokens
			Next

			For Each pair In defaults
				If Not result.ContainsKey(pair.Key) Then
					result(pair.Key) = pair.Value
				End If
			Next

			_taskTokenMap = result
			Return _taskTokenMap
		Catch
			_taskTokenMap = defaults
			Return _taskTokenMap
		End Try
	End Function

	Private Function BuildDefaultTaskTokenMap() As Dictionary(Of String, HashSet(Of String))
		Dim defaults As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
		' Some tokens are shared: "design" by Architecture_Design and HW_Design, and "material" by
		' Procurement and Material_Costs. A custom task whose only word is one of these matches
		' both tasks.
		AddTaskMapping(defaults, "Architecture_Design", "architecture", "design")
		AddTaskMapping(defaults, "Software_Implementation", "software", "implementation")
		AddTaskMapping(defaults, "Code_Review", "review", "codereview")
		AddTaskMapping(defaults, "Documentation", "documentation", "document", "docs")
		AddTaskMapping(defaults, "HW_Design", "hardware", "mechanical", "electrical", "design", "hw")
		AddTaskMapping(defaults, "Procurement", "procurement", "purchase", "purchasing", "material")
		AddTaskMapping(defaults, "Material_Costs", "material", "materials", "cost")
		AddTaskMapping(defaults, "Build", "build", "assembly", "fabrication")
		AddTaskMapping(defaults, "Testing", "test", "testing", "validate", "validation", "qa")
		AddTaskMapping(defaults, "Engineering_Release", "release", "engineeringrelease", "administrative", "admin")
		AddTaskMapping(defaults, "Integration", "integration", "integrate", "install", "commissioning")
		Return defaults
	End Function

	Private Sub AddTaskMapping(ByVal map As Dictionary(Of String, HashSet(Of String)), ByVal taskName As String, ByVal ParamArray tokens() As String)
		If map Is Nothing Then Return
		Dim normalizedTaskName As String = NormalizeHeader(taskName)
		If normalizedTaskName.Length = 0 Then Return
		Dim tokenSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		AddTokens(tokenSet, tokens)
		' Each task's own normalized name is always one of its tokens, so "codereview" matches
		' Code_Review even without an explicit token.
		AddTokens(tokenSet, normalizedTaskName)
		map(normalizedTaskName) = tokenSet
	End Sub

	Private Function GetTaskMapFilePath() As String
		' Uses the add-in's working folder, falling back to the application base directory when
		' that is blank.
		Dim workingFolder As String = Globals.ThisAddIn.WorkingFolder
		If String.IsNullOrWhiteSpace(workingFolder) Then
			Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ComponentHoursTaskMappings.xml")
		End If
		Return Path.Combine(workingFolder, "ComponentHoursTaskMappings.xml")
	End Function

	Private Sub EnsureTaskMappingFileExists(ByVal filePath As String, ByVal defaults As Dictionary(Of String, HashSet(Of String)))
		' Writes the file only when it is missing. An existing file is never overwritten, so later
		' changes to the defaults do not reach it.
		If String.IsNullOrWhiteSpace(filePath) OrElse File.Exists(filePath) Then Return
		Dim directoryPath As String = Path.GetDirectoryName(filePath)
		If Not String.IsNullOrWhiteSpace(directoryPath) Then Directory.CreateDirectory(directoryPath)
		Dim document As New XmlDocument()
		Dim declaration = document.CreateXmlDeclaration("1.0", "utf-8", Nothing)
		document.AppendChild(declaration)
		Dim root = document.CreateElement("ComponentHoursTaskMappings")
		document.AppendChild(root)
		For Each pair In defaults
			Dim taskElement = document.CreateElement("Task")
			' Task names are written already normalized, such as "hwdesign"; GetTaskTokenMap
			' normalizes them again on read, which leaves them unchanged.
			taskElement.SetAttribute("Name", pair.Key)
			For Each token In pair.Value
				Dim tokenElement = document.CreateElement("Token")
				tokenElement.InnerText = token
				taskElement.AppendChild(tokenElement)
			Next
			root.AppendChild(taskElement)
		Next
		document.Save(filePath)
	End Sub

	Private Sub AddTokens(ByVal target As HashSet(Of String), ByVal ParamArray values() As String)
		If target Is Nothing OrElse values Is Nothing Then Return
		For Each value In values
			If String.IsNullOrWhiteSpace(value) Then Continue For
			' Blank values are skipped, and the rest are stored normalized so they compare with
			' NormalizeHeader output.
			target.Add(NormalizeHeader(value))
		Next
	End Sub

	''' <summary>
	''' Produces each word plus the whole value with separators removed. For example, "Code-Review"
	''' yields "code", "review" and "codereview", so either form matches Code_Review.
	''' </summary>
	Private Function ExtractNormalizedTokens(ByVal ParamArray values() As String) As HashSet(Of String)
		Dim tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		If values Is Nothing Then Return tokens
		For Each value In values
			If String.IsNullOrWhiteSpace(value) Then Continue For
			' Hyphens, underscores, slashes and dots become spaces, so they split words just as
			' spaces and tabs do.
			Dim pieces = value.Replace("-", " ").Replace("_", " ").Replace("/", " ").Replace(".", " ")
			Dim split = pieces.Split(New String() {" ", ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			For Each item In split
				Dim normalized = NormalizeHeader(item)
				If normalized.Length > 0 Then tokens.Add(normalized)
			Next

			Dim fullTokenNormalized = NormalizeHeader(pieces)
			If fullTokenNormalized.Length > 0 Then tokens.Add(fullTokenNormalized)
		Next
		Return tokens
	End Function
End Class
