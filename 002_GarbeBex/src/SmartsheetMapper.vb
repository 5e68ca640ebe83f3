''' <summary>
''' Translates between four shapes: Smartsheet sheet and row objects, the RowData model, ProjectTask
''' objects, and API payload dictionaries. It relies on a column map that turns column names into
''' numeric IDs. Rows read from Smartsheet are keyed by column-ID strings, while rows built from
''' tasks are keyed by column names. ResolveKey lets the typed getters read either form, and
''' ToSmartsheetRow passes every key to the column map as it stands.
''' </summary>
Public Class SmartsheetMapper
    Implements ISmartsheetMapper

    Private ReadOnly _columnMap As IColumnIdMap

    Public Sub New(columnMap As IColumnIdMap)
        _columnMap = columnMap
    End Sub

    ' ----------------------------------------------------------
    ' Sheet -> SheetData
    ' ----------------------------------------------------------
    Public Function MapSheet(sheet As SmartsheetSheet) As SheetData Implements ISmartsheetMapper.MapSheet

        Dim result As New SheetData() With {
            .Id = sheet.Id.ToString(),
            .Name = sheet.Name,
            .Rows = New List(Of RowData)()
        }

        For Each row In sheet.Rows
            result.Rows.Add(FromSmartsheetRow(row))
        Next

        Return result
    End Function

    ' ----------------------------------------------------------
    ' SmartsheetRow -> RowData
    ' ----------------------------------------------------------
    Public Function FromSmartsheetRow(row As SmartsheetRow) As RowData Implements ISmartsheetMapper.FromSmartsheetRow

        ' A row that has no Smartsheet ID yet gets an Id of Nothing.
        Dim result As New RowData() With {
            .Id = If(row.Id.HasValue, row.Id.Value.ToString(), Nothing),
            .Cells = New Dictionary(Of String, Object)()
        }

        ' If a column ID repeats, the later cell's value replaces the earlier one.
        For Each cell In row.Cells
            ' Convert the long column ID to string
            result.Cells(cell.ColumnId.ToString()) = cell.Value
        Next

        ' Extract MsProjectUid using the string representation
        Dim msProjectUidKey = _columnMap.GetColumnId(SmartsheetColumnNames.MsProjectUid).ToString()
        ' The UID column is found by converting its name to an ID. For example, if the map gives
        ' 4711, the cell keyed "4711" is read, and its value becomes MsProjectUid, or Nothing when
        ' the value is Nothing.
        If result.Cells.ContainsKey(msProjectUidKey) Then
            result.MsProjectUid = result.Cells(msProjectUidKey)?.ToString()
        End If

        Return result
    End Function

    ' ----------------------------------------------------------
    ' RowData -> ProjectTask
    ' ----------------------------------------------------------
    Public Function ToProjectTask(row As RowData) As ProjectTask Implements ISmartsheetMapper.ToProjectTask

        ' UniqueId comes from the row's MsProjectUid property, not from a cell. Typed fields are
        ' Nothing when their cell is missing or fails to parse.
        Dim task As New ProjectTask() With {
            .UniqueId = row.MsProjectUid,
            .Name = GetString(row, SmartsheetColumnNames.TaskName),
            .Start = GetDate(row, SmartsheetColumnNames.Start),
            .Finish = GetDate(row, SmartsheetColumnNames.Finish),
            .Duration = GetDouble(row, SmartsheetColumnNames.Duration),
            .PercentComplete = GetDouble(row, SmartsheetColumnNames.PercentComplete),
            .Notes = GetString(row, SmartsheetColumnNames.Notes),
            .WorkType = GetString(row, SmartsheetColumnNames.WorkType)
        }

        ' Store all fields in Dictionary
        For Each kvp In row.Cells
            ' Every cell is also copied under its original key, whether that key is a column ID or
            ' a name.
            task.Fields(kvp.Key) = kvp.Value
        Next

        ' Store provider metadata
        task.ProviderMetadata("Source") = "Smartsheet"
        task.ProviderMetadata("RowId") = row.Id
        task.ProviderMetadata("SheetId") = row.ContainerId

        Return task
    End Function

    ' ----------------------------------------------------------
    ' ProjectTask -> RowData
    ' ----------------------------------------------------------
    Public Function TaskToRow(task As ProjectTask) As RowData Implements ISmartsheetMapper.TaskToRow

        ' The row built here has no Id and is keyed by column names rather than IDs.
        Dim row As New RowData() With {
            .MsProjectUid = task.UniqueId,
            .Cells = New Dictionary(Of String, Object)()
        }

        ' Fill canonical fields
        row.Cells(SmartsheetColumnNames.TaskName) = task.Name
        row.Cells(SmartsheetColumnNames.Start) = task.Start
        row.Cells(SmartsheetColumnNames.Finish) = task.Finish
        row.Cells(SmartsheetColumnNames.Duration) = task.Duration
        row.Cells(SmartsheetColumnNames.PercentComplete) = task.PercentComplete
        row.Cells(SmartsheetColumnNames.Notes) = task.Notes
        row.Cells(SmartsheetColumnNames.WorkType) = task.WorkType

        ' The UID is also written as a cell, so reading the row back from Smartsheet can recover
        ' MsProjectUid.
        row.Cells(SmartsheetColumnNames.MsProjectUid) = task.UniqueId

        Return row
    End Function

    ' ----------------------------------------------------------
    ' RowData -> Smartsheet API payload
    ' ----------------------------------------------------------
    Public Function ToSmartsheetRow(row As RowData) As Object Implements ISmartsheetMapper.ToSmartsheetRow

        Dim payload As New Dictionary(Of String, Object)()

        If Not String.IsNullOrEmpty(row.Id) Then
            ' Long.Parse throws on a non-numeric Id instead of skipping it.
            payload("id") = Long.Parse(row.Id)
        End If

        Dim cells As New List(Of Object)()

        For Each kvp In row.Cells
            Dim colIdStr = kvp.Key              ' string
            Dim value = kvp.Value

            Dim colId As Long = _columnMap.GetColumnId(colIdStr) ' <- native long

            cells.Add(New With {
            .columnId = colId,
            .value = NormalizeValue(value)
        })
        Next

        payload("cells") = cells
        Return payload
    End Function


    ' Converts values into Smartsheet-ready types
    Private Function NormalizeValue(value As Object) As Object
        ' A Nothing value stays Nothing, so the payload carries a null cell value.
        If value Is Nothing Then Return Nothing

        ' A local or unspecified time is shifted to UTC before formatting. For example, a local
        ' 09:00 at UTC+2 is sent as 07:00 followed by Z.
        If TypeOf value Is DateTime Then
            ' Formatted with a literal "Z" suffix after conversion to UTC.
            Return CDate(value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
        End If

        ' Numeric strings are included here too, so a string "42" is sent as the double 42.
        If IsNumeric(value) Then
            Return CDbl(value)
        End If

        ' Any other value is sent as its ToString text.
        Return value.ToString()
    End Function

    ' ----------------------------------------------------------
    ' Utility helpers
    ' ----------------------------------------------------------

    Private Function GetString(row As RowData, key As String) As String
        ' Returns Nothing both for a missing key and for a cell whose value is Nothing.
        key = ResolveKey(row, key)
        If row.Cells.ContainsKey(key) AndAlso row.Cells(key) IsNot Nothing Then
            Return row.Cells(key).ToString()
        End If
        Return Nothing
    End Function

    Private Function GetDouble(row As RowData, key As String) As Double?
        key = ResolveKey(row, key)
        If row.Cells.ContainsKey(key) AndAlso row.Cells(key) IsNot Nothing Then
            Dim d As Double
            ' Parsing uses the current culture. Text that does not parse gives Nothing rather than
            ' zero.
            If Double.TryParse(row.Cells(key).ToString(), d) Then
                Return d
            End If
        End If
        Return Nothing
    End Function

    Private Function GetDate(row As RowData, key As String) As DateTime?
        key = ResolveKey(row, key)
        If row.Cells.ContainsKey(key) AndAlso row.Cells(key) IsNot Nothing Then
            Dim dt As DateTime
            ' As with numbers, the current culture governs parsing, and unparseable text gives
            ' Nothing.
            If DateTime.TryParse(row.Cells(key).ToString(), dt) Then
                Return dt
            End If
        End If
        Return Nothing
    End Function

    ' Uses the column name when the row is keyed by names, else the column ID as a string.
    Private Function ResolveKey(row As RowData, name As String) As String
        Dim id As Long
        ' A row from TaskToRow already holds the name key, so the name is returned. A row from
        ' FromSmartsheetRow does not, so a mapped ID such as 4711 becomes "4711". An unmapped name
        ' is returned as is, and the getters then find no cell.
        If row.Cells.ContainsKey(name) OrElse Not _columnMap.TryGetColumnId(name, id) Then Return name
        Return id.ToString()
    End Function

End Class
