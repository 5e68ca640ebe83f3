Imports Microsoft.Office.Tools.Ribbon

''' <summary>The session ribbon's controls found as the host window shows them: tab, group, item by its Name.</summary>
Public NotInheritable Class RibbonControls

    Public Shared Function Find(Of T As RibbonControl)(name As String) As T
        AddinSession.Ensure()
        Return AddinSession.Ribbon.Tabs.SelectMany(Function(tab) tab.Groups).SelectMany(Function(g) g.Items).OfType(Of T)().Single(Function(c) c.Name = name)
    End Function

    ''' <summary>Clicks the named button or toggle button (a toggle flips its Checked state first).</summary>
    Public Shared Sub Click(name As String)
        Find(Of RibbonButton)(name).PerformClick()
    End Sub
End Class
