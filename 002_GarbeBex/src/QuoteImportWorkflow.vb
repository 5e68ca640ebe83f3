' Runs the quote import end to end, in this order: check permission, pick a workbook, parse and
' save the sales lines, and export QuoteSales.xlsx. It then generates project items, builds and
' saves the margin snapshot, and exports QuoteMargin.xlsx. Each early exit and the final outcome
' are written to the audit service under a status label. importedPath and quoteId are declared
' outside the Try, so a Failed audit entry records how far the run got.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Public Module QuoteImportWorkflow

    Public Function ImportQuoteAndGenerateProject() As Boolean
        Dim auditService = New QuoteImportAuditService()
        Dim importedPath As String = String.Empty
        Dim quoteId As String = String.Empty

        Try
            Dim permissionService = New QuoteImportPermissionService()
            If Not permissionService.CanUseQuoteImport() Then
                MessageBox.Show(permissionService.GetDeniedMessage(), "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Denied runs are audited with an empty path and quote ID, since neither is known
                ' yet.
                auditService.Record("Denied", importedPath, quoteId, 0, permissionService.GetDeniedMessage())
                Return False
            End If

            importedPath = SelectQuoteWorkbookPath()
            If String.IsNullOrWhiteSpace(importedPath) Then
                auditService.Record("Canceled", importedPath, quoteId, 0, "No workbook selected.")
                Return False
            End If

            Dim excelPipeline = New QuoteExcelPipeline()
            Dim quoteSales = excelPipeline.ImportQuoteSalesWorkbook(importedPath)
            If quoteSales Is Nothing OrElse quoteSales.Lines.Count = 0 Then
                ' quoteId is still empty here, because it is only copied from the parsed document
                ' after this check passes.
                auditService.Record("NoLines", importedPath, quoteId, 0, "No quote lines were found in workbook.")
                MessageBox.Show("No quote lines were found in the selected file.", "Quote Import", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            quoteId = quoteSales.QuoteId
            Dim salesManager = New QuoteSalesManager()
            ' Sales are saved before any workbook is written or project item created, so a failure
            ' in a later step still leaves them saved while the audit shows Failed.
            salesManager.SaveQuoteSales(quoteSales, Nothing)

            Dim quoteSalesPath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "QuoteSales.xlsx")
            excelPipeline.ExportQuoteSalesWorkbook(quoteSales, quoteSalesPath)

            GenerateProjectFromQuote(quoteSales)

            Dim marginDocument = BuildAndSaveMarginSnapshot(quoteSales)
            Dim quoteMarginPath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "QuoteMargin.xlsx")
            excelPipeline.ExportQuoteMarginWorkbook(marginDocument, quoteMarginPath)

            auditService.Record("Success", importedPath, quoteId, quoteSales.Lines.Count, "Quote import completed.")
            MessageBox.Show("Quote import completed.", "Quote Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        Catch ex As Exception
            auditService.Record("Failed", importedPath, quoteId, 0, ex.Message)
            MessageBox.Show("Quote import failed: " & ex.Message, "Quote Import", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Excel's GetOpenFilename returns the Boolean False on cancel, which CStr turns into the text
    ''' "False"; that text is mapped to an empty string for the caller. The temporary Excel instance
    ''' is quit and released whether or not a file was chosen.
    ''' </summary>
    Private Function SelectQuoteWorkbookPath() As String
        Dim excelApp As Excel.Application = Nothing

        Try
            excelApp = New Excel.Application()
            Dim selectedPath = CStr(excelApp.GetOpenFilename("Excel Files (*.xlsx), *.xlsx", , "Select Quote File"))
            If String.Equals(selectedPath, "False", StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If
            Return selectedPath
        Finally
            If excelApp IsNot Nothing Then excelApp.Quit()
            If excelApp IsNot Nothing AndAlso Marshal.IsComObject(excelApp) Then Marshal.FinalReleaseComObject(excelApp)
        End Try
    End Function

    ''' <summary>
    ''' Each quote line is handed to Add_dev_item through its shared fields (MYID, MY_QTY,
    ''' MY_COMP_NAME), which are set before each call. A line whose ID is a known custom solution
    ''' goes through GetCSTasks. Any other line goes through Create_item, but only if a component
    ''' name other than "0" is found; otherwise the line creates nothing.
    ''' </summary>
    Private Sub GenerateProjectFromQuote(quoteSales As QuoteSalesDocument)
        Dim appContext = ProjectAppContext.Instance
        appContext.InitializeProject()
        appContext.RenameCustomFields()

        Dim solutionsManager = New CustomSolutionsManager()
        Dim allCustomSolutions = solutionsManager.LoadCustomSolutions(0, True, True, "")
        ' ToDictionary throws on duplicate CS_ComponentID values, and the caller then audits the
        ' whole import as Failed.
        Dim customSolutionLookup = allCustomSolutions.ToDictionary(Function(c) c.CS_ComponentID)

        ' An unset index continues after the saved LastCLIN, with a minimum of 1.
        If Add_dev_item.MYINDEX <= 0 Then
            Add_dev_item.MYINDEX = Math.Max(1, My.Settings.LastCLIN + 1)
        End If

        For Each quoteLine In quoteSales.Lines
            Add_dev_item.MYID = quoteLine.CS_ComponentID
            Add_dev_item.MY_QTY = quoteLine.Quantity

            Dim createdTask As Boolean = False

            If customSolutionLookup.ContainsKey(quoteLine.CS_ComponentID) Then
                Add_dev_item.MY_COMP_NAME = customSolutionLookup(quoteLine.CS_ComponentID).ComponentName
                createdTask = Add_dev_item.GetCSTasks(quoteLine.CS_ComponentID)
            Else
                Dim componentName = Add_dev_item.GetCompString(quoteLine.CS_ComponentID, "Component_Name")
                If Not String.IsNullOrWhiteSpace(componentName) AndAlso componentName <> "0" Then
                    Add_dev_item.MY_COMP_NAME = componentName
                    createdTask = Add_dev_item.Create_item()
                End If
            End If

            ' The index advances only when an item was created; for example, at index 5 a created
            ' item stores LastCLIN = 5 and moves on to 6.
            If createdTask Then
                My.Settings.LastCLIN = Add_dev_item.MYINDEX
                Add_dev_item.MYINDEX += 1
            End If
        Next

        Add_dev_item.MoveClin()
    End Sub

    ''' <summary>
    ''' Custom solutions are loaded again here, separately from the project step. The margin
    ''' document is saved before it is returned for export.
    ''' </summary>
    Private Function BuildAndSaveMarginSnapshot(quoteSales As QuoteSalesDocument) As QuoteMarginDocument
        Dim solutionsManager = New CustomSolutionsManager()
        Dim allCustomSolutions = solutionsManager.LoadCustomSolutions(0, True, True, "")

        Dim marginManager = New QuoteMarginManager()
        Dim marginDocument = marginManager.BuildQuoteMargin(quoteSales, allCustomSolutions, Nothing)
        marginManager.SaveQuoteMargin(marginDocument, Nothing)
        Return marginDocument
    End Function

End Module
