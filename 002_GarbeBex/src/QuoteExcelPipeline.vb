' Reads quote lines from the first worksheet of an Excel workbook through COM interop, and writes
' sales and margin line lists out to new workbooks. The import maps row 1 headers, after
' normalizing them, to column numbers and resolves each needed column from a list of aliases. It
' then turns each later row with an integer ID into a QuoteSalesLine. Both exports go through
' ExportWorkbook, which writes a header row and then asks a row factory for each data row by
' index. Each public call starts its own Excel instance, and its Finally block closes the workbook
' without saving, quits Excel and releases the COM objects, including when an exception is thrown.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Public Class QuoteExcelPipeline
    ''' <summary>
    ''' Throws when the path is blank or when no ID or Quantity column is found. Rows whose ID is
    ''' empty or not an integer are skipped silently, so the result can have zero lines.
    ''' </summary>
    Public Function ImportQuoteSalesWorkbook(quotePath As String) As QuoteSalesDocument
        If String.IsNullOrWhiteSpace(quotePath) Then
            Throw New ArgumentException("Quote workbook path is required.", NameOf(quotePath))
        End If

        Dim excelApp As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheet As Excel.Worksheet = Nothing
        Dim usedRange As Excel.Range = Nothing

        Try
            excelApp = New Excel.Application()
            workbook = excelApp.Workbooks.Open(quotePath, ReadOnly:=True)
            worksheet = DirectCast(workbook.Worksheets(1), Excel.Worksheet)
            usedRange = worksheet.UsedRange

            ' QuoteId is the file name without extension plus a 14-digit UTC timestamp, so
            ' "Q17.xlsx" gives "Q17-" followed by those digits. Currency is always "USD".
            Dim sales As New QuoteSalesDocument() With {
                .QuoteId = Path.GetFileNameWithoutExtension(quotePath) & "-" & DateTime.UtcNow.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture),
                .CreatedUtc = DateTime.UtcNow,
                .Currency = "USD"
            }

            ' For each column, the first alias present in the header map wins; a result of 0 means
            ' none was found. GetCellText returns an empty string for column 0, so optional
            ' columns that are missing give empty names and zero prices.
            Dim headerMap = GetHeaderMap(usedRange)
            Dim idColumn = GetColumn(headerMap, "cscomponentid", "componentid", "id")
            Dim quantityColumn = GetColumn(headerMap, "quantity", "qty")
            Dim unitSalesColumn = GetColumn(headerMap, "unitsalesprice", "salesprice", "unitprice")
            Dim lineSalesColumn = GetColumn(headerMap, "linesalestotal", "linetotal", "salestotal", "total")
            Dim componentNameColumn = GetColumn(headerMap, "componentname", "name", "description")
            Dim partNumberColumn = GetColumn(headerMap, "partnumber", "pn")

            ' Only ID and Quantity are required; every other column may be absent.
            If idColumn = 0 OrElse quantityColumn = 0 Then
                Throw New InvalidDataException("Quote file must include ID and Quantity columns.")
            End If

            ' Row and column numbers are relative to UsedRange, so row 1 of the used range is
            ' treated as the header even if the data does not start on sheet row 1.
            Dim lastRow = usedRange.Rows.Count
            For r As Integer = 2 To lastRow
                Dim id = GetCellText(usedRange, r, idColumn)
                If String.IsNullOrWhiteSpace(id) Then Continue For
                Dim compId As Integer
                ' A numeric cell of 12 reads as "12" and parses, while 12.5 reads as "12.5", fails
                ' and drops the row.
                If Not Integer.TryParse(id, compId) Then Continue For

                Dim qty As Integer
                ' A missing or non-integer quantity becomes 1, and the Math.Max calls below also
                ' raise 0 or negative quantities to 1.
                If Not Integer.TryParse(GetCellText(usedRange, r, quantityColumn), qty) Then qty = 1

                Dim unitPrice = ParseDecimalSafe(GetCellText(usedRange, r, unitSalesColumn))
                Dim lineTotal = ParseDecimalSafe(GetCellText(usedRange, r, lineSalesColumn))
                ' A missing, zero or unparseable total is rebuilt from the unit price, for example
                ' 2.50 at quantity 4 gives 10.00. A real total of zero is rebuilt in the same way.
                If lineTotal = 0D Then
                    lineTotal = unitPrice * Math.Max(1, qty)
                End If

                sales.Lines.Add(New QuoteSalesLine() With {
                    .CS_ComponentID = compId,
                    .ComponentName = GetCellText(usedRange, r, componentNameColumn),
                    .PartNumber = GetCellText(usedRange, r, partNumberColumn),
                    .Quantity = Math.Max(1, qty),
                    .UnitSalesPrice = unitPrice,
                    .LineSalesTotal = lineTotal
                })
            Next

            Return sales
        Finally
            If usedRange IsNot Nothing AndAlso Marshal.IsComObject(usedRange) Then Marshal.FinalReleaseComObject(usedRange)
            If worksheet IsNot Nothing AndAlso Marshal.IsComObject(worksheet) Then Marshal.FinalReleaseComObject(worksheet)
            If workbook IsNot Nothing Then workbook.Close(False)
            If workbook IsNot Nothing AndAlso Marshal.IsComObject(workbook) Then Marshal.FinalReleaseComObject(workbook)
            If excelApp IsNot Nothing Then excelApp.Quit()
            If excelApp IsNot Nothing AndAlso Marshal.IsComObject(excelApp) Then Marshal.FinalReleaseComObject(excelApp)
        End Try
    End Function

    ''' <summary>
    ''' Column order in the header list must match the order of values the row factory returns,
    ''' because cells are written by position.
    ''' </summary>
    Public Sub ExportQuoteSalesWorkbook(document As QuoteSalesDocument, workbookPath As String)
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If
        If String.IsNullOrWhiteSpace(workbookPath) Then
            Throw New ArgumentException("Output workbook path is required.", NameOf(workbookPath))
        End If

        ExportWorkbook(workbookPath, {
            "CS_ComponentID",
            "ComponentName",
            "PartNumber",
            "Quantity",
            "UnitSalesPrice",
            "LineSalesTotal"
        }, document.Lines.Count, Function(rowIndex)
                                       ' rowIndex runs from 0 to Lines.Count - 1 and is written to
                                       ' sheet row rowIndex + 2, below the header.
                                       Return {
                                           document.Lines(rowIndex).CS_ComponentID,
                                           document.Lines(rowIndex).ComponentName,
                                           document.Lines(rowIndex).PartNumber,
                                           document.Lines(rowIndex).Quantity,
                                           document.Lines(rowIndex).UnitSalesPrice,
                                           document.Lines(rowIndex).LineSalesTotal
                                       }
                                   End Function)
    End Sub

    ''' <summary>
    ''' Writes the margin lines with the same header-then-rows layout as the sales export, using
    ''' nine columns instead of six.
    ''' </summary>
    Public Sub ExportQuoteMarginWorkbook(document As QuoteMarginDocument, workbookPath As String)
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If
        If String.IsNullOrWhiteSpace(workbookPath) Then
            Throw New ArgumentException("Output workbook path is required.", NameOf(workbookPath))
        End If

        ExportWorkbook(workbookPath, {
            "CS_ComponentID",
            "ComponentName",
            "PartNumber",
            "Quantity",
            "UnitCost",
            "LaborCost",
            "TotalCost",
            "SalesTotal",
            "MarginPercent"
        }, document.Lines.Count, Function(rowIndex)
                                       Return {
                                           document.Lines(rowIndex).CS_ComponentID,
                                           document.Lines(rowIndex).ComponentName,
                                           document.Lines(rowIndex).PartNumber,
                                           document.Lines(rowIndex).Quantity,
                                           document.Lines(rowIndex).UnitCost,
                                           document.Lines(rowIndex).LaborCost,
                                           document.Lines(rowIndex).TotalCost,
                                           document.Lines(rowIndex).SalesTotal,
                                           document.Lines(rowIndex).MarginPercent
                                       }
                                   End Function)
    End Sub

    ''' <summary>
    ''' Creates the output folder if needed, fills a new workbook and saves it to workbookPath.
    ''' Nothing is saved if an exception occurs before SaveAs, because the workbook is then closed
    ''' without saving.
    ''' </summary>
    Private Sub ExportWorkbook(workbookPath As String, headers As String(), rowCount As Integer, rowFactory As Func(Of Integer, Object()))
        Dim directoryPath = Path.GetDirectoryName(workbookPath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Dim excelApp As Excel.Application = Nothing
        Dim workbook As Excel.Workbook = Nothing
        Dim worksheet As Excel.Worksheet = Nothing

        Try
            excelApp = New Excel.Application()
            ' With alerts off, SaveAs replaces an existing file at the same path without a prompt.
            excelApp.DisplayAlerts = False
            workbook = excelApp.Workbooks.Add()
            worksheet = DirectCast(workbook.Worksheets(1), Excel.Worksheet)

            For h As Integer = 0 To headers.Length - 1
                worksheet.Cells(1, h + 1).Value2 = headers(h)
            Next

            For r As Integer = 0 To rowCount - 1
                Dim rowValues = rowFactory(r)
                ' Each row writes as many cells as its factory returned, so rows do not have to
                ' match the header count.
                For c As Integer = 0 To rowValues.Length - 1
                    worksheet.Cells(r + 2, c + 1).Value2 = rowValues(c)
                Next
            Next

            workbook.SaveAs(workbookPath)
        Finally
            If worksheet IsNot Nothing AndAlso Marshal.IsComObject(worksheet) Then Marshal.FinalReleaseComObject(worksheet)
            If workbook IsNot Nothing Then workbook.Close(False)
            If workbook IsNot Nothing AndAlso Marshal.IsComObject(workbook) Then Marshal.FinalReleaseComObject(workbook)
            If excelApp IsNot Nothing Then excelApp.Quit()
            If excelApp IsNot Nothing AndAlso Marshal.IsComObject(excelApp) Then Marshal.FinalReleaseComObject(excelApp)
        End Try
    End Sub

    ''' <summary>
    ''' Blank headers are skipped, and when two headers normalize to the same key, the leftmost
    ''' column wins.
    ''' </summary>
    Private Function GetHeaderMap(usedRange As Excel.Range) As Dictionary(Of String, Integer)
        Dim map = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim columnCount = usedRange.Columns.Count
        For c As Integer = 1 To columnCount
            Dim key = NormalizeHeader(GetCellText(usedRange, 1, c))
            If String.IsNullOrWhiteSpace(key) Then Continue For
            If Not map.ContainsKey(key) Then
                map.Add(key, c)
            End If
        Next
        Return map
    End Function

    ''' <summary>
    ''' The candidates must already be in normalized form (lowercase, no spaces or underscores)
    ''' because they are looked up against normalized keys.
    ''' </summary>
    Private Function GetColumn(headers As Dictionary(Of String, Integer), ParamArray candidates As String()) As Integer
        For Each candidate In candidates
            If headers.ContainsKey(candidate) Then
                Return headers(candidate)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Value2 gives the raw cell value without Excel's display formatting, and the invariant
    ''' culture keeps a decimal point in the converted text whatever the machine's locale.
    ''' </summary>
    Private Function GetCellText(usedRange As Excel.Range, rowIndex As Integer, columnIndex As Integer) As String
        If columnIndex <= 0 Then Return String.Empty
        Dim rawValue = usedRange.Cells(rowIndex, columnIndex).Value2
        If rawValue Is Nothing Then Return String.Empty
        Return Convert.ToString(rawValue, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' The invariant culture is tried first and then the current culture, so "1,234.50" gives
    ''' 1234.50 either way, and "(5)" gives -5 because NumberStyles.Any allows parentheses. Text
    ''' neither culture accepts becomes 0.
    ''' </summary>
    Private Function ParseDecimalSafe(value As String) As Decimal
        If String.IsNullOrWhiteSpace(value) Then Return 0D
        Dim result As Decimal
        If Decimal.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        If Decimal.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
            Return result
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Only spaces and underscores are removed, so "Unit_Sales Price" becomes "unitsalesprice" but
    ''' "Unit-Price" stays "unit-price" and matches no alias.
    ''' </summary>
    Private Function NormalizeHeader(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Trim().ToLowerInvariant().Replace(" ", "").Replace("_", "")
    End Function

End Class
