' Stand-in for Microsoft Project's object model (Microsoft.Office.Interop.MSProject): the application with
' its open projects, the active project, the selection, custom field names, view and option commands,
' the file commands and the ProjectBeforeClose/ProjectBeforeSave events. Projects are kept in memory and
' saved as a plain XML file of the stand-in's own (ProjectFile.vb); there is no scheduling engine.
' A Project Online account is the site URL in env GARBEBEX_PROJECT_SERVER; "<>\Name" saves a project there.
Namespace Global.Microsoft.Office.Interop.MSProject

    ''' <summary>The members the add-in reaches through CType(App, _MSProject).</summary>
    Public Interface _MSProject
        Function ColumnBestFit(Optional Column As Object = Nothing) As Boolean
        Function EditGoTo(Optional ID As Object = Nothing, Optional [Date] As Object = Nothing) As Boolean
        Function FieldNameToFieldConstant(FieldName As String, Optional FieldType As PjFieldType = PjFieldType.pjTask) As PjField
        Function FileCloseEx(Optional Save As PjSaveType = PjSaveType.pjPromptSave, Optional NoAuto As Object = Nothing, Optional CheckIn As Object = Nothing) As Boolean
        Function OptionsSchedule(Optional ScheduleMessages As Object = Nothing, Optional StartOnCurrentDate As Object = Nothing,
                                 Optional AutoLink As Object = Nothing, Optional AutoSplit As Object = Nothing, Optional CriticalSlack As Object = Nothing,
                                 Optional TaskType As Object = Nothing, Optional DurationUnits As Object = Nothing, Optional WorkUnits As Object = Nothing,
                                 Optional AutoTrack As Object = Nothing, Optional SetDefaults As Object = Nothing, Optional AssignmentUnits As Object = Nothing,
                                 Optional EffortDriven As Object = Nothing, Optional HonorConstraints As Object = Nothing, Optional ShowEstimated As Object = Nothing,
                                 Optional NewTasksEstimated As Object = Nothing) As Boolean
        Function SetSplitBar(Optional ShowColumns As Object = Nothing) As Boolean
        Function TableApply(Name As String) As Boolean
        Function TableEditEx(Name As String, TaskTable As Boolean, Optional Create As Object = Nothing, Optional OverwriteExisting As Object = Nothing,
                             Optional NewName As Object = Nothing, Optional FieldName As Object = Nothing, Optional NewFieldName As Object = Nothing,
                             Optional Title As Object = Nothing, Optional Width As Object = Nothing, Optional Align As Object = Nothing,
                             Optional ShowInMenu As Object = Nothing, Optional LockFirstColumn As Object = Nothing, Optional DateFormat As Object = Nothing,
                             Optional RowHeight As Object = Nothing, Optional ColumnPosition As Object = Nothing, Optional AlignTitle As Object = Nothing,
                             Optional HeaderAutoRowHeightAdjustment As Object = Nothing, Optional HeaderTextWrap As Object = Nothing,
                             Optional WrapText As Object = Nothing, Optional ShowAddNewColumn As Object = Nothing) As Boolean
        Function ViewApply(Name As String, Optional SinglePane As Object = Nothing, Optional Toggle As Object = Nothing) As Boolean
    End Interface

    ''' <summary>
    ''' The application. Commands act on the active project, and the row commands on the selected
    ''' tasks (EditGoTo selects a task).
    ''' </summary>
    Public Class Application
        Implements _MSProject

        Friend ReadOnly OpenProjects As New List(Of Project)
        Friend ReadOnly Selection As New List(Of Task)
        Private _active As Project
        Private _created As Integer

        ''' <summary>Raised by FileCloseEx before the active project closes; Cancel keeps it open.</summary>
        Public Event ProjectBeforeClose(pj As Project, ByRef Cancel As Boolean)
        ''' <summary>Raised by every save (FileSave, FileSaveAs, Project.SaveAs); Cancel stops it.</summary>
        Public Event ProjectBeforeSave(pj As Project, SaveAsUi As Boolean, ByRef Cancel As Boolean)

        Public Property AutoLevel As Boolean
        Public Property UserName As String = Environment.UserName
        Public ReadOnly Property Profiles As New Profiles()

        Public ReadOnly Property ActiveProject As Project
            Get
                Return _active
            End Get
        End Property

        Public ReadOnly Property Projects As Projects
            Get
                Return New Projects(Me)
            End Get
        End Property

        ''' <summary>The cell of the selected task; it throws when no task is selected.</summary>
        Public ReadOnly Property ActiveCell As Cell
            Get
                If Selection.Count = 0 Then Throw New InvalidOperationException("No cell is selected.")
                Return New Cell(Selection(0))
            End Get
        End Property

        Friend Sub Activate(project As Project)
            If _active IsNot project Then Selection.Clear()
            _active = project
        End Sub

        Friend Function NewProject() As Project
            _created += 1
            Dim project As New Project(Me, "Project" & _created)
            OpenProjects.Add(project)
            Activate(project)
            Return project
        End Function

        '---------------------------------------------------------------- files

        ''' <summary>Opens a file saved by the stand-in, or activates it when it is already open.</summary>
        Public Function FileOpen(Optional Name As Object = Nothing) As Boolean
            ' Name must be given. Left out, CStr gives Nothing and Path.GetFullPath throws,
            ' whereas Project shows its Open dialog.
            Dim fullPath = Path.GetFullPath(CStr(Name))
            Dim project = OpenProjects.Find(Function(p) String.Equals(p.FullName, fullPath, StringComparison.OrdinalIgnoreCase))
            If project Is Nothing Then
                project = ProjectFile.Load(Me, fullPath)
                OpenProjects.Add(project)
            End If
            Activate(project)
            Return True
        End Function

        Public Function FileSaveAs(Optional Name As Object = Nothing, Optional Format As PjFileFormat = PjFileFormat.pjMPP,
                                   Optional Backup As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional TaskInformation As Object = Nothing,
                                   Optional Filtered As Object = Nothing, Optional Table As Object = Nothing, Optional UserID As Object = Nothing,
                                   Optional DatabasePassWord As Object = Nothing, Optional FormatID As Object = Nothing, Optional Map As Object = Nothing,
                                   Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional ClearBaseline As Object = Nothing,
                                   Optional ClearActuals As Object = Nothing, Optional ClearResourceRates As Object = Nothing, Optional ClearFixedCosts As Object = Nothing,
                                   Optional XMLName As Object = Nothing, Optional ClearConfirmed As Object = Nothing, Optional Extra20 As Object = Nothing) As Boolean
            Return Save(_active, If(Given(Name), CStr(Name), _active.FullName))
        End Function

        ''' <summary>
        ''' Raises ProjectBeforeSave and, unless cancelled, writes the file (".mpp" is added to a bare name);
        ''' a name "<>\Name" saves the project to the Project Online account instead.
        ''' </summary>
        Friend Function Save(project As Project, fileName As String) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent ProjectBeforeSave(project, False, cancel)
            If cancel Then Return False
            If fileName.StartsWith("<>\") Then Return project.SaveToServer(Profiles.ServerUrl, fileName)
            If Path.GetExtension(fileName) = "" Then fileName &= ".mpp"
            ProjectFile.Save(project, Path.GetFullPath(fileName))
            Return True
        End Function

        ''' <summary>
        ''' Closes the active project: ProjectBeforeClose first, then the save that Save asks for
        ''' (pjPromptSave asks only when there are unsaved changes).
        ''' </summary>
        Public Function FileCloseEx(Optional Save As PjSaveType = PjSaveType.pjPromptSave, Optional NoAuto As Object = Nothing, Optional CheckIn As Object = Nothing) As Boolean Implements _MSProject.FileCloseEx
            Dim project = _active
            Dim cancel As Boolean = False
            RaiseEvent ProjectBeforeClose(project, cancel)
            If cancel Then Return False
            ' NoAuto and CheckIn are ignored.
            If Save = PjSaveType.pjPromptSave AndAlso Not project.Saved Then
                Select Case MsgBox("Do you want to save your changes to '" & project.Name & "'?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, "Microsoft Project")
                    Case MsgBoxResult.Yes : Save = PjSaveType.pjSave
                    Case MsgBoxResult.Cancel : Return False
                End Select
            End If
            If Save = PjSaveType.pjSave AndAlso Not Me.Save(project, project.FullName) Then Return False
            OpenProjects.Remove(project)
            _active = Nothing
            Activate(OpenProjects.LastOrDefault())
            Return True
        End Function

        '---------------------------------------------------------------- custom fields

        ''' <summary>
        ''' The id of an internal field name ("Text1") or of a custom field's name in the active
        ''' project ("WorkType"); an unknown name throws.
        ''' </summary>
        Public Function FieldNameToFieldConstant(FieldName As String, Optional FieldType As PjFieldType = PjFieldType.pjTask) As PjField Implements _MSProject.FieldNameToFieldConstant
            Dim id = FieldIds.IdOf(FieldName, FieldIds.TaskBase)
            If id = 0 AndAlso _active IsNot Nothing Then
                Dim named = _active.CustomFields.Values.FirstOrDefault(Function(f) f.Id < FieldIds.ResourceBase AndAlso
                                                                                  String.Equals(f.Name, Trim(FieldName), StringComparison.OrdinalIgnoreCase))
                If named IsNot Nothing Then id = named.Id
            End If
            If id = 0 Then Throw New ArgumentException("The field """ & FieldName & """ does not exist.")
            Return CType(id, PjField)
        End Function

        Public Function FieldConstantToFieldName(Field As PjField) As String
            Return FieldIds.NameOfId(Field)
        End Function

        ''' <summary>The field's name in the active project: its custom name, or its internal name.</summary>
        Public Function CustomFieldGetName(FieldID As PjCustomField) As String
            Dim field As CustomField = Nothing
            If _active.CustomFields.TryGetValue(FieldID, field) AndAlso field.Name <> "" Then Return field.Name
            Return FieldIds.NameOfId(FieldID)
        End Function

        Public Function CustomFieldRename(FieldID As PjCustomField, NewName As String, Optional Task As Object = Nothing) As Boolean
            _active.Field(FieldID).Name = If(NewName, "")
            Return True
        End Function

        Public Function CustomFieldValueList(FieldID As PjCustomField, Optional ListDefault As Object = Nothing, Optional DefaultValue As Object = Nothing,
                                             Optional RestrictToList As Object = Nothing, Optional AppendNew As Object = Nothing,
                                             Optional PromptOnNew As Object = Nothing, Optional DisplayOrder As Object = Nothing) As Boolean
            ' With ListDefault the default value goes into the field of every new task.
            _active.Field(FieldID).DefaultValue = If(Given(ListDefault) AndAlso CBool(ListDefault) AndAlso Given(DefaultValue), CStr(DefaultValue), "")
            Return True
        End Function

        Public Function CustomFieldValueListAdd(FieldID As PjCustomField, Value As Object, Optional Description As Object = Nothing) As Boolean
            Dim field = _active.Field(FieldID)
            field.Values &= CStr(Value) & vbTab & If(Given(Description), CStr(Description), "") & vbLf
            Return True
        End Function

        Public Function CustomFieldPropertiesEx(FieldID As PjCustomField, Optional Attribute As Object = Nothing, Optional SummaryCalc As Object = Nothing,
                                                Optional GraphicalIndicators As Object = Nothing, Optional Required As Object = Nothing,
                                                Optional AutomaticallyRolldownToAssn As Object = Nothing) As Boolean
            ' Every argument is ignored, whereas Project sets the field's attribute, summary
            ' calculation, indicators and required flag.
            Return True
        End Function

        Public Function CustomOutlineCodeEditEx(FieldID As PjCustomField, Optional Level As Object = Nothing, Optional Sequence As Object = Nothing,
                                                Optional Length As Object = Nothing, Optional Separator As Object = Nothing, Optional OnlyLookUpTableCodes As Object = Nothing,
                                                Optional OnlyCompleteCodes As Object = Nothing, Optional LookupTableLink As Object = Nothing, Optional OnlyLeaves As Object = Nothing,
                                                Optional MatchGeneric As Object = Nothing, Optional RequiredCode As Object = Nothing, Optional LookupDefault As Object = Nothing,
                                                Optional DefaultValue As Object = Nothing, Optional SortOrder As Object = Nothing) As Boolean
            ' Every argument is ignored, whereas Project edits the outline code's mask and lookup
            ' settings.
            Return True
        End Function

        '---------------------------------------------------------------- selection and rows

        Public Function EditGoTo(Optional ID As Object = Nothing, Optional [Date] As Object = Nothing) As Boolean Implements _MSProject.EditGoTo
            ' The Date argument is ignored, whereas Project scrolls the timescale to that date.
            ' With ID left out, nothing changes.
            If Given(ID) Then
                Dim task = _active.Tasks(ID)
                Selection.Clear()
                Selection.Add(task)
            End If
            Return True
        End Function

        ''' <summary>Selects the whole row of the selected task (no column is selected any more).</summary>
        Public Function SelectRow() As Boolean
            ' The selection is left as it is, whereas Project selects the whole row. The row
            ' commands here read Selection either way.
            Return True
        End Function

        ''' <summary>Selects a column of the current table by its field; a field not in the table throws.</summary>
        Public Function SelectTaskColumn(Optional Column As Object = Nothing) As Boolean
            ' Only checks that the column exists and never changes the selection, whereas Project
            ' selects that column.
            Dim name = If(Given(Column), CStr(Column), "Name")
            Dim found = _active.Tables(_active.CurrentTable).Find(Function(c) String.Equals(c.Field, name, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ArgumentException("The column """ & name & """ is not in the table " & _active.CurrentTable & ".")
            Return True
        End Function

        Public Function EditDelete() As Boolean
            For Each task In Selection.ToList()
                task.Delete()
            Next
            Selection.Clear()
            Return True
        End Function

        Public Function OutlineIndent(Optional Levels As Object = Nothing) As Boolean
            For Each task In Selection
                task.OutlineLevel = CShort(task.OutlineLevel + If(Given(Levels), CInt(Levels), 1))
            Next
            Return True
        End Function

        Public Function OutlineOutdent(Optional Levels As Object = Nothing) As Boolean
            Return OutlineIndent(-If(Given(Levels), CInt(Levels), 1))
        End Function

        Public Function OutlineShowAllTasks() As Boolean
            For Each task In _active.TaskList
                task.Collapsed = False
            Next
            Return True
        End Function

        Public Function SetTaskMode(Optional Manual As Object = Nothing) As Boolean
            For Each task In Selection
                task.Manual = Not Given(Manual) OrElse CBool(Manual)
            Next
            Return True
        End Function

        '---------------------------------------------------------------- schedule

        Public Function DateAdd(StartDate As Object, Duration As Object, Optional Calendar As Object = Nothing) As Object
            ' Calendar is ignored and WorkTime's working hours are used, whereas Project uses the
            ' given calendar, or the project calendar when it is left out.
            Return WorkTime.Add(CDate(StartDate), WorkTime.Minutes(Duration))
        End Function

        Public Function DateSubtract(FinishDate As Object, Duration As Object, Optional Calendar As Object = Nothing) As Object
            Return WorkTime.Add(CDate(FinishDate), -WorkTime.Minutes(Duration))
        End Function

        ''' <summary>
        ''' Updates the selected tasks, or every task when All is True, as of UpdateDate:
        ''' pj0to100Percent sets the percent complete the schedule gives at that date (never lower
        ''' than before); pjReschedule moves the unfinished work of a task whose completed part ends
        ''' before that date to start at it, keeping the remainder's length.
        ''' </summary>
        Public Function UpdateProject(Optional All As Object = Nothing, Optional UpdateDate As Object = Nothing, Optional Action As Object = Nothing) As Boolean
            Dim asOf = If(Given(UpdateDate), CDate(UpdateDate), Now)
            Dim tasks = If(Given(All) AndAlso CBool(All), _active.TaskList, Selection).Where(Function(t) Not t.Summary).ToList()
            For Each task In tasks
                Dim start = CDate(task.Start), finish = CDate(task.Finish), percent = CInt(task.PercentComplete)
                If Given(Action) AndAlso CType(Action, PjProjectUpdate) = PjProjectUpdate.pjReschedule Then
                    If percent < 100 AndAlso start < asOf Then
                        If percent = 0 Then
                            task.Start = asOf
                        ElseIf WorkTime.Add(start, Math.Round(CDbl(task.Duration) * percent / 100)) < asOf Then
                            task.Finish = WorkTime.Add(asOf, Math.Round(CDbl(task.Duration) * (100 - percent) / 100))
                        End If
                    End If
                Else
                    Dim span = WorkTime.Between(start, finish)
                    Dim scheduled = If(asOf >= finish, 100, If(span > 0, CInt(Math.Floor(100 * WorkTime.Between(start, asOf) / span)), 0))
                    If scheduled > percent Then task.PercentComplete = scheduled
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Levels the active project: in order of start, a task whose work resource is still busy
        ''' with an earlier task is delayed until that task finishes (LevelingDelay holds the delay).
        ''' </summary>
        Public Function LevelNow(Optional All As Object = Nothing) As Boolean
            ' All is ignored and every non-summary task of the active project is leveled, whereas
            ' Project's LevelNow can level only the selected tasks.
            Dim freeAt As New Dictionary(Of Integer, Date)
            For Each task In _active.TaskList.Where(Function(t) Not t.Summary).OrderBy(Function(t) CDate(t.Start)).ThenBy(Function(t) t.ID).ToList()
                Dim start = CDate(task.Start), earliest = start
                Dim resources = task.WorkParts().Select(Function(a) a.ResourceUid).ToList()
                For Each uid In resources
                    If freeAt.ContainsKey(uid) AndAlso freeAt(uid) > earliest Then earliest = freeAt(uid)
                Next
                If earliest > start Then
                    task.LevelingDelay += WorkTime.Between(start, earliest)
                    task.Start = earliest
                End If
                For Each uid In resources
                    freeAt(uid) = CDate(task.Finish)
                Next
            Next
            Return True
        End Function

        ''' <summary>Automatic is the AutoLevel setting.</summary>
        Public Function LevelingOptions(Optional Automatic As Object = Nothing, Optional DelayInSlack As Object = Nothing, Optional AutoClearLeveling As Object = Nothing,
                                        Optional Order As Object = Nothing, Optional LevelEntireProject As Object = Nothing, Optional FromDate As Object = Nothing,
                                        Optional ToDate As Object = Nothing, Optional PeriodBasis As Object = Nothing, Optional LevelIndividualAssignments As Object = Nothing,
                                        Optional LevelingCanSplit As Object = Nothing, Optional LevelProposedBookings As Object = Nothing) As Boolean
            Return LevelingOptionsEx(Automatic, DelayInSlack, AutoClearLeveling, Order, LevelEntireProject, FromDate, ToDate, PeriodBasis,
                                     LevelIndividualAssignments, LevelingCanSplit, LevelProposedBookings)
        End Function

        Public Function LevelingOptionsEx(Optional Automatic As Object = Nothing, Optional DelayInSlack As Object = Nothing, Optional AutoClearLeveling As Object = Nothing,
                                          Optional Order As Object = Nothing, Optional LevelEntireProject As Object = Nothing, Optional FromDate As Object = Nothing,
                                          Optional ToDate As Object = Nothing, Optional PeriodBasis As Object = Nothing, Optional LevelIndividualAssignments As Object = Nothing,
                                          Optional LevelingCanSplit As Object = Nothing, Optional LevelProposedBookings As Object = Nothing,
                                          Optional LevelPinnedTasks As Object = Nothing) As Boolean
            ' Only Automatic is kept; the other leveling options are ignored, whereas Project
            ' stores them all and levels by them.
            If Given(Automatic) Then AutoLevel = CBool(Automatic)
            Return True
        End Function

        '---------------------------------------------------------------- options

        Public Function OptionsSchedule(Optional ScheduleMessages As Object = Nothing, Optional StartOnCurrentDate As Object = Nothing,
                                        Optional AutoLink As Object = Nothing, Optional AutoSplit As Object = Nothing, Optional CriticalSlack As Object = Nothing,
                                        Optional TaskType As Object = Nothing, Optional DurationUnits As Object = Nothing, Optional WorkUnits As Object = Nothing,
                                        Optional AutoTrack As Object = Nothing, Optional SetDefaults As Object = Nothing, Optional AssignmentUnits As Object = Nothing,
                                        Optional EffortDriven As Object = Nothing, Optional HonorConstraints As Object = Nothing, Optional ShowEstimated As Object = Nothing,
                                        Optional NewTasksEstimated As Object = Nothing) As Boolean Implements _MSProject.OptionsSchedule
            ' Every argument is ignored and nothing changes, whereas Project's OptionsSchedule
            ' applies the scheduling options it is given.
            Return True
        End Function

        Public Function OptionsCalculation(Optional Automatic As Object = Nothing, Optional AutoTrack As Object = Nothing, Optional SpreadPercentToStatusDate As Object = Nothing,
                                           Optional SpreadCostsToStatusDate As Object = Nothing, Optional AutoCalcCosts As Object = Nothing, Optional FixedCostAccrual As Object = Nothing,
                                           Optional CalcMultipleCriticalPaths As Object = Nothing, Optional CriticalSlack As Object = Nothing, Optional SetDefaults As Object = Nothing,
                                           Optional CalcInsProjLikeSummTask As Object = Nothing, Optional MoveCompleted As Object = Nothing, Optional AndMoveRemaining As Object = Nothing,
                                           Optional MoveRemaining As Object = Nothing, Optional AndMoveCompleted As Object = Nothing) As Boolean
            ' Every argument is ignored, whereas Project's OptionsCalculation applies the
            ' calculation options it is given.
            Return True
        End Function

        ''' <summary>ProjectSummary shows or hides the project summary task.</summary>
        Public Function OptionsViewEx(Optional DefaultView As Object = Nothing, Optional DateFormat As Object = Nothing, Optional ProjectSummary As Object = Nothing) As Boolean
            If Given(ProjectSummary) Then _active.DisplayProjectSummaryTask = CBool(ProjectSummary)
            Return True
        End Function

        '---------------------------------------------------------------- view, table and window

        Public Function ViewApply(Name As String, Optional SinglePane As Object = Nothing, Optional Toggle As Object = Nothing) As Boolean Implements _MSProject.ViewApply
            ' No view is applied and the arguments are ignored, whereas Project switches the
            ' active window to the named view.
            Return True
        End Function

        Public Function TableApply(Name As String) As Boolean Implements _MSProject.TableApply
            If Not _active.Tables.ContainsKey(Name) Then Throw New ArgumentException("There is no table named """ & Name & """.")
            _active.CurrentTable = Name
            Return True
        End Function

        ''' <summary>
        ''' Edits a table of the active project (Create makes a new one): the column showing
        ''' FieldName, or a new column at ColumnPosition (at the end when left out), gets
        ''' NewFieldName, Title and Width.
        ''' </summary>
        Public Function TableEditEx(Name As String, TaskTable As Boolean, Optional Create As Object = Nothing, Optional OverwriteExisting As Object = Nothing,
                                    Optional NewName As Object = Nothing, Optional FieldName As Object = Nothing, Optional NewFieldName As Object = Nothing,
                                    Optional Title As Object = Nothing, Optional Width As Object = Nothing, Optional Align As Object = Nothing,
                                    Optional ShowInMenu As Object = Nothing, Optional LockFirstColumn As Object = Nothing, Optional DateFormat As Object = Nothing,
                                    Optional RowHeight As Object = Nothing, Optional ColumnPosition As Object = Nothing, Optional AlignTitle As Object = Nothing,
                                    Optional HeaderAutoRowHeightAdjustment As Object = Nothing, Optional HeaderTextWrap As Object = Nothing,
                                    Optional WrapText As Object = Nothing, Optional ShowAddNewColumn As Object = Nothing) As Boolean Implements _MSProject.TableEditEx
            ' Only Create, FieldName, NewFieldName, Title, Width and ColumnPosition are read.
            ' TaskTable, NewName, Align and the rest are ignored, whereas Project applies them.
            If Given(Create) AndAlso CBool(Create) Then _active.Tables(Name) = New List(Of Column)
            Dim columns = _active.Tables(Name)
            If Given(NewFieldName) Then
                Dim column = If(Given(FieldName), columns.Find(Function(c) String.Equals(c.Field, CStr(FieldName), StringComparison.OrdinalIgnoreCase)), Nothing)
                If column Is Nothing Then
                    column = New Column()
                    columns.Insert(If(Given(ColumnPosition), Math.Min(CInt(ColumnPosition), columns.Count), columns.Count), column)
                End If
                column.Field = CStr(NewFieldName)
                column.Title = If(Given(Title), CStr(Title), column.Field)
                If Given(Width) Then column.Width = CInt(Width)
            End If
            Return True
        End Function

        ''' <summary>Sets a column of the current table (1-based) as wide as its title and its widest value.</summary>
        Public Function ColumnBestFit(Optional Column As Object = Nothing) As Boolean Implements _MSProject.ColumnBestFit
            Dim target = _active.Tables(_active.CurrentTable)(If(Given(Column), CInt(Column), 1) - 1)
            Dim width = target.Title.Length
            For Each task In _active.TaskList
                Try
                    width = Math.Max(width, CStr(CallByName(task, target.Field.Replace(" ", ""), CallType.Get)).Length)
                Catch ex As MissingMemberException
                    ' Columns such as Indicators show no text.
                End Try
            Next
            target.Width = width
            Return True
        End Function

        Public Function SetSplitBar(Optional ShowColumns As Object = Nothing) As Boolean Implements _MSProject.SetSplitBar
            ' Does nothing, whereas Project moves the split bar of the Gantt view.
            Return True
        End Function

        Public Function TimelineViewToggle() As Boolean
            ' Does nothing, whereas Project shows or hides the Timeline.
            Return True
        End Function

        Public Function TimelineShowHide(Item As PjTimelineShowHide, Optional Show As Object = Nothing) As Boolean
            ' Does nothing, whereas Project shows or hides the given Timeline item.
            Return True
        End Function

        ''' <summary>
        ''' Does nothing, whereas Project minimizes its window.
        ''' </summary>
        Public Function AppMinimize() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Does nothing, whereas Project restores its window.
        ''' </summary>
        Public Function AppRestore() As Boolean
            Return True
        End Function

        '---------------------------------------------------------------- undo (the stand-in keeps no undo history) and server

        Public Sub OpenUndoTransaction(Label As String, Optional GUID As Object = Nothing)
        End Sub

        Public Sub CloseUndoTransaction()
        End Sub

        Public Function UndoClear() As Boolean
            Return True
        End Function

        ''' <summary>Publishes a server project; a local project can't be published.</summary>
        Public Function Publish() As Boolean
            ' Nothing is sent to any server; the call only checks that the project has a server
            ' URL, whereas Project publishes the project.
            If _active.ServerURL Is Nothing Then Throw New InvalidOperationException("The project is not saved on a server, so it cannot be published.")
            Return True
        End Function

    End Class

    ''' <summary>The open projects, 1-based.</summary>
    Public Class Projects
        Implements IEnumerable

        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Project
            Get
                Return _app.OpenProjects(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _app.OpenProjects.Count
            End Get
        End Property

        ''' <summary>A new blank project, which becomes the active one.</summary>
        Public Function Add() As Project
            Return _app.NewProject()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _app.OpenProjects.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The accounts Project can open projects from: the local computer, and the Project Online site
    ''' that the environment variable GARBEBEX_PROJECT_SERVER names (its URL), when it is set.
    ''' </summary>
    Public Class Profiles
        Public ReadOnly Property Count As Integer
            Get
                Return If(ServerUrl Is Nothing, 1, 2)
            End Get
        End Property

        Friend ReadOnly Property ServerUrl As String
            Get
                Dim url = Environment.GetEnvironmentVariable("GARBEBEX_PROJECT_SERVER")
                Return If(String.IsNullOrEmpty(url), Nothing, url)
            End Get
        End Property
    End Class

    Public Class Cell
        Friend Sub New(task As Task)
            Me.Task = task
        End Sub

        Public ReadOnly Property Task As Task
    End Class

End Namespace
