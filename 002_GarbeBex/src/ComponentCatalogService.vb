' Keeps a component catalog as an XML file in the working folder, checks it against an XSD schema,
' and serves parsed entries from an in-memory cache. Reads go through GetCatalog. On the first
' call per instance it tries a repository pull, writes a default schema or empty catalog if either
' is missing, validates the file and parses it into a dictionary keyed by ID. Writes come either
' from an editor list or from a legacy Excel workbook. Each one takes an exclusive lock file,
' rebuilds the whole document, validates it as a temp file, backs up the old file, overwrites it
' and clears the cache so the next read reloads. The import path also asks the user, through
' message boxes and input boxes, to fix duplicate IDs and missing required fields before the
' shared validation runs.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Schema

''' <summary>
''' Each instance carries its own cache and one-shot flags, so two instances hold separate caches
''' and each makes its own repository sync and legacy import attempt.
''' </summary>
Friend Class ComponentCatalogService
    ''' <summary>
    ''' All three paths are fixed in the constructor from the working folder, so an existing
    ''' instance keeps using the folder that was current when it was built.
    ''' </summary>
    Private ReadOnly catalogFilePath As String
    Private ReadOnly schemaFilePath As String
    ''' <summary>
    ''' Used only as an exclusive-open marker by AcquireCatalogWriteLock; the code never reads or
    ''' writes its content.
    ''' </summary>
    Private ReadOnly lockFilePath As String

    ''' <summary>
    ''' Nothing means the file must be read again. GetCatalog fills this on a successful load, and
    ''' SaveCatalogDocument sets it back to Nothing after replacing the file. A failed load leaves
    ''' it Nothing, so the next read tries again.
    ''' </summary>
    Private cachedComponents As Dictionary(Of Integer, ComponentCatalogEntry)
    ''' <summary>
    ''' Set before the import runs, so the legacy workbook is tried at most once per instance, even
    ''' when the import fails or is canceled.
    ''' </summary>
    Private legacyImportAttempted As Boolean = False
    ''' <summary>
    ''' Becomes True after the first sync attempt, whether the sync worked, threw, or was skipped
    ''' because no repository is configured.
    ''' </summary>
    Private catalogSyncAttempted As Boolean = False

    Public Sub New()
        catalogFilePath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "ComponentCatalog.xml")
        schemaFilePath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "ComponentCatalog.xsd")
        lockFilePath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "ComponentCatalog.lock")
    End Sub

    ''' <summary>
    ''' Returns False and sets taskValue to 0 when the component is unknown or has no parsed value
    ''' for the task. Task text that was not an integer is dropped at load time, so it also counts
    ''' as missing. Going through TryGetComponent means a first lookup in an empty catalog can start
    ''' the legacy import.
    ''' </summary>
    Public Function TryGetTaskValue(componentId As Integer, taskName As String, ByRef taskValue As Integer) As Boolean
        taskValue = 0

        Dim component As ComponentCatalogEntry = Nothing
        If Not TryGetComponent(componentId, component) Then
            Return False
        End If

        If component.TaskValues.ContainsKey(taskName) Then
            taskValue = component.TaskValues(taskName)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Unlike TryGetTaskValue, a missing entry or task gives 0, so an absent value and a stored 0
    ''' look the same. GetEditableComponents relies on this to fill every hour field.
    ''' </summary>
    Private Function GetTaskValue(entry As ComponentCatalogEntry, taskName As String) As Integer
        If entry Is Nothing Then
            Return 0
        End If

        Dim value As Integer = 0
        If entry.TaskValues.TryGetValue(taskName, value) Then
            Return value
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Items are checked in list order and the first failure stops the loop, with its text placed
    ''' in validationMessage. On success the message is left as it was. Nothing items are skipped.
    ''' IDs must be positive and unique, and name, part number and type must be non-blank.
    ''' </summary>
    Private Function ValidateEditableComponents(components As List(Of ComponentCatalogEditableItem), ByRef validationMessage As String) As Boolean
        Dim usedIds As New HashSet(Of Integer)()
        Dim usedPartNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each component In components
            If component Is Nothing Then
                Continue For
            End If

            If component.ID <= 0 Then
                validationMessage = "Component ID must be greater than 0."
                Return False
            End If

            If usedIds.Contains(component.ID) Then
                validationMessage = "Duplicate component ID detected: " & component.ID
                Return False
            End If
            usedIds.Add(component.ID)

            If String.IsNullOrWhiteSpace(component.Component_Name) Then
                validationMessage = "Component_Name is required for ID " & component.ID
                Return False
            End If

            If String.IsNullOrWhiteSpace(component.Part_Number) Then
                validationMessage = "Part_Number is required for ID " & component.ID
                Return False
            End If

            ' Part numbers are compared trimmed and ignoring case, so "ab-1" and " AB-1 " collide.
            ' Only the trimmed copy goes into the set; the stored Part_Number keeps its spaces and
            ' is written to XML as entered.
            Dim partNumber = component.Part_Number.Trim()
            If usedPartNumbers.Contains(partNumber) Then
                validationMessage = "Duplicate Part_Number detected: " & partNumber
                Return False
            End If
            usedPartNumbers.Add(partNumber)

            If String.IsNullOrWhiteSpace(component.Component_Type) Then
                validationMessage = "Component_Type is required for ID " & component.ID
                Return False
            End If

            ' The schema types hours as xs:int, which accepts negatives, so this check is where
            ' negative hours are refused before a write.
            If Not AreTaskHoursValid(component) Then
                validationMessage = "Task/hour values must be non-negative for ID " & component.ID
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Each of the eleven task fields must be zero or more. The list matches the TaskHours children
    ''' that the save and import paths write.
    ''' </summary>
    Private Function AreTaskHoursValid(component As ComponentCatalogEditableItem) As Boolean
        Return component.Architecture_Design >= 0 AndAlso
               component.Software_Implementation >= 0 AndAlso
               component.Code_Review >= 0 AndAlso
               component.Documentation >= 0 AndAlso
               component.HW_Design >= 0 AndAlso
               component.Procurement >= 0 AndAlso
               component.Material_Costs >= 0 AndAlso
               component.Build >= 0 AndAlso
               component.Testing >= 0 AndAlso
               component.Engineering_Release >= 0 AndAlso
               component.Integration >= 0
    End Function

    ''' <summary>
    ''' Builds one summary per cached entry, reading text fields by element name, so a missing
    ''' element yields an empty string. An unreadable catalog gives an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetComponentSummaries(Optional includeObsolete As Boolean = True) As List(Of ComponentCatalogSummary)
        Dim results As New List(Of ComponentCatalogSummary)()
        Dim catalog = GetCatalog()
        If catalog Is Nothing Then
            Return results
        End If

        For Each item In catalog
            Dim value = item.Value
            ' IsObsolete is parsed leniently, so a missing element means not obsolete. When
            ' includeObsolete is False, obsolete entries are dropped.
            Dim isObsolete = ParseBooleanField(GetFieldValue(value, "IsObsolete"))
            If Not includeObsolete AndAlso isObsolete Then
                Continue For
            End If

            results.Add(New ComponentCatalogSummary() With {
                .ID = item.Key,
                .Name = GetFieldValue(value, "Component_Name"),
                .InstrumentType = GetFieldValue(value, "Instrument_Type"),
                .ComponentType = GetFieldValue(value, "Component_Type"),
                .Description = GetFieldValue(value, "Description"),
                .IsObsolete = isObsolete
            })
        Next

        ' Sorted by name ignoring case. List.Sort is not stable, so entries with equal names may
        ' come back in any order.
        results.Sort(Function(left, right) StringComparer.OrdinalIgnoreCase.Compare(left.Name, right.Name))
        Return results
    End Function

    ''' <summary>
    ''' Collects instrument types from the summaries, skipping blanks and keeping the first spelling
    ''' seen for each case-insensitive value. Summaries arrive sorted by component name, so that
    ''' spelling comes from the alphabetically first component. Example: 'Pump' on component 'Alpha'
    ''' and 'PUMP' on 'Beta' yield just 'Pump'.
    ''' </summary>
    Public Function GetDistinctInstrumentTypes(Optional includeObsolete As Boolean = True) As List(Of String)
        Dim values As New List(Of String)()

        For Each summary In GetComponentSummaries(includeObsolete)
            If String.IsNullOrWhiteSpace(summary.InstrumentType) Then
                Continue For
            End If

            Dim alreadyPresent As Boolean = False
            ' A linear scan over the kept values, rather than a case-insensitive set, keeps the
            ' original casing of the first match. The cost grows with the square of the number of
            ' distinct types.
            For Each existing In values
                If String.Equals(existing, summary.InstrumentType, StringComparison.OrdinalIgnoreCase) Then
                    alreadyPresent = True
                    Exit For
                End If
            Next

            If Not alreadyPresent Then
                values.Add(summary.InstrumentType)
            End If
        Next

        values.Sort(StringComparer.OrdinalIgnoreCase)
        Return values
    End Function

    ''' <summary>
    ''' Creates new editable objects for every cached entry, obsolete ones included, with any
    ''' missing task hour set to 0, sorted by ID. Changing these objects does not touch the cache
    ''' until they are passed to SaveEditableComponents.
    ''' </summary>
    Public Function GetEditableComponents() As List(Of ComponentCatalogEditableItem)
        Dim editableComponents As New List(Of ComponentCatalogEditableItem)()
        Dim catalog = GetCatalog()
        If catalog Is Nothing Then
            Return editableComponents
        End If

        For Each item In catalog
            Dim value = item.Value
            editableComponents.Add(New ComponentCatalogEditableItem() With {
                .ID = item.Key,
                .Component_Name = GetFieldValue(value, "Component_Name"),
                .Part_Number = GetFieldValue(value, "Part_Number"),
                .Component_Type = GetFieldValue(value, "Component_Type"),
                .Instrument_Type = GetFieldValue(value, "Instrument_Type"),
                .Description = GetFieldValue(value, "Description"),
                .IsObsolete = ParseBooleanField(GetFieldValue(value, "IsObsolete")),
                .Architecture_Design = GetTaskValue(value, "Architecture_Design"),
                .Software_Implementation = GetTaskValue(value, "Software_Implementation"),
                .Code_Review = GetTaskValue(value, "Code_Review"),
                .Documentation = GetTaskValue(value, "Documentation"),
                .HW_Design = GetTaskValue(value, "HW_Design"),
                .Procurement = GetTaskValue(value, "Procurement"),
                .Material_Costs = GetTaskValue(value, "Material_Costs"),
                .Build = GetTaskValue(value, "Build"),
                .Testing = GetTaskValue(value, "Testing"),
                .Engineering_Release = GetTaskValue(value, "Engineering_Release"),
                .Integration = GetTaskValue(value, "Integration")
            })
        Next

        editableComponents.Sort(Function(left, right) left.ID.CompareTo(right.ID))
        Return editableComponents
    End Function

    ''' <summary>
    ''' Replaces the whole catalog with the given list. Steps run in this order: argument check,
    ''' file setup, validation, lock, rebuild, then SaveCatalogDocument for the schema check, backup
    ''' and overwrite. Validation runs before the lock, so bad input fails at once without waiting.
    ''' Each failure returns False with a message.
    ''' </summary>
    Public Function SaveEditableComponents(components As List(Of ComponentCatalogEditableItem), ByRef validationMessage As String) As Boolean
        validationMessage = String.Empty

        If components Is Nothing Then
            validationMessage = "No components were provided."
            Return False
        End If

        If Not EnsureCatalogFiles() Then
            validationMessage = "Unable to initialize catalog files."
            Return False
        End If

        If Not ValidateEditableComponents(components, validationMessage) Then
            Return False
        End If

        ' Up to eight tries about 150 ms apart. If another holder keeps the lock file open that
        ' long, the save gives up with a message instead of waiting.
        Dim writeLock As FileStream = AcquireCatalogWriteLock()
        If writeLock Is Nothing Then
            validationMessage = "Component catalog is currently in use by another process. Try again."
            Return False
        End If

        Try
            Dim xmlDoc As New XmlDocument()
            Dim xmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            xmlDoc.AppendChild(xmlDeclaration)

            Dim rootElement = xmlDoc.CreateElement("ComponentCatalog")
            xmlDoc.AppendChild(rootElement)

            Dim componentsElement = xmlDoc.CreateElement("Components")
            rootElement.AppendChild(componentsElement)

            ' Sorting changes the caller's list in place; the file is written in ascending ID
            ' order.
            components.Sort(Function(left, right) left.ID.CompareTo(right.ID))
            For Each component In components
                ' Child elements must be appended in the exact order of the schema's xs:sequence,
                ' ID first and TaskHours last. Any other order makes the temp file fail validation
                ' and the save return False.
                Dim componentElement = xmlDoc.CreateElement("Component")
                AppendTextElement(xmlDoc, componentElement, "ID", component.ID.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, componentElement, "Component_Name", component.Component_Name)
                AppendTextElement(xmlDoc, componentElement, "Part_Number", component.Part_Number)
                AppendTextElement(xmlDoc, componentElement, "Component_Type", component.Component_Type)
                AppendTextElement(xmlDoc, componentElement, "Instrument_Type", component.Instrument_Type)
                AppendTextElement(xmlDoc, componentElement, "Description", component.Description)
                ' Boolean.ToString gives 'True' or 'False', which xs:boolean rejects. Lowercasing
                ' gives 'true' or 'false', which the schema accepts.
                AppendTextElement(xmlDoc, componentElement, "IsObsolete", component.IsObsolete.ToString().ToLowerInvariant())

                ' All eleven hours are always written, so a file saved here never relies on the
                ' schema's minOccurs of 0 for them.
                Dim taskHoursElement = xmlDoc.CreateElement("TaskHours")
                AppendTextElement(xmlDoc, taskHoursElement, "Architecture_Design", component.Architecture_Design.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Software_Implementation", component.Software_Implementation.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Code_Review", component.Code_Review.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Documentation", component.Documentation.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "HW_Design", component.HW_Design.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Procurement", component.Procurement.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Material_Costs", component.Material_Costs.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Build", component.Build.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Testing", component.Testing.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Engineering_Release", component.Engineering_Release.ToString(CultureInfo.InvariantCulture))
                AppendTextElement(xmlDoc, taskHoursElement, "Integration", component.Integration.ToString(CultureInfo.InvariantCulture))

                componentElement.AppendChild(taskHoursElement)
                componentsElement.AppendChild(componentElement)
            Next

            ' SaveCatalogDocument writes, validates and swaps the file, and fills
            ' validationMessage on failure. Its result is returned while the lock is still held,
            ' and the Finally releases the lock afterwards.
            Return SaveCatalogDocument(xmlDoc, validationMessage)
        Catch
            ' Err.Description holds the message of the exception caught here; a blank one falls
            ' back to a fixed text.
            validationMessage = If(String.IsNullOrWhiteSpace(Err.Description), "Failed to save component catalog.", Err.Description)
            Return False
        Finally
            ' Disposing the stream closes the lock file and lets the next writer in. Errors on
            ' close are swallowed so they cannot replace the save result.
            Try
                writeLock.Dispose()
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole catalog with the rows of the sheet named Sheet1; entries that exist only
    ''' in the current catalog are not kept. Outcomes come back in the result object, not as
    ''' exceptions: SkippedCount for rows whose ID is not an integer, ImportedCount for rows read,
    ''' and Success only once the new file is saved. Between reading and saving, the user may be
    ''' asked to fix duplicate IDs and missing required fields.
    ''' </summary>
    Public Function ImportFromLegacyExcel(excelFilePath As String) As ComponentCatalogImportResult
        Dim result As New ComponentCatalogImportResult() With {.SourcePath = excelFilePath}

        If String.IsNullOrWhiteSpace(excelFilePath) OrElse Not IO.File.Exists(excelFilePath) Then
            result.ErrorMessage = "Source workbook was not found."
            Return result
        End If

        If Not EnsureCatalogFiles() Then
            result.ErrorMessage = "Unable to initialize component catalog files."
            Return result
        End If

        ' Declared outside the Try so the Finally can close whatever was opened before a failure.
        Dim connection As ADODB.Connection = Nothing
        Dim recordset As ADODB.Recordset = Nothing
        Dim writeLock As FileStream = Nothing

        Try
            connection = New ADODB.Connection()
            recordset = New ADODB.Recordset()

            ' The lock is taken before the workbook is opened, so a busy catalog returns an error
            ' without touching the workbook. The Finally still runs; the unopened ADODB objects
            ' are closed, so it skips them.
            writeLock = AcquireCatalogWriteLock()
            If writeLock Is Nothing Then
                result.ErrorMessage = "Component catalog is currently in use by another process. Try again."
                Return result
            End If

            ' The ACE OLE DB provider reads the .xlsx. HDR=YES takes column names from the first
            ' row so fields can be read by header. IMEX=1 reads mixed-type columns as text, which
            ' is why every value below is parsed from a string.
            Dim connectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & excelFilePath & ";Extended Properties=""Excel 12.0;HDR=YES;IMEX=1"";"
            connection.Open(connectionString)
            ' Static, read-only cursor over every data row. Column headers are expected to match
            ' the catalog element names exactly.
            recordset.Open("SELECT * FROM [Sheet1$]", connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

            Dim importedComponents As New List(Of ComponentCatalogEditableItem)()

            While Not recordset.EOF
                Dim parsedId As Integer
                ' A row with an empty, missing or non-integer ID is counted as skipped and never
                ' reaches the catalog. Every other field falls back to empty text or 0.
                If Not Integer.TryParse(ReadRecordField(recordset, "ID"), parsedId) Then
                    result.SkippedCount += 1
                    recordset.MoveNext()
                    Continue While
                End If

                Dim importedComponent As New ComponentCatalogEditableItem With {
                    .ID = parsedId,
                    .Component_Name = ReadRecordField(recordset, "Component_Name"),
                    .Part_Number = ReadRecordField(recordset, "Part_Number"),
                    .Component_Type = ReadRecordField(recordset, "Component_Type"),
                    .Instrument_Type = ReadRecordField(recordset, "Instrument_Type"),
                    .Description = ReadRecordField(recordset, "Description"),
                    .IsObsolete = ParseLegacyBoolean(ReadRecordField(recordset, "IsObsolete")),
                    .Architecture_Design = ParseTaskHourValue(ReadRecordField(recordset, "Architecture_Design")),
                    .Software_Implementation = ParseTaskHourValue(ReadRecordField(recordset, "Software_Implementation")),
                    .Code_Review = ParseTaskHourValue(ReadRecordField(recordset, "Code_Review")),
                    .Documentation = ParseTaskHourValue(ReadRecordField(recordset, "Documentation")),
                    .HW_Design = ParseTaskHourValue(ReadRecordField(recordset, "HW_Design")),
                    .Procurement = ParseTaskHourValue(ReadRecordField(recordset, "Procurement")),
                    .Material_Costs = ParseTaskHourValue(ReadRecordField(recordset, "Material_Costs")),
                    .Build = ParseTaskHourValue(ReadRecordField(recordset, "Build")),
                    .Testing = ParseTaskHourValue(ReadRecordField(recordset, "Testing")),
                    .Engineering_Release = ParseTaskHourValue(ReadRecordField(recordset, "Engineering_Release")),
                    .Integration = ParseTaskHourValue(ReadRecordField(recordset, "Integration"))
                }

                importedComponents.Add(importedComponent)
                ' Counted as soon as the row parses. A later cancel or validation failure leaves
                ' this count unchanged while Success stays False.
                result.ImportedCount += 1
                recordset.MoveNext()
            End While

            ' Duplicate IDs are fixed first, so the generated names 'Component <ID>' in the next
            ' step use the final IDs. Missing part numbers, names and types follow. Each step
            ' returns False only when the user picks Cancel.
            Dim duplicateResolutionMessage As String = String.Empty
            If Not ResolveDuplicateIdsInteractive(importedComponents, duplicateResolutionMessage) Then
                result.ErrorMessage = If(String.IsNullOrWhiteSpace(duplicateResolutionMessage), "Import canceled by user.", duplicateResolutionMessage)
                Return result
            End If

            Dim missingFieldResolutionMessage As String = String.Empty
            If Not ResolveMissingRequiredFieldsInteractive(importedComponents, missingFieldResolutionMessage) Then
                result.ErrorMessage = If(String.IsNullOrWhiteSpace(missingFieldResolutionMessage), "Import canceled by user.", missingFieldResolutionMessage)
                Return result
            End If

            ' Still needed after the prompts. A non-duplicated ID of 0 or less, duplicate
            ' non-blank part numbers and negative hours are not repaired interactively. They fail
            ' here, stopping the import with the catalog file unchanged.
            Dim validationMessage As String = String.Empty
            If Not ValidateEditableComponents(importedComponents, validationMessage) Then
                result.ErrorMessage = validationMessage
                Return result
            End If

            ' BuildCatalogDocument sorts importedComponents by ID and emits elements in the
            ' schema's order.
            Dim xmlDoc = BuildCatalogDocument(importedComponents)
            If Not SaveCatalogDocument(xmlDoc, validationMessage) Then
                result.ErrorMessage = validationMessage
                Return result
            End If

            result.Success = True
            Return result
        Catch ex As Exception
            ' Err.Description carries the caught exception's message. An exception from the
            ' provider, the prompts or the save all end up as this text.
            result.ErrorMessage = Err.Description
            Return result
        Finally
            ' Each cleanup step has its own Try, so a failure closing the recordset still lets the
            ' connection close and the lock be released.
            Try
                If recordset IsNot Nothing AndAlso recordset.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    recordset.Close()
                End If
            Catch
            End Try

            Try
                If connection IsNot Nothing AndAlso connection.State <> ADODB.ObjectStateEnum.adStateClosed Then
                    connection.Close()
                End If
            Catch
            End Try

            Try
                If writeLock IsNot Nothing Then
                    writeLock.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw element text stored under fieldName. Elements inside TaskHours are not kept
    ''' in Fields, so task names are not found here. Returns False with an empty value when the
    ''' component or field is absent.
    ''' </summary>
    Public Function TryGetComponentField(componentId As Integer, fieldName As String, ByRef fieldValue As String) As Boolean
        fieldValue = String.Empty

        Dim component As ComponentCatalogEntry = Nothing
        If Not TryGetComponent(componentId, component) Then
            Return False
        End If

        If component.Fields.ContainsKey(fieldName) Then
            fieldValue = component.Fields(fieldName)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Legacy cells follow the same rules as the XML field: 'true' or 'false' in any case, or an
    ''' integer where nonzero means True.
    ''' </summary>
    Private Function ParseLegacyBoolean(value As String) As Boolean
        Return ParseBooleanField(value)
    End Function

    ''' <summary>
    ''' Any failure, including a column name the sheet lacks, gives an empty string, so a missing
    ''' column looks the same as blank cells. Values go through Convert.ToString and are trimmed.
    ''' </summary>
    Private Function ReadRecordField(recordset As ADODB.Recordset, fieldName As String) As String
        If recordset Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then
            Return String.Empty
        End If

        Try
            Dim rawValue = recordset.Fields(fieldName).Value
            If rawValue Is Nothing OrElse IsDBNull(rawValue) Then
                Return String.Empty
            End If

            Return Convert.ToString(rawValue).Trim()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A Nothing value becomes an empty element, so the element is still present in schema order.
    ''' InnerText escapes markup characters such as '&lt;' and '&amp;'.
    ''' </summary>
    Private Sub AppendTextElement(xmlDoc As XmlDocument, parent As XmlElement, elementName As String, value As String)
        Dim element = xmlDoc.CreateElement(elementName)
        element.InnerText = If(value, String.Empty)
        parent.AppendChild(element)
    End Sub

    ''' <summary>
    ''' Text that is not an invariant-culture integer is written as 0. For example, '12' gives 12,
    ''' while '1.5' or '' give 0.
    ''' </summary>
    Private Sub AppendTaskHour(xmlDoc As XmlDocument, parent As XmlElement, taskName As String, rawValue As String)
        Dim numericValue As Integer
        If Not Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, numericValue) Then
            numericValue = 0
        End If

        AppendTextElement(xmlDoc, parent, taskName, numericValue.ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' On a miss while the catalog is empty, the one-time legacy import runs and the catalog is
    ''' read again. A successful import cleared the cache, so this second read reloads the file.
    ''' </summary>
    Private Function TryGetComponent(componentId As Integer,
                                     ByRef component As ComponentCatalogEntry) As Boolean
        component = Nothing

        Dim catalog = GetCatalog()
        If catalog Is Nothing Then
            Return False
        End If

        If Not catalog.ContainsKey(componentId) AndAlso catalog.Count = 0 Then
            ' A lookup in an empty catalog can run the legacy import, including its message
            ' boxes and input boxes. A plain read can therefore block on user input once per
            ' instance.
            TryImportLegacyCatalogIfAvailable()
            catalog = GetCatalog()
            If catalog Is Nothing Then
                Return False
            End If
        End If

        ' A non-empty catalog that lacks the ID answers False at once; only an entirely empty
        ' catalog triggers the import.
        Return catalog.TryGetValue(componentId, component)
    End Function

    ''' <summary>
    ''' Looks for 'Component List.xlsx' in the working folder and imports it at most once per
    ''' instance. The import result and any exception are dropped, so callers see its effect only
    ''' through the reloaded catalog.
    ''' </summary>
    Private Sub TryImportLegacyCatalogIfAvailable()
        If legacyImportAttempted Then
            Return
        End If

        legacyImportAttempted = True

        Try
            Dim legacyPath = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "Component List.xlsx")
            If Not IO.File.Exists(legacyPath) Then
                Return
            End If

            ' ImportFromLegacyExcel does not call GetCatalog or TryGetComponent, and the flag is
            ' already set, so this call cannot start a second import.
            ImportFromLegacyExcel(legacyPath)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Returns the cached dictionary when present. Otherwise it ensures the files exist, validates
    ''' the catalog against the schema and parses it. It returns Nothing when the files cannot be
    ''' created, validation fails or loading throws. No cache is stored in those cases, so each
    ''' later call repeats the whole check.
    ''' </summary>
    Private Function GetCatalog() As Dictionary(Of Integer, ComponentCatalogEntry)
        If cachedComponents IsNot Nothing Then
            Return cachedComponents
        End If

        If Not EnsureCatalogFiles() Then
            Return Nothing
        End If

        ' On a cold load the file is read twice: once by the validating reader and once by
        ' XmlDocument.Load below.
        If Not IsCatalogValid() Then
            Return Nothing
        End If

        Try
            Dim load_document As XmlDocument = New XmlDocument()
            load_document.Load(catalogFilePath)

            Dim components As New Dictionary(Of Integer, ComponentCatalogEntry)()
            For Each componentNode As XmlNode In load_document.SelectNodes("/ComponentCatalog/Components/Component")
                If componentNode Is Nothing Then
                    Continue For
                End If

                Dim idText As String = ReadNodeValue(componentNode, "ID")
                Dim componentId As Integer
                ' Entries whose ID text does not parse as an integer are skipped rather than
                ' failing the whole load.
                If Not Integer.TryParse(idText, componentId) Then
                    Continue For
                End If

                Dim catalogEntry As New ComponentCatalogEntry()

                For Each child As XmlNode In componentNode.ChildNodes
                    If child Is Nothing OrElse child.NodeType <> XmlNodeType.Element Then
                        Continue For
                    End If

                    ' TaskHours is matched ignoring case, and its element children become task
                    ' values keyed by element name. Every other element becomes a text field, so
                    ' elements added to the file appear in Fields without code changes.
                    If String.Equals(child.Name, "TaskHours", StringComparison.OrdinalIgnoreCase) Then
                        For Each taskNode As XmlNode In child.ChildNodes
                            If taskNode Is Nothing OrElse taskNode.NodeType <> XmlNodeType.Element Then
                                Continue For
                            End If

                            Dim parsedTaskValue As Integer
                            ' Task text that is not an invariant integer is left out.
                            ' TryGetTaskValue then reports it as missing, and GetTaskValue as 0.
                            If Integer.TryParse(taskNode.InnerText, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedTaskValue) Then
                                catalogEntry.TaskValues(taskNode.Name) = parsedTaskValue
                            End If
                        Next
                    Else
                        catalogEntry.Fields(child.Name) = child.InnerText
                    End If
                Next

                ' If two Component elements share an ID, the later one replaces the earlier.
                components(componentId) = catalogEntry
            Next

            cachedComponents = components
            Return cachedComponents
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes sure both files exist, writing the built-in schema and an empty catalog when one is
    ''' missing. On the first call per instance, it first tries to pull the catalog from the
    ''' repository. Returns False if writing fails. Its own writes only create missing files, so a
    ''' schema already on disk stays in use.
    ''' </summary>
    Private Function EnsureCatalogFiles() As Boolean
        Try
            If Not catalogSyncAttempted Then
                Try
                    SyncCatalogFromRepositoryIfConfigured()
                Catch
                End Try

                ' Placed after the inner Try, so a failing sync still counts as attempted and is
                ' not retried on every read.
                catalogSyncAttempted = True
            End If

            If Not IO.File.Exists(schemaFilePath) Then
                IO.File.WriteAllText(schemaFilePath, GetDefaultSchema())
            End If

            If Not IO.File.Exists(catalogFilePath) Then
                IO.File.WriteAllText(catalogFilePath, GetDefaultCatalog())
            End If
        Catch
            Return False
        End Try

        Return IO.File.Exists(catalogFilePath) AndAlso IO.File.Exists(schemaFilePath)
    End Function

    ''' <summary>
    ''' Reads the whole file with schema validation against the schema file on disk, registered with
    ''' no target namespace. The handler turns any reported validation event into an exception, and
    ''' any exception gives False, including a missing or malformed file or schema. Pass a path to
    ''' check another file, as SaveCatalogDocument does with its temp file.
    ''' </summary>
    Private Function IsCatalogValid(Optional catalogPathToValidate As String = Nothing) As Boolean
        Try
            Dim validationPath = If(String.IsNullOrWhiteSpace(catalogPathToValidate), catalogFilePath, catalogPathToValidate)

            Dim settings As New XmlReaderSettings() With {
                .ValidationType = ValidationType.Schema
            }

            settings.Schemas.Add(String.Empty, schemaFilePath)
            AddHandler settings.ValidationEventHandler, Sub(sender, e)
                                                            Throw New XmlSchemaValidationException(e.Message)
                                                        End Sub

            Using reader As XmlReader = System.Xml.XmlReader.Create(validationPath, settings)
                While reader.Read()
                End While
            End Using
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Groups items by ID, keeps the first item of each group as it is, and collects the rest for
    ''' new IDs. usedIds starts with every current ID, so a replacement never collides with a kept
    ''' row or another replacement. Example: IDs 1, 2, 2, 5 with Yes give the second 2 the ID 3.
    ''' </summary>
    Private Function ResolveDuplicateIdsInteractive(components As List(Of ComponentCatalogEditableItem), ByRef message As String) As Boolean
        message = String.Empty

        If components Is Nothing OrElse components.Count = 0 Then
            Return True
        End If

        Dim duplicateItems As New List(Of ComponentCatalogEditableItem)()
        Dim duplicateGroups = components.Where(Function(c) c IsNot Nothing).GroupBy(Function(c) c.ID)

        For Each idGroup In duplicateGroups
            Dim groupItems = idGroup.ToList()
            If groupItems.Count > 1 Then
                ' Starts at index 1 because GroupBy keeps source order within a group, so the
                ' first row in list order keeps its ID.
                For index As Integer = 1 To groupItems.Count - 1
                    duplicateItems.Add(groupItems(index))
                Next
            End If
        Next

        If duplicateItems.Count = 0 Then
            Return True
        End If

        Dim usedIds As New HashSet(Of Integer)(
            components.Where(Function(c) c IsNot Nothing).Select(Function(c) c.ID))

        ' Yes is the default button, so pressing Enter chooses automatic reindexing; No falls
        ' through to the manual loop below.
        Dim choice As DialogResult = MessageBox.Show(
            "Detected duplicate component IDs in " & duplicateItems.Count.ToString(CultureInfo.InvariantCulture) & " imported row(s)." &
            Environment.NewLine & Environment.NewLine &
            "Yes = auto-reindex duplicate rows with next available IDs." & Environment.NewLine &
            "No = manually enter replacement IDs." & Environment.NewLine &
            "Cancel = stop import.",
            "Component Catalog Import",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1)

        If choice = DialogResult.Cancel Then
            message = "Import canceled by user while resolving duplicate IDs."
            Return False
        End If

        If choice = DialogResult.Yes Then
            ' Rows are handled in ascending current ID; each gets the smallest positive ID not yet
            ' used, which is then reserved.
            For Each duplicateComponent In duplicateItems.OrderBy(Function(item) item.ID)
                duplicateComponent.ID = GetNextAvailableComponentId(usedIds)
                usedIds.Add(duplicateComponent.ID)
            Next

            Return True
        End If

        For Each duplicateComponent In duplicateItems.OrderBy(Function(item) item.ID)
            Dim suggestedId = GetNextAvailableComponentId(usedIds)
            Dim promptText = "Enter replacement ID for duplicate component row" &
                If(String.IsNullOrWhiteSpace(duplicateComponent.Component_Name), String.Empty, " (" & duplicateComponent.Component_Name & ")") &
                "." & Environment.NewLine &
                "Current duplicate ID: " & duplicateComponent.ID.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "Suggested ID: " & suggestedId.ToString(CultureInfo.InvariantCulture)

            ' InputBox returns an empty string when the user cancels, so Cancel here falls through
            ' to the suggested ID rather than stopping the import.
            Dim response As String = InputBox(promptText,
                                              "Component Catalog Import - Duplicate ID",
                                              suggestedId.ToString(CultureInfo.InvariantCulture))

            Dim parsedId As Integer
            ' Blank, non-numeric, zero or negative input is replaced by the suggestion; for
            ' example, 'abc' or '-4' become the suggested ID.
            If Not Integer.TryParse((If(response, String.Empty)).Trim(), parsedId) OrElse parsedId <= 0 Then
                parsedId = suggestedId
            End If

            ' A taken ID, including the row's own duplicate value, is replaced by the next free
            ' one instead of prompting again.
            If usedIds.Contains(parsedId) Then
                parsedId = GetNextAvailableComponentId(usedIds)
            End If

            duplicateComponent.ID = parsedId
            usedIds.Add(duplicateComponent.ID)
        Next

        Return True
    End Function

    ''' <summary>
    ''' SelectSingleNode with a bare name finds the first child element of that name; a missing
    ''' child gives an empty string.
    ''' </summary>
    Private Function ReadNodeValue(parent As XmlNode, nodeName As String) As String
        Dim node = parent.SelectSingleNode(nodeName)
        If node Is Nothing Then
            Return String.Empty
        End If

        Return node.InnerText
    End Function

    ''' <summary>
    ''' A missing entry and a missing field both give an empty string, so callers cannot tell a
    ''' blank element from an absent one.
    ''' </summary>
    Private Function GetFieldValue(entry As ComponentCatalogEntry, fieldName As String) As String
        If entry Is Nothing Then
            Return String.Empty
        End If

        Dim value As String = String.Empty
        If entry.Fields.TryGetValue(fieldName, value) Then
            Return value
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Blank gives False. Otherwise Boolean.TryParse accepts 'true' or 'false' in any case, and an
    ''' integer gives True when nonzero. Examples: 'True' and '1' give True; '0' and 'yes' give
    ''' False.
    ''' </summary>
    Private Function ParseBooleanField(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Dim parsedBoolean As Boolean
        If Boolean.TryParse(value, parsedBoolean) Then
            Return parsedBoolean
        End If

        Dim parsedInt As Integer
        If Integer.TryParse(value, parsedInt) Then
            Return parsedInt <> 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds a complete catalog document from the list, sorting the list by ID in place. The
    ''' per-Component element order must follow the schema's xs:sequence, because
    ''' SaveCatalogDocument validates the result before it replaces the live file.
    ''' </summary>
    Private Function BuildCatalogDocument(components As List(Of ComponentCatalogEditableItem)) As XmlDocument
        Dim xmlDoc As New XmlDocument()
        Dim xmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        xmlDoc.AppendChild(xmlDeclaration)

        Dim rootElement = xmlDoc.CreateElement("ComponentCatalog")
        xmlDoc.AppendChild(rootElement)

        Dim componentsElement = xmlDoc.CreateElement("Components")
        rootElement.AppendChild(componentsElement)

        components.Sort(Function(left, right) left.ID.CompareTo(right.ID))

        For Each component In components
            Dim componentElement = xmlDoc.CreateElement("Component")
            AppendTextElement(xmlDoc, componentElement, "ID", component.ID.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, componentElement, "Component_Name", component.Component_Name)
            AppendTextElement(xmlDoc, componentElement, "Part_Number", component.Part_Number)
            AppendTextElement(xmlDoc, componentElement, "Component_Type", component.Component_Type)
            AppendTextElement(xmlDoc, componentElement, "Instrument_Type", component.Instrument_Type)
            AppendTextElement(xmlDoc, componentElement, "Description", component.Description)
            AppendTextElement(xmlDoc, componentElement, "IsObsolete", component.IsObsolete.ToString().ToLowerInvariant())

            Dim taskHoursElement = xmlDoc.CreateElement("TaskHours")
            AppendTextElement(xmlDoc, taskHoursElement, "Architecture_Design", component.Architecture_Design.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Software_Implementation", component.Software_Implementation.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Code_Review", component.Code_Review.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Documentation", component.Documentation.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "HW_Design", component.HW_Design.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Procurement", component.Procurement.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Material_Costs", component.Material_Costs.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Build", component.Build.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Testing", component.Testing.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Engineering_Release", component.Engineering_Release.ToString(CultureInfo.InvariantCulture))
            AppendTextElement(xmlDoc, taskHoursElement, "Integration", component.Integration.ToString(CultureInfo.InvariantCulture))

            componentElement.AppendChild(taskHoursElement)
            componentsElement.AppendChild(componentElement)
        Next

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Writes to '&lt;catalog&gt;.tmp' and validates that file before touching the live catalog, so
    ''' a document that fails the schema leaves the old file as it was. Then it takes a backup,
    ''' overwrites the live file and clears the cache so the next GetCatalog reloads from disk. The
    ''' temp file is deleted on every path.
    ''' </summary>
    Private Function SaveCatalogDocument(xmlDoc As XmlDocument, ByRef validationMessage As String) As Boolean
        Dim tempFilePath As String = catalogFilePath & ".tmp"

        Try
            xmlDoc.Save(tempFilePath)

            If Not IsCatalogValid(tempFilePath) Then
                validationMessage = "Saved catalog did not pass XML schema validation."
                Return False
            End If

            CreateBackupSnapshot()
            ' Copy with overwrite True replaces the live file; the backup just above was taken
            ' from the old content first.
            IO.File.Copy(tempFilePath, catalogFilePath, True)
            cachedComponents = Nothing

            Try
                ' A failed repository push does not fail the save, since the local file is already
                ' replaced.
                SyncCatalogToRepositoryIfConfigured()
            Catch
            End Try

            Return True
        Catch
            validationMessage = If(String.IsNullOrWhiteSpace(Err.Description), "Failed to write component catalog.", Err.Description)
            Return False
        Finally
            Try
                If IO.File.Exists(tempFilePath) Then
                    IO.File.Delete(tempFilePath)
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Opens the lock file with FileShare.None, so while one stream holds it any other open of that
    ''' file fails. It tries eight times with a 150 ms pause after each failure, about 1.2 seconds
    ''' in all, then returns Nothing. The caller owns the returned stream and must dispose it to
    ''' release the lock.
    ''' </summary>
    Private Function AcquireCatalogWriteLock() As FileStream
        Const maxAttempts As Integer = 8

        For attempt As Integer = 1 To maxAttempts
            Try
                Return New FileStream(lockFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch
                System.Threading.Thread.Sleep(150)
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the current catalog into ComponentCatalog_Backups under a name built from UTC time to
    ''' the second. Two saves within the same second produce the same name; Copy with overwrite
    ''' False then throws and the catch skips that snapshot. Any failure here is swallowed, so the
    ''' save still goes ahead.
    ''' </summary>
    Private Sub CreateBackupSnapshot()
        Try
            If Not IO.File.Exists(catalogFilePath) Then
                Return
            End If

            Dim backupFolder = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "ComponentCatalog_Backups")
            IO.Directory.CreateDirectory(backupFolder)

            Dim backupFileName = "ComponentCatalog_" & DateTime.UtcNow.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xml"
            Dim backupPath = IO.Path.Combine(backupFolder, backupFileName)
            IO.File.Copy(catalogFilePath, backupPath, False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When a repository is configured, asks TemplateFileManager to sync ComponentCatalog.xml from
    ''' it. EnsureCatalogFiles calls this once per instance, before it checks for missing files.
    ''' </summary>
    Private Sub SyncCatalogFromRepositoryIfConfigured()
        If Not IsRepositoryConfiguredForActiveProfile() Then
            Return
        End If

        Dim manager As New TemplateFileManager()
        manager.SyncFileFromRepository("ComponentCatalog.xml")
    End Sub

    ''' <summary>
    ''' The push counterpart, run after each successful local overwrite in SaveCatalogDocument.
    ''' </summary>
    Private Sub SyncCatalogToRepositoryIfConfigured()
        If Not IsRepositoryConfiguredForActiveProfile() Then
            Return
        End If

        Dim manager As New TemplateFileManager()
        manager.SyncFileToRepository("ComponentCatalog.xml")
    End Sub

    ''' <summary>
    ''' The active project is identified by FullName, then Name, or an empty string when there is no
    ''' active project, and that identifier picks the profile. Only a non-blank repository
    ''' CanonicalLocation counts as configured. Any exception counts as not configured.
    ''' </summary>
    Private Function IsRepositoryConfiguredForActiveProfile() As Boolean
        Try
            Dim platformConnectionManager = Globals.ThisAddIn.PlatformConnectionManager
            If platformConnectionManager Is Nothing Then
                Return False
            End If

            Dim activeProjectIdentifier As String = String.Empty
            Dim activeProject = ProjectAppContext.Instance.App?.ActiveProject
            If activeProject IsNot Nothing Then
                activeProjectIdentifier = If(activeProject.FullName, String.Empty)
                If String.IsNullOrWhiteSpace(activeProjectIdentifier) Then
                    activeProjectIdentifier = If(activeProject.Name, String.Empty)
                End If
            End If

            Dim profile = platformConnectionManager.ResolveProfile(activeProjectIdentifier)
            If profile Is Nothing Then
                Return False
            End If

            Dim canonicalLocation = If(profile.Repository?.CanonicalLocation, String.Empty).Trim()
            Return Not String.IsNullOrWhiteSpace(canonicalLocation)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts invariant-culture integer text with an optional sign and surrounding spaces.
    ''' Anything else, including '' and '2.5', gives 0. A value such as '-3' stays -3 and later
    ''' fails validation.
    ''' </summary>
    Private Function ParseTaskHourValue(rawValue As String) As Integer
        Dim parsedValue As Integer
        If Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Runs the three fix-ups in a fixed order and stops at the first cancel. Each step resets
    ''' message, so the returned text comes from the step that stopped.
    ''' </summary>
    Private Function ResolveMissingRequiredFieldsInteractive(components As List(Of ComponentCatalogEditableItem), ByRef message As String) As Boolean
        message = String.Empty

        If Not ResolveMissingPartNumbersInteractive(components, message) Then
            Return False
        End If

        If Not ResolveMissingComponentNamesInteractive(components, message) Then
            Return False
        End If

        If Not ResolveMissingComponentTypesInteractive(components, message) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects existing non-blank part numbers, trimmed and compared ignoring case. Rows with a
    ''' blank part number then get either generated PN&lt;n&gt; values or user input. Example: with
    ''' 'PN1' and 'pn3' in use, two blank rows with Yes get PN2 and PN4.
    ''' </summary>
    Private Function ResolveMissingPartNumbersInteractive(components As List(Of ComponentCatalogEditableItem), ByRef message As String) As Boolean
        message = String.Empty

        If components Is Nothing Then
            Return True
        End If

        Dim missingPartNumberItems As New List(Of ComponentCatalogEditableItem)()
        Dim usedPartNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each component In components
            If component Is Nothing Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(component.Part_Number) Then
                missingPartNumberItems.Add(component)
            Else
                usedPartNumbers.Add(component.Part_Number.Trim())
            End If
        Next

        If missingPartNumberItems.Count = 0 Then
            Return True
        End If

        Dim choice As DialogResult = MessageBox.Show(
            "Detected " & missingPartNumberItems.Count.ToString(CultureInfo.InvariantCulture) & " component rows with missing Part_Number values." &
            Environment.NewLine & Environment.NewLine &
            "Yes = auto-generate indexed part numbers (PN1, PN2, ...)." & Environment.NewLine &
            "No = enter values manually for each missing row." & Environment.NewLine &
            "Cancel = stop import.",
            "Component Catalog Import",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1)

        If choice = DialogResult.Cancel Then
            message = "Import canceled by user while resolving missing Part_Number values."
            Return False
        End If

        If choice = DialogResult.Yes Then
            For Each missingComponent In missingPartNumberItems.OrderBy(Function(item) item.ID)
                Dim generatedPartNumber = GetNextGeneratedPartNumber(usedPartNumbers)
                missingComponent.Part_Number = generatedPartNumber
                usedPartNumbers.Add(generatedPartNumber)
            Next

            Return True
        End If

        For Each missingComponent In missingPartNumberItems.OrderBy(Function(item) item.ID)
            Dim suggestedPartNumber = GetNextGeneratedPartNumber(usedPartNumbers)
            Dim inputCaption = "Component Catalog Import - Part Number Required"
            Dim promptText = "Enter Part_Number for component ID " & missingComponent.ID.ToString(CultureInfo.InvariantCulture) &
                If(String.IsNullOrWhiteSpace(missingComponent.Component_Name), String.Empty, " (" & missingComponent.Component_Name & ")") &
                "." & Environment.NewLine &
                "Leave as default to accept suggestion: " & suggestedPartNumber

            ' Nothing is guarded as well as the empty string that InputBox returns on cancel;
            ' blank input takes the suggestion.
            Dim response As String = If(InputBox(promptText, inputCaption, suggestedPartNumber), String.Empty)
            Dim manualValue As String = response.Trim()

            If String.IsNullOrWhiteSpace(manualValue) Then
                manualValue = suggestedPartNumber
            End If

            ' A typed value that matches one already in use, ignoring case, gets a numeric suffix;
            ' for example, 'ABC' becomes 'ABC_1'.
            If usedPartNumbers.Contains(manualValue) Then
                manualValue = MakeUniquePartNumber(manualValue, usedPartNumbers)
            End If

            missingComponent.Part_Number = manualValue
            usedPartNumbers.Add(manualValue)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Blank names become 'Component &lt;ID&gt;', using the IDs fixed by the duplicate step, either
    ''' automatically or as the input default. Names need not be unique, so there is no collision
    ''' check.
    ''' </summary>
    Private Function ResolveMissingComponentNamesInteractive(components As List(Of ComponentCatalogEditableItem), ByRef message As String) As Boolean
        message = String.Empty

        If components Is Nothing Then
            Return True
        End If

        Dim missingComponentNameItems As New List(Of ComponentCatalogEditableItem)()

        For Each component In components
            If component Is Nothing Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(component.Component_Name) Then
                missingComponentNameItems.Add(component)
            End If
        Next

        If missingComponentNameItems.Count = 0 Then
            Return True
        End If

        Dim choice As DialogResult = MessageBox.Show(
            "Detected " & missingComponentNameItems.Count.ToString(CultureInfo.InvariantCulture) & " component rows with missing Component_Name values." &
            Environment.NewLine & Environment.NewLine &
            "Yes = auto-generate names using 'Component <ID>'." & Environment.NewLine &
            "No = enter values manually for each missing row." & Environment.NewLine &
            "Cancel = stop import.",
            "Component Catalog Import",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1)

        If choice = DialogResult.Cancel Then
            message = "Import canceled by user while resolving missing Component_Name values."
            Return False
        End If

        If choice = DialogResult.Yes Then
            For Each missingComponent In missingComponentNameItems.OrderBy(Function(item) item.ID)
                missingComponent.Component_Name = "Component " & missingComponent.ID.ToString(CultureInfo.InvariantCulture)
            Next

            Return True
        End If

        For Each missingComponent In missingComponentNameItems.OrderBy(Function(item) item.ID)
            Dim suggestedComponentName = "Component " & missingComponent.ID.ToString(CultureInfo.InvariantCulture)
            Dim promptText = "Enter Component_Name for component ID " & missingComponent.ID.ToString(CultureInfo.InvariantCulture) &
                "." & Environment.NewLine &
                "Leave as default to accept suggestion: " & suggestedComponentName

            Dim response As String = InputBox(promptText,
                                              "Component Catalog Import - Component Name Required",
                                              suggestedComponentName)

            Dim manualValue As String = (If(response, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(manualValue) Then
                manualValue = suggestedComponentName
            End If

            missingComponent.Component_Name = manualValue
        Next

        Return True
    End Function

    ''' <summary>
    ''' Blank types become 'Unspecified', automatically or as the input default. Any non-blank value
    ''' the user types is kept as entered after trimming.
    ''' </summary>
    Private Function ResolveMissingComponentTypesInteractive(components As List(Of ComponentCatalogEditableItem), ByRef message As String) As Boolean
        message = String.Empty

        If components Is Nothing Then
            Return True
        End If

        Dim missingComponentTypeItems As New List(Of ComponentCatalogEditableItem)()

        For Each component In components
            If component Is Nothing Then
                Continue For
            End If

            If String.IsNullOrWhiteSpace(component.Component_Type) Then
                missingComponentTypeItems.Add(component)
            End If
        Next

        If missingComponentTypeItems.Count = 0 Then
            Return True
        End If

        Dim choice As DialogResult = MessageBox.Show(
            "Detected " & missingComponentTypeItems.Count.ToString(CultureInfo.InvariantCulture) & " component rows with missing Component_Type values." &
            Environment.NewLine & Environment.NewLine &
            "Yes = auto-fill with 'Unspecified'." & Environment.NewLine &
            "No = enter values manually for each missing row." & Environment.NewLine &
            "Cancel = stop import.",
            "Component Catalog Import",
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1)

        If choice = DialogResult.Cancel Then
            message = "Import canceled by user while resolving missing Component_Type values."
            Return False
        End If

        If choice = DialogResult.Yes Then
            For Each missingComponent In missingComponentTypeItems.OrderBy(Function(item) item.ID)
                missingComponent.Component_Type = "Unspecified"
            Next

            Return True
        End If

        For Each missingComponent In missingComponentTypeItems.OrderBy(Function(item) item.ID)
            Dim promptText = "Enter Component_Type for component ID " & missingComponent.ID.ToString(CultureInfo.InvariantCulture) &
                If(String.IsNullOrWhiteSpace(missingComponent.Component_Name), String.Empty, " (" & missingComponent.Component_Name & ")") &
                "." & Environment.NewLine &
                "Leave as default to accept suggestion: Unspecified"

            Dim response As String = InputBox(promptText,
                                              "Component Catalog Import - Component Type Required",
                                              "Unspecified")

            Dim manualValue As String = (If(response, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(manualValue) Then
                manualValue = "Unspecified"
            End If

            missingComponent.Component_Type = manualValue
        Next

        Return True
    End Function

    ''' <summary>
    ''' Counts up from PN1 on every call until a value not in the set is found; a Nothing set gives
    ''' PN1. The caller's sets ignore case, so 'pn2' blocks 'PN2'.
    ''' </summary>
    Private Function GetNextGeneratedPartNumber(usedPartNumbers As HashSet(Of String)) As String
        Dim sequence As Integer = 1

        Do
            Dim candidate As String = "PN" & sequence.ToString(CultureInfo.InvariantCulture)
            If usedPartNumbers Is Nothing OrElse Not usedPartNumbers.Contains(candidate) Then
                Return candidate
            End If

            sequence += 1
        Loop
    End Function

    ''' <summary>
    ''' Returns the smallest positive integer not in the set; for example, {1, 2, 4} gives 3, and a
    ''' Nothing set gives 1. The caller must add the result to the set before asking again, or the
    ''' same ID comes back.
    ''' </summary>
    Private Function GetNextAvailableComponentId(usedIds As HashSet(Of Integer)) As Integer
        Dim candidate As Integer = 1

        While usedIds IsNot Nothing AndAlso usedIds.Contains(candidate)
            candidate += 1
        End While

        Return candidate
    End Function

    ''' <summary>
    ''' Returns the trimmed base if it is unused, else tries base_1, base_2 and so on; a blank base
    ''' starts from 'PN'. Example: with 'ABC' and 'ABC_1' used, 'ABC' gives 'ABC_2'.
    ''' </summary>
    Private Function MakeUniquePartNumber(basePartNumber As String, usedPartNumbers As HashSet(Of String)) As String
        Dim baseValue As String = (If(basePartNumber, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(baseValue) Then
            baseValue = "PN"
        End If

        Dim suffix As Integer = 1
        Dim candidate As String = baseValue

        While usedPartNumbers IsNot Nothing AndAlso usedPartNumbers.Contains(candidate)
            candidate = baseValue & "_" & suffix.ToString(CultureInfo.InvariantCulture)
            suffix += 1
        End While

        Return candidate
    End Function

    ''' <summary>
    ''' An empty Components element is valid because Component has minOccurs 0. A fresh catalog
    ''' therefore passes IsCatalogValid and loads as an empty dictionary, and that empty result is
    ''' what lets TryGetComponent start the legacy import.
    ''' </summary>
    Private Function GetDefaultCatalog() As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>
<ComponentCatalog>
  <Components>
  </Components>
</ComponentCatalog>"
    End Function

    ''' <summary>
    ''' Written only when no schema file exists. xs:sequence fixes the child order and ID is the
    ''' only required child. Hours are xs:int, so negatives pass. IsObsolete is xs:boolean, which
    ''' takes 'true', 'false', '1' or '0' but not 'True'.
    ''' </summary>
    Private Function GetDefaultSchema() As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>
<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"">
  <xs:element name=""ComponentCatalog"">
    <xs:complexType>
      <xs:sequence>
        <xs:element name=""Components"">
          <xs:complexType>
            <xs:sequence>
              <xs:element name=""Component"" minOccurs=""0"" maxOccurs=""unbounded"">
                <xs:complexType>
                  <xs:sequence>
                    <xs:element name=""ID"" type=""xs:int"" />
                    <xs:element name=""Component_Name"" type=""xs:string"" minOccurs=""0"" />
                    <xs:element name=""Part_Number"" type=""xs:string"" minOccurs=""0"" />
                    <xs:element name=""Component_Type"" type=""xs:string"" minOccurs=""0"" />
                    <xs:element name=""Instrument_Type"" type=""xs:string"" minOccurs=""0"" />
                    <xs:element name=""Description"" type=""xs:string"" minOccurs=""0"" />
                    <xs:element name=""IsObsolete"" type=""xs:boolean"" minOccurs=""0"" />
                    <xs:element name=""TaskHours"" minOccurs=""0"">
                      <xs:complexType>
                        <xs:sequence>
                          <xs:element name=""Architecture_Design"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Software_Implementation"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Code_Review"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Documentation"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""HW_Design"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Procurement"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Material_Costs"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Build"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Testing"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Engineering_Release"" type=""xs:int"" minOccurs=""0"" />
                          <xs:element name=""Integration"" type=""xs:int"" minOccurs=""0"" />
                        </xs:sequence>
                      </xs:complexType>
                    </xs:element>
                  </xs:sequence>
                </xs:complexType>
              </xs:element>
            </xs:sequence>
          </xs:complexType>
        </xs:element>
      </xs:sequence>
    </xs:complexType>
  </xs:element>
</xs:schema>"
    End Function

End Class
