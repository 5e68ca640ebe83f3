' Wires up the Smartsheet objects the rest of the program uses. The constructor makes one token
' provider and one mapper, and every provider built here shares them. CreateSmartsheetProvider
' gives each call its own HttpClient, delta engine and delta applier, and sets the bearer token on
' the client at creation time. CreateSmartsheetSyncEngine builds a provider through that method,
' then adds a second delta engine, an audit service, a metadata store and a new mapper of its own.
' The SharePoint and Confluence factory methods throw NotSupportedException.
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' Composition root for dependency injection and wiring.
''' </summary>
Public Class CompositionRoot
    Implements IProviderFactory

    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Shared by every provider this instance creates, unlike the mapper that
    ''' CreateSmartsheetSyncEngine builds.
    ''' </summary>
    Private ReadOnly _mapper As ISmartsheetMapper
    ''' <summary>
    ''' Asked for a token once for each CreateSmartsheetProvider call.
    ''' </summary>
    Private ReadOnly _tokenProvider As ITokenProvider

    Public Sub New()
        _httpClient = New HttpClient() With {.BaseAddress = New Uri("https://api.smartsheet.com/2.0/")}
        _tokenProvider = New SmartsheetTokenProvider()
        Dim columnMap As IColumnIdMap = New ColumnIdMap(New Dictionary(Of String, Long)()) ' Placeholder
        _mapper = New SmartsheetMapper(columnMap)
    End Sub

    Public Function CreateSmartsheetProvider() As IDmsProvider Implements IProviderFactory.CreateSmartsheetProvider
        ' Create a new HttpClient for Smartsheet
        Dim smartsheetClient As New HttpClient() With {
            .BaseAddress = New Uri("https://api.smartsheet.com/2.0/")
        }
        ' The token is read only here, so this client keeps sending the token it had when the
        ' provider was built.
        smartsheetClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _tokenProvider.GetAccessToken())
        
        Dim deltaEngine As IDeltaEngine = New SmartsheetDeltaEngine()
        Dim columnMap2 As IColumnIdMap = New ColumnIdMap(New Dictionary(Of String, Long)()) ' Placeholder
        ' The applier gets its own column map, separate from the one held by _mapper.
        Dim deltaApplier As ISmartsheetDeltaApplier = New SmartsheetDeltaApplier(columnMap2)
        Return New SmartsheetProvider(smartsheetClient, _tokenProvider, _mapper, deltaEngine, deltaApplier)
    End Function

    Public Function CreateSharePointProvider() As IDmsProvider Implements IProviderFactory.CreateSharePointProvider
        ' Throwing here makes an unsupported provider fail when it is requested, not later when it
        ' is used.
        Throw New NotSupportedException("SharePoint provider creation is not configured in this composition root.")
    End Function

    Public Function CreateConfluenceProvider() As IDmsProvider Implements IProviderFactory.CreateConfluenceProvider
        Throw New NotSupportedException("Confluence provider creation is not configured in this composition root.")
    End Function
    
    ''' <summary>
    ''' Creates a SyncEngine instance for Smartsheet with all dependencies wired up
    ''' </summary>
    Public Function CreateSmartsheetSyncEngine() As ISyncEngine
        ' Create Smartsheet provider
        Dim provider As IDmsProvider = CreateSmartsheetProvider()
        
        ' Create delta engine
        Dim deltaEngine As IDeltaEngine = New SmartsheetDeltaEngine()
        
        ' Create audit service
        Dim auditService As IAuditService = New AuditService()
        
        ' Create metadata store
        Dim metadataStore As IProviderMetadataStore = New SmartsheetMetadataStore()
        
        ' Create mapper
        Dim mapper As ISmartsheetMapper = New SmartsheetMapper(New ColumnIdMap(New Dictionary(Of String, Long)()))
        
        ' Create and return sync engine
        Return New Smartsheet.Sync.SyncEngine(
            provider,
            deltaEngine,
            auditService,
            metadataStore,
            mapper
        )
    End Function
End Class
