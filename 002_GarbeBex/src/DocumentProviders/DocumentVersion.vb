Namespace DocumentProviders
''' <summary>
''' Unified representation of a version entry for UI display.
''' </summary>
Public Class DocumentVersion
    ''' <summary>
    ''' The version label (for SharePoint, e.g., "3.0" or numeric string).
    ''' </summary>
    Public Property VersionId As String

    ''' <summary>
    ''' The user who created this version.
    ''' </summary>
    Public Property CreatedBy As String

    ''' <summary>
    ''' The timestamp of when this version was created.
    ''' </summary>
    Public Property CreatedAt As DateTime

    ''' <summary>
    ''' Optional comment associated with this version.
    ''' </summary>
    Public Property Comment As String


    ''' <summary>
    ''' The engines fill these four properties. Graph and Confluence put the same value into both Id
    ''' and Label.
    ''' </summary>
    Public Property Id As String
    Public Property Label As String
    Public Property LastModified As DateTime
    Public Property LastModifiedBy As String
End Class
End Namespace
