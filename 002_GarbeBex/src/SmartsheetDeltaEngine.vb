''' <summary>
''' Smartsheet-specific delta engine
''' </summary>
Public Class SmartsheetDeltaEngine
    Inherits DeltaEngine

End Class
