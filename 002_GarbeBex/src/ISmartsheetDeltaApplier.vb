''' <summary>
''' Turns the changes of a delta into the Smartsheet row update to send.
''' </summary>
Public Interface ISmartsheetDeltaApplier
    Function ApplyDelta(row As RowData, delta As DeltaResult) As Object
End Interface
