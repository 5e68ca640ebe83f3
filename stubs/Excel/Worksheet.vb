' Stand-in for Microsoft.Office.Interop.Excel: Worksheet, ListObjects, ListObject and the enums the
' add-in uses, over ClosedXML worksheets and tables.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>One worksheet of an open workbook.</summary>
    Public Class Worksheet
        Friend ReadOnly Sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        ''' <summary>Every cell of the sheet; Cells(row, column) is one cell.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>From the first to the last used cell (values or formatting); A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used = Sheet.RangeUsed(XLCellsUsedOptions.All)
                If used Is Nothing Then Return New Range(Sheet, 1, 1, 1, 1)
                Return New Range(Sheet, used.FirstRow().RowNumber(), used.FirstColumn().ColumnNumber(),
                                 used.LastRow().RowNumber(), used.LastColumn().ColumnNumber())
            End Get
        End Property

        ''' <summary>A range by address: Range("A1"), Range("A:J"), or Range("A1", "J12") for the block between two cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return Cells.Range(Cell1, Cell2)
            End Get
        End Property

        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Sheet)
            End Get
        End Property
    End Class

    ''' <summary>The tables (list objects) of a worksheet.</summary>
    Public Class ListObjects
        Implements IEnumerable

        Private ReadOnly _sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            _sheet = sheet
        End Sub

        ''' <summary>
        ''' Makes a table of the Source range, its first row being the header row (xlYes). LinkSource
        ''' and Destination apply to external sources only, not to xlSrcRange.
        ''' </summary>
        Public Function Add(SourceType As XlListObjectSourceType, Source As Object, Optional LinkSource As Object = Nothing,
                            Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlYes,
                            Optional Destination As Object = Nothing) As ListObject
            Return New ListObject(DirectCast(Source, Range).Area.CreateTable())
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each table In _sheet.Tables
                Yield New ListObject(table)
            Next
        End Function
    End Class

    ''' <summary>One table of a worksheet.</summary>
    Public Class ListObject
        Private ReadOnly _table As IXLTable

        Friend Sub New(table As IXLTable)
            _table = table
        End Sub

        Public Property Name As String
            Get
                Return _table.Name
            End Get
            Set(value As String)
                _table.Name = value
            End Set
        End Property

        ''' <summary>The table style by name, such as "TableStyleMedium2".</summary>
        Public WriteOnly Property TableStyle As Object
            Set(value As Object)
                _table.Theme = XLTableTheme.FromName(CStr(value))
            End Set
        End Property

        ''' <summary>Moves the table onto a new range, header row first.</summary>
        Public Sub Resize(Range As Range)
            _table.Resize(Range.Area)
        End Sub
    End Class

    Public Enum XlCellType
        xlCellTypeLastCell = 11
    End Enum

    Public Enum XlDirection
        xlUp = -4162
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum

    Public Enum XlListObjectSourceType
        xlSrcRange = 1
    End Enum

    Public Enum XlYesNoGuess
        xlYes = 1
    End Enum

End Namespace
