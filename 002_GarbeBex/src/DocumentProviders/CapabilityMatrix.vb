' Holds Boolean flags for which check-out, check-in, undo, upload and version-history operations
' the Microsoft Graph and classic SharePoint REST paths support, plus per-operation flags for
' which path to prefer. The class has no logic, so every flag starts False and callers must set
' and read them.
Namespace DocumentProviders
Public Class CapabilityMatrix
    ''' <summary>
    ''' ✅ Microsoft Graph support
    ''' </summary>
    Public Property GraphCheckoutSupported As Boolean
    Public Property GraphCheckinSupported As Boolean
    Public Property GraphUploadSupported As Boolean
    Public Property GraphVersionHistorySupported As Boolean

    ''' <summary>
    ''' ❌ Classic SP REST partial support
    ''' </summary>
    Public Property ClassicCheckoutSupported As Boolean
    Public Property ClassicCheckinSupported As Boolean
    Public Property ClassicUndoCheckoutSupported As Boolean
    Public Property ClassicUploadSupported As Boolean
    Public Property ClassicVersionHistorySupported As Boolean

    ''' <summary>
    ''' Routing preferences
    ''' </summary>
    Public Property PreferGraphForCheckout As Boolean
    Public Property PreferGraphForUpload As Boolean
    Public Property PreferGraphForVersionHistory As Boolean
    Public Property PreferClassicForCheckin As Boolean
End Class
End Namespace
