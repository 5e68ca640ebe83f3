' Exposes the add-in's ribbon through a typed property: Ribbon1 fetches its instance from the base
' collection with GetRibbon, and the constructor passes the ribbon factory on to the base class.
Imports Microsoft.Office.Tools.Ribbon

<System.Diagnostics.DebuggerNonUserCode()>
<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
Friend NotInheritable Class ThisRibbonCollection
    Inherits RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Friend ReadOnly Property Ribbon1() As Ribbon1
        Get
            Return Me.GetRibbon(Of Ribbon1)()
        End Get
    End Property

    Friend Sub New(factory As RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
