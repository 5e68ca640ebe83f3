' Stand-in for VSTO's add-in base (Microsoft.Office.Tools: AddInBase, Factory). The host program
' builds a Factory, passes it with an IServiceProvider to the add-in's generated constructor, then
' calls RunInitialization and, at the end, RunShutdown.

Imports System.ComponentModel
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Namespace Global.Microsoft.Office.Tools

    ''' <summary>The add-in's factory; it hands out the one ribbon factory of the add-in.</summary>
    Public Class Factory
        Private ReadOnly _ribbonFactory As New Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function
    End Class

    ''' <summary>
    ''' Base of an application-level add-in. The host supplies its objects through the service
    ''' provider given to the constructor: GetHostItem asks it for the requested type, and DataHost
    ''' is the ICachedDataProvider service (Nothing when the host offers none).
    ''' </summary>
    Public MustInherit Class AddInBase
        Inherits Component

        Private ReadOnly _serviceProvider As IServiceProvider
        Private _dataHost As ICachedDataProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            _serviceProvider = serviceProvider
        End Sub

        Protected ReadOnly Property DataHost As ICachedDataProvider
            Get
                Return _dataHost
            End Get
        End Property

        ''' <summary>Runs the start sequence the Office host runs: Initialize, data bindings, then FinishInitialization (Startup).</summary>
        Public Sub RunInitialization()
            Initialize()
            InitializeDataBindings()
            FinishInitialization()
        End Sub

        ''' <summary>Raises Shutdown, as the Office host does before it unloads the add-in.</summary>
        Public Sub RunShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub Initialize()
            _dataHost = TryCast(_serviceProvider?.GetService(GetType(ICachedDataProvider)), ICachedDataProvider)
        End Sub

        Protected MustOverride Sub InitializeDataBindings()

        Protected MustOverride Sub FinishInitialization()

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Function GetHostItem(Of T)(type As Type, primaryCookie As String) As T
            Return CType(_serviceProvider?.GetService(type), T)
        End Function

        ''' <summary>Begins the binding bracket: the components sited with the add-in that take part in it are told.</summary>
        Public Sub BeginInit()
            For Each part In InitParts()
                part.BeginInit()
            Next
        End Sub

        Public Sub EndInit()
            For Each part In InitParts()
                part.EndInit()
            Next
        End Sub

        Private Function InitParts() As IEnumerable(Of ISupportInitialize)
            If Container Is Nothing Then Return Enumerable.Empty(Of ISupportInitialize)()
            Return Container.Components.OfType(Of ISupportInitialize)()
        End Function
    End Class

End Namespace
