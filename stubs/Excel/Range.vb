' Stand-in for Microsoft.Office.Interop.Excel.Range: a block of cells of a ClosedXML worksheet, with
' the members the add-in calls.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' A rectangular block of cells, rows first-to-last and columns first-to-last (1-based). Value,
    ''' Value2 and Text read the top-left cell, which is what the callers address.
    ''' </summary>
    Public Class Range
        Friend ReadOnly Sheet As IXLWorksheet
        Friend ReadOnly Row1, Col1, Row2, Col2 As Integer
        Private ReadOnly _kind As RangeKind

        Private Shared ReadOnly ErrorCodes As Integer() = {2000, 2007, 2015, 2023, 2029, 2036, 2042}

        Friend Sub New(sheet As IXLWorksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, Optional kind As RangeKind = RangeKind.Cells)
            Me.Sheet = sheet
            Me.Row1 = row1
            Me.Col1 = col1
            Me.Row2 = row2
            Me.Col2 = col2
            _kind = kind
        End Sub

        Friend ReadOnly Property Area As IXLRange
            Get
                Return Sheet.Range(Row1, Col1, Row2, Col2)
            End Get
        End Property

        ''' <summary>
        ''' Item(row, column) is a cell counted from this range's top-left cell; Item(n) is the n-th
        ''' row (the callers index Rows only); Item("A:J") is an address. Setting it sets the value,
        ''' as in Cells(r, c) = value.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If Not Application.IsOmitted(ColumnIndex) Then Return Cell(Row1 + CInt(RowIndex) - 1, Col1 + CInt(ColumnIndex) - 1)
                If TypeOf RowIndex Is String Then Return Range(RowIndex)
                Dim n = CInt(RowIndex) - 1
                Return New Range(Sheet, Row1 + n, Col1, Row1 + n, Col2)
            End Get
            Set(value As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value2 = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Row1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Col1
            End Get
        End Property

        ''' <summary>Rows of Rows, columns of Columns, cells otherwise (overflows for a whole sheet, as in Excel).</summary>
        Public ReadOnly Property Count As Integer
            Get
                Select Case _kind
                    Case RangeKind.Rows
                        Return Row2 - Row1 + 1
                    Case RangeKind.Columns
                        Return Col2 - Col1 + 1
                    Case Else
                        Return (Row2 - Row1 + 1) * (Col2 - Col1 + 1)
                End Select
            End Get
        End Property

        ''' <summary>An address relative to this range's top-left cell: "A1", "A1:J5", "A:J" or "3:5"; or the block between two cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first = Resolve(Cell1)
                If Application.IsOmitted(Cell2) Then Return first
                Dim second = Resolve(Cell2)
                Return New Range(Sheet, Math.Min(first.Row1, second.Row1), Math.Min(first.Col1, second.Col1),
                                 Math.Max(first.Row2, second.Row2), Math.Max(first.Col2, second.Col2))
            End Get
        End Property

        ''' <summary>The range moved down RowOffset rows and right ColumnOffset columns.</summary>
        Public ReadOnly Property Offset(RowOffset As Object, ColumnOffset As Object) As Range
            Get
                Dim down = CInt(RowOffset), across = CInt(ColumnOffset)
                Return New Range(Sheet, Row1 + down, Col1 + across, Row2 + down, Col2 + across)
            End Get
        End Property

        ''' <summary>
        ''' Ctrl+Up from the top-left cell (xlUp, the one direction declared): the top of the filled
        ''' block it stands in, else the next filled cell above, else row 1.
        ''' </summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim filled As New HashSet(Of Integer)(Sheet.Column(Col1).CellsUsed(XLCellsUsedOptions.Contents).Select(Function(c) c.Address.RowNumber))
                Dim r = Row1
                If filled.Contains(r) AndAlso filled.Contains(r - 1) Then
                    While r > 1 AndAlso filled.Contains(r - 1)
                        r -= 1
                    End While
                Else
                    While r > 1
                        r -= 1
                        If filled.Contains(r) Then Exit While
                    End While
                End If
                Return Cell(r, Col1)
            End Get
        End Property

        ''' <summary>xlCellTypeLastCell: the cell at the sheet's last used row and last used column (A1 when empty).</summary>
        Public Function SpecialCells(Type As XlCellType) As Range
            Dim used = Sheet.RangeUsed(XLCellsUsedOptions.All)
            If used Is Nothing Then Return Cell(1, 1)
            Return Cell(used.LastRow().RowNumber(), used.LastColumn().ColumnNumber())
        End Function

        ''' <summary>The top-left cell as displayed (its number format applied).</summary>
        Public ReadOnly Property Text As Object
            Get
                Return Sheet.Cell(Row1, Col1).GetFormattedString()
            End Get
        End Property

        ''' <summary>The top-left cell's value: Nothing when empty, Double, String, Boolean, Date, or an error code.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return Read(True)
            End Get
        End Property

        ''' <summary>As Value, but dates and times come as Double serial numbers. Setting it sets the top-left cell (the callers set single cells).</summary>
        Public Property Value2 As Object
            Get
                Return Read(False)
            End Get
            Set(value As Object)
                Sheet.Cell(Row1, Col1).Value = XLCellValue.FromObject(If(TypeOf value Is DBNull, Nothing, value), CultureInfo.InvariantCulture)
            End Set
        End Property

        ''' <summary>Best-fit widths for the range's columns (the callers fit whole columns).</summary>
        Public Sub AutoFit()
            Sheet.Columns(Col1, Col2).AdjustToContents()
        End Sub

        ''' <summary>Deletes the range's rows (the callers delete whole rows).</summary>
        Public Sub Delete()
            Sheet.Rows(Row1, Row2).Delete()
        End Sub

        Private Function Cell(r As Integer, c As Integer) As Range
            Return New Range(Sheet, r, c, r, c)
        End Function

        Private Function Read(asDate As Boolean) As Object
            Dim content = Sheet.Cell(Row1, Col1).Value
            Select Case content.Type
                Case XLDataType.Blank
                    Return Nothing
                Case XLDataType.Boolean
                    Return content.GetBoolean()
                Case XLDataType.Number
                    Return content.GetNumber()
                Case XLDataType.Text
                    Return content.GetText()
                Case XLDataType.DateTime
                    If asDate Then Return content.GetDateTime()
                    Return content.GetDateTime().ToOADate()
                Case XLDataType.TimeSpan
                    If asDate Then Return Date.FromOADate(content.GetTimeSpan().TotalDays)
                    Return content.GetTimeSpan().TotalDays
                Case Else
                    ' Error cells give Excel's CVErr code, e.g. #DIV/0! = &H800A07D7.
                    Return &H800A0000 + ErrorCodes(CInt(content.GetError()))
            End Select
        End Function

        ' A1-style address relative to this range's top-left cell; a missing row or column part
        ' means whole columns or whole rows.
        Private Function Resolve(address As Object) As Range
            If TypeOf address Is Range Then Return DirectCast(address, Range)
            Dim parts = CStr(address).Replace("$", "").Split(":"c)
            Dim first = ParseReference(parts(0)), last = ParseReference(parts(parts.Length - 1))
            Return New Range(Sheet, Row1 - 1 + If(first(0) = 0, 1, first(0)), Col1 - 1 + If(first(1) = 0, 1, first(1)),
                             Row1 - 1 + If(last(0) = 0, XLHelper.MaxRowNumber, last(0)), Col1 - 1 + If(last(1) = 0, XLHelper.MaxColumnNumber, last(1)))
        End Function

        Private Shared Function ParseReference(reference As String) As Integer()
            Dim letters = New String(reference.Trim().TakeWhile(AddressOf Char.IsLetter).ToArray())
            Dim digits = reference.Trim().Substring(letters.Length)
            Return {If(digits = "", 0, Integer.Parse(digits)), If(letters = "", 0, XLHelper.GetColumnNumberFromLetter(letters))}
        End Function
    End Class

    ''' <summary>What Count counts in a range: cells, or the rows or columns of Rows and Columns.</summary>
    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

End Namespace
