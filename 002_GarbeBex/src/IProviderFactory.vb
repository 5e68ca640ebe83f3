''' <summary>
''' Creates the document management provider for each ProviderType.
''' </summary>
Public Interface IProviderFactory
    Function CreateSmartsheetProvider() As IDmsProvider
    Function CreateSharePointProvider() As IDmsProvider
    Function CreateConfluenceProvider() As IDmsProvider
End Interface
