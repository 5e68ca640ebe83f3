' Stand-in for VSTO's ribbon designer types (Microsoft.Office.Tools.Ribbon). The factory creates
' the controls and keeps the ribbons built on it, which is where GetRibbon(Of T) finds them. A
' host draws the ribbon from Tabs/Groups/Items, redraws a component on LayoutChanged, and calls
' PerformLoad and PerformClick where Office would raise Load and Click.

Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Tools.Ribbon

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub RibbonUIEventHandler(sender As Object, e As RibbonUIEventArgs)
    Public Delegate Sub RibbonControlEventHandler(sender As Object, e As RibbonControlEventArgs)

    Public Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function

        Public Function CreateRibbonToggleButton() As RibbonToggleButton
            Return New RibbonToggleButton()
        End Function

        Public Function CreateRibbonLabel() As RibbonLabel
            Return New RibbonLabel()
        End Function

        Public Function CreateRibbonSeparator() As RibbonSeparator
            Return New RibbonSeparator()
        End Function

        Public Function CreateRibbonDialogLauncher() As RibbonDialogLauncher
            Return New RibbonDialogLauncher()
        End Function
    End Class

    ''' <summary>The add-in's ribbons, as built on its ribbon factory.</summary>
    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly _factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            _factory = factory
        End Sub

        Public Function GetRibbon(Of T As RibbonBase)() As T
            Return _factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    ''' <summary>
    ''' Common part of the ribbon and its components. Changes of what is shown raise LayoutChanged
    ''' unless layout is suspended; ResumeLayout(True) or PerformLayout raises it afterwards.
    ''' </summary>
    Public MustInherit Class RibbonComponent
        Inherits Component

        Private _suspended As Integer
        Private _label As String
        Private _visible As Boolean = True

        Public Event LayoutChanged As EventHandler

        Public Property Name As String

        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
                PerformLayout()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                PerformLayout()
            End Set
        End Property

        Public Sub SuspendLayout()
            _suspended += 1
        End Sub

        Public Sub ResumeLayout(Optional performLayout As Boolean = True)
            If _suspended > 0 Then _suspended -= 1
            If performLayout Then Me.PerformLayout()
        End Sub

        Public Sub PerformLayout()
            If _suspended = 0 Then RaiseEvent LayoutChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public MustInherit Class RibbonBase
        Inherits RibbonComponent

        Public ReadOnly Property Factory As RibbonFactory
        Public Property RibbonType As String
        Public ReadOnly Property Tabs As IList(Of RibbonTab) = New List(Of RibbonTab)

        Public Event Load As RibbonUIEventHandler

        ''' <summary>A ribbon joins the ribbons of the factory it is built on.</summary>
        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        ''' <summary>Raises Load, as Office does once the ribbon is first shown.</summary>
        Public Sub PerformLoad()
            RaiseEvent Load(Me, New RibbonUIEventArgs())
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent

        Public ReadOnly Property Groups As IList(Of RibbonGroup) = New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent

        Public ReadOnly Property Items As IList(Of RibbonControl) = New List(Of RibbonControl)
        Public Property DialogLauncher As RibbonDialogLauncher
    End Class

    Public Class RibbonDialogLauncher
        Inherits RibbonComponent

        Public Property ShowLauncher As Boolean = True
    End Class

    Public MustInherit Class RibbonControl
        Inherits RibbonComponent

        Private _enabled As Boolean = True

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                PerformLayout()
            End Set
        End Property
    End Class

    Public Class RibbonButton
        Inherits RibbonControl

        Public Property ControlSize As RibbonControlSize
        Public Property Image As Image
        Public Property ShowImage As Boolean
        Public Property OfficeImageId As String
        Public Property Description As String

        Public Event Click As RibbonControlEventHandler

        ''' <summary>Raises Click, as Office does when the user presses the control.</summary>
        Public Overridable Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs())
        End Sub
    End Class

    Public Class RibbonToggleButton
        Inherits RibbonButton

        Private _checked As Boolean

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                _checked = value
                PerformLayout()
            End Set
        End Property

        ''' <summary>Pressing a toggle button flips Checked before Click is raised.</summary>
        Public Overrides Sub PerformClick()
            Checked = Not Checked
            MyBase.PerformClick()
        End Sub
    End Class

    Public Class RibbonLabel
        Inherits RibbonControl
    End Class

    Public Class RibbonSeparator
        Inherits RibbonControl
    End Class

End Namespace
