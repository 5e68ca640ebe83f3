''' <summary>
''' Keeps a component's text fields and integer task values in two maps whose keys ignore letter
''' case.
''' </summary>
Class ComponentCatalogEntry

    Public ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly TaskValues As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

End Class
