' Ribbon collection that Globals.Ribbons creates once, on first read, from the Office tools ribbon
' factory.
Option Explicit On
Imports Microsoft.Office.Tools.Ribbon

<System.Diagnostics.DebuggerNonUserCodeAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    ''' <summary>
    ''' Hands the factory straight to RibbonCollectionBase.
    ''' </summary>
    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
