''' <summary>
''' Carries a component's ID, name, both types, description and obsolete flag, without any task
''' values.
''' </summary>
Class ComponentCatalogSummary
    Public Property ID As Integer
    Public Property Name As String
    Public Property InstrumentType As String
    Public Property ComponentType As String
    Public Property Description As String
    Public Property IsObsolete As Boolean
End Class
