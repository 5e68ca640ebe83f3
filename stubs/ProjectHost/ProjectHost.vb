' Stands in for Microsoft Project as the host program of the add-in: it loads the add-in as Project does
' and plays Project's part and no more. It creates the stand-in Application with a project (a new one, or
' the file named on the command line), constructs ThisAddIn through its generated constructor, builds
' Ribbon1 on the add-in's ribbon factory (where Globals.Ribbons finds it), runs the add-in's
' initialization so that Startup fires, and shows one window with the ribbon's tabs, groups and controls.
' The ribbon's Load is raised once the window is shown; a control's click raises its Click event.
' Closing the window closes the open projects as Project does (the close/save events), then Shutdown.
'
'   mono ProjectHost.exe [project file]

Public Module ProjectHost

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        ' Office's UI thread has a WinForms synchronization context before the add-in starts, so the
        ' continuations of its async handlers come back to the UI thread.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())

        Dim app As MSProject.Application = Nothing
        Dim addIn As GarbeBex.ThisAddIn = Nothing
        Dim ribbon As GarbeBex.Ribbon1 = Nothing
        Start(args, app, addIn, ribbon)

        Application.Run(New HostWindow(app, ribbon))
        addIn.RunShutdown()
    End Sub

    ''' <summary>Loads the add-in as Project does: the Application with its project, ThisAddIn, Ribbon1, then Startup.</summary>
    Public Sub Start(args As String(), ByRef app As MSProject.Application, ByRef addIn As GarbeBex.ThisAddIn, ByRef ribbon As GarbeBex.Ribbon1)
        app = New MSProject.Application()
        If args.Length > 0 Then
            app.FileOpen(Path.GetFullPath(args(0)))
        Else
            app.Projects.Add()
        End If

        Dim services As New ComponentModel.Design.ServiceContainer()
        services.AddService(GetType(MSProject.Application), app)
        addIn = New GarbeBex.ThisAddIn(New Microsoft.Office.Tools.Factory(), services)
        ' As in VSTO, the add-in's ribbons exist before Startup (Startup hands Ribbon1 its provider).
        ribbon = New GarbeBex.Ribbon1()
        addIn.RunInitialization()
    End Sub

End Module

''' <summary>Project's window, reduced to the add-in's ribbon: one tab page per ribbon tab.</summary>
Public Class HostWindow
    Inherits Form

    Private ReadOnly _app As MSProject.Application
    Private ReadOnly _ribbon As RibbonBase
    Private ReadOnly _tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly _pages As New Dictionary(Of RibbonTab, TabPage)

    Public Sub New(app As MSProject.Application, ribbon As RibbonBase)
        _app = app
        _ribbon = ribbon
        Text = "Microsoft Project (stand-in host)"
        Size = New Size(1100, 480)
        Controls.Add(_tabs)
        For Each ribbonTab In ribbon.Tabs
            Dim page As New TabPage()
            Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = False}
            For Each group In ribbonTab.Groups
                groups.Controls.Add(BuildGroup(group))
            Next
            page.Controls.Add(groups)
            _pages.Add(ribbonTab, page)
            AddHandler ribbonTab.LayoutChanged, Sub() ShowTabs()
        Next
        ShowTabs()
    End Sub

    ''' <summary>A tab page cannot be hidden, so the visible tabs' pages are put back in ribbon order.</summary>
    Private Sub ShowTabs()
        Dim selected = _tabs.SelectedTab
        _tabs.TabPages.Clear()
        For Each ribbonTab In _ribbon.Tabs
            _pages(ribbonTab).Text = ribbonTab.Label
            If ribbonTab.Visible Then _tabs.TabPages.Add(_pages(ribbonTab))
        Next
        If selected IsNot Nothing AndAlso _tabs.TabPages.Contains(selected) Then _tabs.SelectedTab = selected
    End Sub

    Private Function BuildGroup(group As RibbonGroup) As Control
        Dim box As New GroupBox With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        Dim items As New FlowLayoutPanel With {.Location = New Point(4, 18), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                               .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        box.Controls.Add(items)
        Join(group, box)
        For Each item In group.Items
            Dim shown As Control
            If TypeOf item Is RibbonToggleButton Then
                shown = New CheckBox With {.Appearance = Appearance.Button, .AutoCheck = False}
            ElseIf TypeOf item Is RibbonButton Then
                shown = New Button()
            ElseIf TypeOf item Is RibbonSeparator Then
                shown = New Label With {.BorderStyle = BorderStyle.Fixed3D, .Height = 2, .Width = 120}
            Else
                shown = New Label()
            End If
            If Not TypeOf item Is RibbonSeparator Then shown.AutoSize = True
            Dim button = TryCast(item, RibbonButton)
            If button IsNot Nothing Then AddHandler shown.Click, Sub() button.PerformClick()
            items.Controls.Add(shown)
            Join(item, shown)
        Next
        Return box
    End Function

    ''' <summary>Shows a ribbon part's label, visibility, enabled and checked state now and on every LayoutChanged.</summary>
    Private Sub Join(part As RibbonComponent, shown As Control)
        Dim update = Sub()
                         If Not TypeOf part Is RibbonSeparator Then shown.Text = part.Label
                         shown.Visible = part.Visible
                         If TypeOf part Is RibbonControl Then shown.Enabled = DirectCast(part, RibbonControl).Enabled
                         If TypeOf part Is RibbonToggleButton Then DirectCast(shown, CheckBox).Checked = DirectCast(part, RibbonToggleButton).Checked
                     End Sub
        update()
        AddHandler part.LayoutChanged, Sub() update()
    End Sub

    ''' <summary>Office raises the ribbon's Load once the ribbon is first shown.</summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _ribbon.PerformLoad()
    End Sub

    ''' <summary>Closing Project closes each open project as File > Close does; a cancelled close keeps Project open.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        Do While Not e.Cancel AndAlso _app.Projects.Count > 0
            e.Cancel = Not CloseProject(_app.Projects(_app.Projects.Count))
        Loop
    End Sub

    ''' <summary>File > Close with Project's save prompt: ProjectBeforeClose, then ProjectBeforeSave if the user saves.</summary>
    Private Function CloseProject(pj As MSProject.Project) As Boolean
        pj.Activate()
        Return _app.FileCloseEx(MSProject.PjSaveType.pjPromptSave)
    End Function

End Class
