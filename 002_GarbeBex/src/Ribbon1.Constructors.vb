' Builds the ribbon from the add-in's ribbon factory, optionally registers it with a container,
' and disposes its designer components before the base ribbon.
Imports GarbeBex.TimesheetSync.Core

Partial Public Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Private _roadmaps As Jira.AdvancedRoadmapsApi
    Private _projectAdapter As IMsProjectAdapter

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Runs the parameterless constructor first, so the ribbon is initialized before the
        ' container receives it.
        MyClass.New()
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Inside Finally, base disposal still runs if disposing components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
