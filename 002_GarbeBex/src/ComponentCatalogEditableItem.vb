''' <summary>
''' Holds one catalog component as flat, editable values: its ID, name, part number, component and
''' instrument types, description and obsolete flag, plus eleven integer properties,
''' Architecture_Design through Integration, each holding one whole-number value.
''' </summary>
Class ComponentCatalogEditableItem
    Public Property ID As Integer
    Public Property Component_Name As String
    Public Property Part_Number As String
    Public Property Component_Type As String
    Public Property Instrument_Type As String
    Public Property Description As String
    Public Property IsObsolete As Boolean
    Public Property Architecture_Design As Integer
    Public Property Software_Implementation As Integer
    Public Property Code_Review As Integer
    Public Property Documentation As Integer
    Public Property HW_Design As Integer
    Public Property Procurement As Integer
    Public Property Material_Costs As Integer
    Public Property Build As Integer
    Public Property Testing As Integer
    Public Property Engineering_Release As Integer
    Public Property Integration As Integer
End Class
