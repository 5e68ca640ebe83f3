' Stand-in for the VSTO runtime types (Microsoft.VisualStudio.Tools.Applications.Runtime) that the
' add-in's generated code names.

Namespace Global.Microsoft.VisualStudio.Tools.Applications.Runtime

    ''' <summary>Marks the add-in's entry class; the index orders several entry classes.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public ReadOnly Property Index As Integer

        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
    End Class

    ''' <summary>The data cache of a host; an add-in gets it as a service of its host, if any.</summary>
    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface

End Namespace
