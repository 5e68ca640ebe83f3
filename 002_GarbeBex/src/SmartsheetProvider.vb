' Connects the generic document-management provider contract to the Smartsheet REST API, treating
' sheets as containers and rows as items. Every method that talks to the API first calls
' EnsureAuth to put a fresh bearer token on the shared HttpClient. It then sends a request
' relative to the base address set in the constructor and blocks on .Result.
' EnsureSuccessStatusCode turns any non-2xx status into an exception, and the camel-case JSON
' reply is deserialized. Rows pass through the mapper in both directions. UpdateTask adds a
' read-diff-write path in which the delta engine and applier decide whether a PUT is sent at all.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.IO

Public Class SmartsheetProvider
    Implements IDmsProvider

    Private ReadOnly _client As HttpClient
    Private ReadOnly _tokenProvider As ITokenProvider
    Private ReadOnly _mapper As ISmartsheetMapper
    Private ReadOnly _jsonOptions As JsonSerializerOptions
    Private ReadOnly _deltaEngine As IDeltaEngine
    Private ReadOnly _deltaApplier As ISmartsheetDeltaApplier

    Public Sub New(client As HttpClient, tokenProvider As ITokenProvider, mapper As ISmartsheetMapper, deltaEngine As IDeltaEngine, deltaApplier As ISmartsheetDeltaApplier)
        _client = client
        _tokenProvider = tokenProvider
        _mapper = mapper
        _deltaEngine = deltaEngine
        _deltaApplier = deltaApplier

        ' Relative paths such as "sheets" resolve against this address. HttpClient refuses a
        ' BaseAddress change once it has started sending requests, so the injected client must not
        ' have been used yet.
        _client.BaseAddress = New Uri("https://api.smartsheet.com/2.0/")

        ' The camel-case policy maps PascalCase properties to and from the API's camel-case JSON
        ' keys in both Serialize and Deserialize.
        _jsonOptions = New JsonSerializerOptions With {
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            .WriteIndented = False
        }
    End Sub

    ''' <summary>
    ''' These are fixed values, so no API call or token is needed.
    ''' </summary>
    Public Function GetCapabilities() As ProviderCapabilities Implements IDmsProvider.GetCapabilities
        Return New ProviderCapabilities With {
            .SupportsAttachments = True,
            .SupportsVersioning = False,
            .SupportsMetadata = True,
            .SupportsHierarchicalContainers = False
        }
    End Function

    Public Function ListContainers() As IEnumerable(Of Core.Sync.ContainerInfo) Implements IDmsProvider.ListContainers
        EnsureAuth()

        ' The GET runs at once, but the Select below is lazy, so ContainerInfo objects are only
        ' built when the caller enumerates them.
        Dim response = _client.GetAsync("sheets").Result
        response.EnsureSuccessStatusCode()

        Dim json = response.Content.ReadAsStringAsync().Result

        Dim listResponse = JsonSerializer.Deserialize(Of SmartsheetListResponse)(json, _jsonOptions)

        Return listResponse.Data.Select(Function(s) New Core.Sync.ContainerInfo With
            {
                .Id = s.Id.ToString(),
                .Name = s.Name
            })
    End Function

    Public Function GetContainer(containerId As String) As Core.Sync.ContainerData Implements IDmsProvider.GetContainer
        EnsureAuth()

        Dim response = _client.GetAsync($"sheets/{containerId}").Result
        response.EnsureSuccessStatusCode()

        Dim json = response.Content.ReadAsStringAsync().Result
        Dim sheet = JsonSerializer.Deserialize(Of SmartsheetSheet)(json, _jsonOptions)

        Dim container As New Core.Sync.ContainerData With {
            .Id = sheet.Id.ToString(),
            .Name = sheet.Name,
            .Items = New List(Of RowData)
        }

        ' Rows are mapped one by one in the order the sheet returns them. Unlike UpdateTask, this
        ' path does not set ContainerId on each row.
        For Each srow In sheet.Rows
            container.Items.Add(_mapper.FromSmartsheetRow(srow))
        Next

        Return container
    End Function

    Public Function UpsertItem(containerId As String, item As RowData) As RowData Implements IDmsProvider.UpsertItem
        EnsureAuth()

        Dim payload = _mapper.ToSmartsheetRow(item)
        Dim json = JsonSerializer.Serialize(payload, _jsonOptions)
        Dim content As New StringContent(json, Encoding.UTF8, "application/json")

        ' The payload carries "id" exactly when the row has one: an existing row is updated, a new
        ' one added.
        Dim response = If(Not String.IsNullOrEmpty(item.Id),
                          _client.PutAsync($"sheets/{containerId}/rows", content).Result,
                          _client.PostAsync($"sheets/{containerId}/rows", content).Result)
        response.EnsureSuccessStatusCode()

        Dim respJson = response.Content.ReadAsStringAsync().Result

        Dim result = JsonSerializer.Deserialize(Of SmartsheetRowResponse)(respJson, _jsonOptions)

        ' The API wraps the written rows in a Result list, and only the first entry is mapped
        ' back, matching the single-row payload sent.
        Return _mapper.FromSmartsheetRow(result.Result(0))
    End Function

    Public Sub AttachFile(containerId As String, itemId As String, filePath As String) Implements IDmsProvider.AttachFile
        EnsureAuth()

        ' The whole file is read into memory before upload. It is then sent as one multipart part
        ' named "file" with its original file name and an octet-stream type.
        Dim fileBytes = File.ReadAllBytes(filePath)
        Dim fileName = System.IO.Path.GetFileName(filePath)

        Dim content As New MultipartFormDataContent()
        Dim fileContent As New ByteArrayContent(fileBytes)

        fileContent.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
        content.Add(fileContent, "file", fileName)

        Dim response = _client.PostAsync($"sheets/{containerId}/rows/{itemId}/attachments", content).Result
        response.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>
    ''' A token is fetched on every call and replaces the previous header, so a renewed token takes
    ''' effect on the next request. The header sits on the shared client, so it applies to all
    ''' requests made through it.
    ''' </summary>
    Private Sub EnsureAuth()
        Dim token = _tokenProvider.GetAccessToken()
        _client.DefaultRequestHeaders.Authorization =
            New AuthenticationHeaderValue("Bearer", token)
    End Sub

    Public Function UpdateTask(containerId As String, task As ProjectTask) As RowData Implements IDmsProvider.UpdateTask
        EnsureAuth()

        ' Fetch the existing row from Smartsheet so we can diff. A task read from the sheet carries
        ' its row ID; the project UID is tried for any other.
        Dim rowId As Object = Nothing
        task.ProviderMetadata.TryGetValue("RowId", rowId)
        Dim getResponse = _client.GetAsync($"sheets/{containerId}/rows?rowIds={If(rowId, task.UniqueId)}").Result
        getResponse.EnsureSuccessStatusCode()

        Dim getJson = getResponse.Content.ReadAsStringAsync().Result
        Dim existing = JsonSerializer.Deserialize(Of SmartsheetRowResponse)(getJson, _jsonOptions)

        ' An empty or missing Result means neither the row ID nor the UID matched a row in this
        ' sheet.
        If existing.Result Is Nothing OrElse existing.Result.Count = 0 Then
            Throw New InvalidOperationException($"Row for task {task.UniqueId} not found in Smartsheet.")
        End If

        Dim existingRow = existing.Result(0)
        Dim existingRowData = _mapper.FromSmartsheetRow(existingRow)
        ' ContainerId is set before diffing, so the delta engine and the early returns below both
        ' see which sheet the row belongs to.
        existingRowData.ContainerId = containerId

        ' Compute what changed
        Dim delta = _deltaEngine.ComputeDelta(existingRowData, task)

        ' Nothing to push – safe to skip
        If delta.ChangeType = DeltaChangeType.None Then
            Return existingRowData
        End If

        ' The applier builds the PUT body from the existing row plus the delta. A result of
        ' Nothing means it found no fields worth sending.
        Dim payload = _deltaApplier.ApplyDelta(existingRowData, delta)

        ' If mapper decided there is actually nothing to send, bail out gracefully
        If payload Is Nothing Then
            Return existingRowData
        End If

        Dim json = JsonSerializer.Serialize(payload, _jsonOptions)
        Dim content As New StringContent(json, Encoding.UTF8, "application/json")

        ' This is always a PUT because the row was just read back, so it is known to exist.
        Dim response = _client.PutAsync($"sheets/{containerId}/rows", content).Result
        response.EnsureSuccessStatusCode()

        Dim respJson = response.Content.ReadAsStringAsync().Result
        Dim result = JsonSerializer.Deserialize(Of SmartsheetRowResponse)(respJson, _jsonOptions)

        Dim updatedRow = result.Result(0)

        Dim updatedData = _mapper.FromSmartsheetRow(updatedRow)
        ' ContainerId is set here as well, so all three return paths of UpdateTask carry it.
        updatedData.ContainerId = containerId

        Return updatedData
    End Function

End Class
