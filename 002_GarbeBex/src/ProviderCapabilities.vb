''' <summary>
''' Capabilities supported by a provider.
''' </summary>
Public Class ProviderCapabilities
    ''' <summary>
    ''' All flags default to False, so a provider must set each one it supports.
    ''' </summary>
    Public Property SupportsAttachments As Boolean
    Public Property SupportsVersioning As Boolean
    Public Property SupportsMetadata As Boolean
    Public Property SupportsHierarchicalContainers As Boolean
End Class
