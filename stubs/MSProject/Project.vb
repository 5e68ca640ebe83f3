' Stand-in for Microsoft Project's object model (Microsoft.Office.Interop.MSProject): a project with its
' tasks, resources, assignments, custom fields, tables and properties, held in memory; ProjectFile.vb saves
' it as a plain XML file of the stand-in's own.
Namespace Global.Microsoft.Office.Interop.MSProject

    Public Class Project
        Friend ReadOnly App As Application
        Friend ReadOnly TaskList As New List(Of Task)
        Friend ReadOnly ResourceList As New List(Of Resource)
        Friend ReadOnly AssignmentList As New List(Of Assignment)
        Friend ReadOnly CustomFields As New Dictionary(Of Integer, CustomField)
        Friend ReadOnly Tables As New Dictionary(Of String, List(Of Column))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The named values kept with the project (Properties), saved in its file.</summary>
        Friend ReadOnly DocumentProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend SummaryTask As Task
        Friend NextUid As Integer = 1
        ''' <summary>The project as last saved or opened; Saved compares with it.</summary>
        Friend Snapshot As XElement
        Private _name As String
        Private _fullName As String = ""
        Private _serverUrl As String
        Private _guid As String = System.Guid.NewGuid().ToString().ToUpperInvariant()

        Friend Sub New(app As Application, name As String)
            Me.App = app
            _name = name
            ProjectStart = Today.AddHours(8)
            SummaryTask = New Task(Me, 0) With {.Name = name}
            Tables("Entry") = {"Indicators", "Name", "Duration", "Start", "Finish", "Predecessors", "Resource Names"}.Select(Function(f) New Column With {.Field = f, .Title = f}).ToList()
            Snapshot = ProjectFile.ToXml(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Tasks As Tasks
            Get
                Return New Tasks(Me)
            End Get
        End Property

        Public ReadOnly Property Resources As Resources
            Get
                Return New Resources(Me)
            End Get
        End Property

        ''' <summary>Every assignment of the project.</summary>
        Public ReadOnly Property Assignments As Assignments
            Get
                Return New Assignments(Me, Nothing, Nothing)
            End Get
        End Property

        ''' <summary>The project summary task (ID 0), which rolls up every task.</summary>
        Public ReadOnly Property ProjectSummaryTask As Task
            Get
                Return SummaryTask
            End Get
        End Property

        ''' <summary>The file name once saved or opened ("Plan.mpp"), else "ProjectN" or the name given.</summary>
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(_fullName = "", _name, _fullName)
            End Get
        End Property

        Public ReadOnly Property GUID As String
            Get
                Return _guid
            End Get
        End Property

        ''' <summary>The server the project was opened from; Nothing for a local file.</summary>
        Public ReadOnly Property ServerURL As String
            Get
                Return _serverUrl
            End Get
        End Property

        ''' <summary>A server project opened here is checked out, so it can be checked in.</summary>
        Public ReadOnly Property CanCheckIn As Boolean
            Get
                Return _serverUrl IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return XNode.DeepEquals(Snapshot, ProjectFile.ToXml(Me))
            End Get
        End Property

        Public Property ProjectStart As Object
        Public Property StatusDate As Object
        Public Property DefaultDurationUnits As PjUnit = PjUnit.pjDay
        Public Property DisplayProjectSummaryTask As Boolean
        Public Property CurrentTable As String = "Entry"

        Public ReadOnly Property ProjectFinish As Object
            Get
                Return SummaryTask.Finish
            End Get
        End Property

        Public ReadOnly Property Start As Object
            Get
                Return SummaryTask.Start
            End Get
        End Property

        Public ReadOnly Property Finish As Object
            Get
                Return SummaryTask.Finish
            End Get
        End Property

        Public ReadOnly Property Duration As Object
            Get
                Return SummaryTask.Duration
            End Get
        End Property

        Public ReadOnly Property Cost As Object
            Get
                Return SummaryTask.Cost
            End Get
        End Property

        Public Sub Activate()
            App.Activate(Me)
        End Sub

        ''' <summary>Saves the project under a new name (".mpp" is added to a bare name).</summary>
        Public Sub SaveAs(Name As String, Optional Format As PjFileFormat = PjFileFormat.pjMPP)
            App.Save(Me, Name)
        End Sub

        ''' <summary>Saves the project to its file; a project never saved is saved under its name, as FileSaveAs without a name.</summary>
        Public Sub Save()
            App.Save(Me, FullName)
        End Sub

        ''' <summary>A named value kept with the project and saved in its file; reading a name never set throws.</summary>
        Public Property Properties(Name As String) As Object
            Get
                If Not DocumentProperties.ContainsKey(Name) Then Throw New ArgumentException("The project has no property named """ & Name & """.")
                Return DocumentProperties(Name)
            End Get
            Set(value As Object)
                DocumentProperties(Name) = value
            End Set
        End Property

        Friend Sub SetFile(fullPath As String)
            _fullName = fullPath
            _name = Path.GetFileName(fullPath)
            Snapshot = ProjectFile.ToXml(Me)
        End Sub

        ''' <summary>
        ''' Saved to Project Online as "<>\Name": the project becomes a project of that site (ServerURL), kept
        ''' in memory; without a Project Online account the save fails, as in Project.
        ''' </summary>
        Friend Function SaveToServer(serverUrl As String, fullName As String) As Boolean
            If serverUrl Is Nothing Then Throw New InvalidOperationException("Project is not connected to Project Online, so " & fullName & " cannot be saved.")
            _serverUrl = serverUrl
            _fullName = fullName
            _name = fullName.Substring(3)
            Snapshot = ProjectFile.ToXml(Me)
            Return True
        End Function

        Friend Function Field(id As Integer) As CustomField
            If Not CustomFields.ContainsKey(id) Then CustomFields(id) = New CustomField With {.Id = id}
            Return CustomFields(id)
        End Function

        Friend Function TaskByUid(uid As Integer) As Task
            Return TaskList.Find(Function(t) t.UniqueID = uid)
        End Function

        Friend Function ResourceByUid(uid As Integer) As Resource
            Return ResourceList.Find(Function(r) r.UniqueID = uid)
        End Function
    End Class

    ''' <summary>A custom field's name, the default value of new tasks and its value list ("value TAB description" lines).</summary>
    Friend Class CustomField
        Friend Id As Integer
        Friend Name As String = ""
        Friend DefaultValue As String = ""
        Friend Values As String = ""
    End Class

    Friend Class Column
        Friend Field As String
        Friend Title As String
        Friend Width As Integer = 10
    End Class

    ''' <summary>The tasks in ID order, by ID (1-based; an ID with no task gives Nothing) or by name.</summary>
    Public Class Tasks
        Implements IEnumerable

        Private ReadOnly _project As Project

        Friend Sub New(project As Project)
            _project = project
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Task
            Get
                If TypeOf Index Is String Then Return _project.TaskList.First(Function(t) t.Name = CStr(Index))
                If CInt(Index) < 1 OrElse CInt(Index) > _project.TaskList.Count Then Return Nothing
                Return _project.TaskList(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _project.TaskList.Count
            End Get
        End Property

        ''' <summary>A new task at the end, or before the task with ID Before, at the outline level of the task above it.</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional Before As Object = Nothing) As Task
            Dim list = _project.TaskList
            Dim index = If(Given(Before), CInt(Before) - 1, list.Count)
            Dim task As New Task(_project) With {.Name = If(Given(Name), CStr(Name), "")}
            list.Insert(index, task)
            If index > 0 Then task.OutlineLevel = list(index - 1).OutlineLevel
            Return task
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _project.TaskList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The resources in ID order, by ID (1-based) or by name.</summary>
    Public Class Resources
        Implements IEnumerable

        Private ReadOnly _project As Project

        Friend Sub New(project As Project)
            _project = project
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Resource
            Get
                If TypeOf Index Is String Then Return _project.ResourceList.First(Function(r) r.Name = CStr(Index))
                Return _project.ResourceList(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _project.ResourceList.Count
            End Get
        End Property

        ''' <summary>A new work resource; its initials are the first letter of its name.</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional Before As Object = Nothing) As Resource
            Dim text = If(Given(Name), CStr(Name), "")
            Dim resource As New Resource(_project) With {.Name = text, .Initials = Left(text, 1)}
            _project.ResourceList.Insert(If(Given(Before), CInt(Before) - 1, _project.ResourceList.Count), resource)
            Return resource
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _project.ResourceList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The assignments of a task, of a resource, or of the whole project (1-based).</summary>
    Public Class Assignments
        Implements IEnumerable

        Private ReadOnly _project As Project
        Private ReadOnly _task As Task
        Private ReadOnly _resource As Resource

        Friend Sub New(project As Project, task As Task, resource As Resource)
            _project = project
            _task = task
            _resource = resource
        End Sub

        Private Function List() As List(Of Assignment)
            Return _project.AssignmentList.Where(Function(a) (_task Is Nothing OrElse a.TaskUid = _task.UniqueID) AndAlso
                                                             (_resource Is Nothing OrElse a.ResourceUid = _resource.UniqueID)).ToList()
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Assignment
            Get
                Return List()(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        ''' <summary>
        ''' Assigns a resource to a task. On a task's collection the task is that task, and when
        ''' ResourceID is left out the single ID given is read as the resource's ID. On a resource's
        ''' collection the resource is that resource. Units defaults to 1 (100 %).
        ''' </summary>
        Public Function Add(Optional TaskID As Object = Nothing, Optional ResourceID As Object = Nothing, Optional Units As Object = Nothing) As Assignment
            Dim task = If(_task, _project.Tasks(TaskID))
            Dim resource = If(_resource, _project.Resources(If(Given(ResourceID) OrElse _task Is Nothing, ResourceID, TaskID)))
            Return task.Assign(resource, If(Given(Units), CDbl(Units), 1))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

End Namespace
