''' <summary>
''' Document management back ends that ProviderRegistry can hand out.
''' </summary>
Public Enum ProviderType
    Smartsheet
    SharePoint
    Confluence
End Enum
