''' <summary>
''' Maps a ProviderType to its factory method. Other values throw NotSupportedException.
''' </summary>
Public Class ProviderRegistry

    ''' <summary>
    ''' Set once by the constructor; every provider returned comes from this factory.
    ''' </summary>
    Private ReadOnly _factory As IProviderFactory

    Public Sub New(factory As IProviderFactory)
        _factory = factory
    End Sub

    ''' <summary>
    ''' Each call asks the factory again, so two Smartsheet requests make two
    ''' CreateSmartsheetProvider calls.
    ''' </summary>
    Public Function GetProvider(providerType As ProviderType) As IDmsProvider

        Select Case providerType

            Case ProviderType.Smartsheet
                Return _factory.CreateSmartsheetProvider()

            Case ProviderType.SharePoint
                Return _factory.CreateSharePointProvider()

            Case ProviderType.Confluence
                Return _factory.CreateConfluenceProvider()

            ' This also covers integers cast to ProviderType that match no named member.
            Case Else
                Throw New NotSupportedException()

        End Select

    End Function

End Class
