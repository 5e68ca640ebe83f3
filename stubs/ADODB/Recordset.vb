' Stand-in for ADODB.Recordset, Fields and Field over the ACE provider's Excel driver: runs the
' SELECT forms the add-in sends against a sheet of an .xlsx workbook, read through ClosedXML.
Namespace Global.ADODB

    ''' <summary>
    ''' A static, read-only snapshot of a query's rows. The query is
    ''' SELECT [DISTINCT] * | col[, col] FROM [Sheet$] [WHERE col = 'text' | col = ?] [ORDER BY col].
    ''' </summary>
    Public Class Recordset
        ''' <summary>
        ''' Only this one SELECT form is understood. Joins, WHERE operators other than =, AND/OR,
        ''' DESC and more than one ORDER BY column all fail here with the syntax error, although the
        ''' ACE provider accepts them.
        ''' </summary>
        Private Shared ReadOnly Syntax As New Regex(
            "^\s*SELECT\s+(?<distinct>DISTINCT\s+)?(?<columns>.+?)\s+FROM\s+\[(?<sheet>[^\]]+)\$\]" &
            "(?:\s+WHERE\s+(?<filter>\[[^\]]+\]|\w+)\s*=\s*(?<value>\?|'(?:[^']|'')*'))?" &
            "(?:\s+ORDER\s+BY\s+(?<order>\[[^\]]+\]|\w+))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Friend Names As String()
        Friend Rows As List(Of Object())
        Friend Position As Integer

        Public ReadOnly Property State As Integer
            Get
                Return If(Rows Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' On a closed recordset Rows is Nothing, so this throws a NullReferenceException. ADO
        ''' raises its own error when a closed object is used.
        ''' </summary>
        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        ''' <summary>
        ''' There is no EOF check. ADO raises an error when MoveNext is called while EOF is already
        ''' True, but this stub just moves Position further past the last row.
        ''' </summary>
        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub Close()
            Rows = Nothing
            Names = Nothing
        End Sub

        ''' <summary>
        ''' Runs Source, an SQL text on ActiveConnection or a Command. Every cursor is a static
        ''' snapshot here and nothing is written, whatever CursorType and LockType ask for.
        ''' </summary>
        Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing,
                        Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                        Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
            Dim sql As String, connection As Connection, parameters As New List(Of Parameter)
            If TypeOf Source Is Command Then
                Dim command = DirectCast(Source, Command)
                sql = command.CommandText
                connection = DirectCast(command.ActiveConnection, Connection)
                parameters = command.Parameters.Items
            Else
                sql = CStr(Source)
                connection = DirectCast(ActiveConnection, Connection)
            End If

            Dim query = Syntax.Match(sql)
            If Not query.Success Then Throw New COMException("Syntax error in query: " & sql, &H80040E14)

            Dim sheetNames As String() = Nothing
            Dim table = ReadSheet(connection, query.Groups("sheet").Value, sheetNames)

            If query.Groups("filter").Success Then
                Dim column = ColumnIndex(sheetNames, query.Groups("filter").Value)
                Dim wanted = query.Groups("value").Value
                wanted = If(wanted = "?", Convert.ToString(parameters(0).Value, CultureInfo.InvariantCulture),
                            wanted.Substring(1, wanted.Length - 2).Replace("''", "'"))
                table = table.Where(Function(row) Not IsDBNull(row(column)) AndAlso
                    String.Equals(Convert.ToString(row(column), CultureInfo.InvariantCulture), wanted, StringComparison.OrdinalIgnoreCase)).ToList()
            End If

            If query.Groups("order").Success Then
                Dim column = ColumnIndex(sheetNames, query.Groups("order").Value)
                table = table.OrderBy(Function(row) row(column), Comparer(Of Object).Create(AddressOf CompareValues)).ToList()
            End If

            Dim selected = query.Groups("columns").Value.Trim()
            Dim columns = If(selected = "*", Enumerable.Range(0, sheetNames.Length).ToArray(),
                             selected.Split(","c).Select(Function(name) ColumnIndex(sheetNames, name.Trim())).ToArray())
            Dim result = table.Select(Function(row) columns.Select(Function(c) row(c)).ToArray()).ToList()
            If query.Groups("distinct").Success Then
                Dim seen As New HashSet(Of String)
                result = result.Where(Function(row) seen.Add(String.Join(vbNullChar, row.Select(Function(v) If(IsDBNull(v), "", v.GetType().Name & ":" & Convert.ToString(v, CultureInfo.InvariantCulture)))))).ToList()
            End If

            Names = columns.Select(Function(c) sheetNames(c)).ToArray()
            Rows = result
            Position = 0
        End Sub

        ' The used block of the sheet: column names from its first row (F1, F2, ... where blank or
        ' with HDR=NO), then one row per sheet row, empty cells as DBNull. A column whose filled
        ' cells are not all of one type comes back as text, as with IMEX=1.
        Private Shared Function ReadSheet(connection As Connection, sheetName As String, ByRef names As String()) As List(Of Object())
            Using stream As New FileStream(connection.WorkbookPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  book As New XLWorkbook(stream)
                Dim sheet = book.Worksheets.FirstOrDefault(Function(candidate) String.Equals(candidate.Name, sheetName, StringComparison.OrdinalIgnoreCase))
                If sheet Is Nothing Then
                    Throw New COMException("The Microsoft Access database engine could not find the object '" & sheetName & "$'. Make sure the object exists and that you spell its name and the path name correctly.", &H80040E37)
                End If

                Dim used = sheet.RangeUsed()
                names = New String() {}
                Dim rows As New List(Of Object())
                If used Is Nothing Then Return rows

                Dim cells = Enumerable.Range(1, used.RowCount()).Select(Function(r) Enumerable.Range(1, used.ColumnCount()).
                    Select(Function(c) used.Cell(r, c)).ToArray()).ToList()
                If connection.FirstRowHasNames Then
                    names = cells(0).Select(Function(c, i) If(c.GetFormattedString().Trim() = "", "F" & (i + 1), c.GetFormattedString().Trim())).ToArray()
                    cells.RemoveAt(0)
                Else
                    names = Enumerable.Range(1, used.ColumnCount()).Select(Function(i) "F" & i).ToArray()
                End If

                Dim asText = Enumerable.Range(0, names.Length).Select(Function(i) cells.Select(Function(r) r(i).Value.Type).
                    Where(Function(t) t <> XLDataType.Blank).Distinct().Count() > 1).ToArray()
                For Each r In cells
                    rows.Add(r.Select(Function(c, i) CellValue(c, asText(i))).ToArray())
                Next
                Return rows
            End Using
        End Function

        Private Shared Function CellValue(cell As IXLCell, asText As Boolean) As Object
            Dim content = cell.Value
            Select Case content.Type
                Case XLDataType.Blank, XLDataType.Error
                    Return DBNull.Value
                Case XLDataType.Text
                    If content.GetText() = "" Then Return DBNull.Value
                    Return content.GetText()
            End Select
            If asText Then Return cell.GetFormattedString()
            Select Case content.Type
                Case XLDataType.Number
                    Return content.GetNumber()
                Case XLDataType.Boolean
                    Return content.GetBoolean()
                Case XLDataType.DateTime
                    Return content.GetDateTime()
                Case Else
                    Return Date.FromOADate(content.GetTimeSpan().TotalDays)
            End Select
        End Function

        Private Shared Function ColumnIndex(names As String(), name As String) As Integer
            Dim index = Array.FindIndex(names, Function(n) String.Equals(n, name.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New COMException("No value given for one or more required parameters.", &H80040E10)
            Return index
        End Function

        ' Nulls first; text without regard to case; numbers, dates and booleans by value.
        Private Shared Function CompareValues(a As Object, b As Object) As Integer
            If IsDBNull(a) OrElse IsDBNull(b) Then Return If(IsDBNull(a), If(IsDBNull(b), 0, -1), 1)
            If TypeOf a Is String Then Return String.Compare(CStr(a), CStr(b), StringComparison.CurrentCultureIgnoreCase)
            Return DirectCast(a, IComparable).CompareTo(b)
        End Function
    End Class

    ''' <summary>The columns of a recordset's current row, by name or by position from 0.</summary>
    Public Class Fields
        Private ReadOnly _recordset As Recordset

        Friend Sub New(recordset As Recordset)
            _recordset = recordset
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim column = If(TypeOf Index Is String,
                                Array.FindIndex(_recordset.Names, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase)),
                                CInt(Index))
                If column < 0 OrElse column >= _recordset.Names.Length Then
                    Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", &H800A0CC1)
                End If
                Return New Field(_recordset, column)
            End Get
        End Property
    End Class

    ''' <summary>One column of the current row.</summary>
    Public Class Field
        Private ReadOnly _recordset As Recordset
        Private ReadOnly _column As Integer

        Friend Sub New(recordset As Recordset, column As Integer)
            _recordset = recordset
            _column = column
        End Sub

        Public ReadOnly Property Value As Object
            Get
                If _recordset.EOF Then
                    Throw New COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", &H800A0BCD)
                End If
                Return _recordset.Rows(_recordset.Position)(_column)
            End Get
        End Property
    End Class

End Namespace
