' Stand-in for Microsoft Project's object model (Microsoft.Office.Interop.MSProject): tasks, resources and
' assignments with their fields. Work and durations are minutes (a day is 480). Setting a date, duration,
' work or percent complete changes just that and what follows from it directly (the finish from start and
' duration, remaining work = work - actual work); summary tasks roll up their subtasks. There is no
' scheduling engine: links don't move tasks.
Namespace Global.Microsoft.Office.Interop.MSProject

    Public Class Task
        Friend ReadOnly Owner As Project
        Friend Collapsed As Boolean
        Private _uid As Integer
        Private _guid As String = System.Guid.NewGuid().ToString().ToUpperInvariant()
        Private _level As Short = 1
        Private _start As Date
        Private _finish As Date
        Private _duration As Double = 480
        Private _work As Double
        Private _actual As Double
        Private _percent As Integer
        Private _fixedCost As Double
        ''' <summary>Predecessor links as "uniqueID[type and lag]", comma separated.</summary>
        Private _links As String = ""

        Friend Sub New(owner As Project, Optional uid As Integer = -1)
            Me.Owner = owner
            If uid < 0 Then
                uid = owner.NextUid
                owner.NextUid += 1
            End If
            _uid = uid
            If uid = 0 Then _level = 0
            _start = CDate(owner.ProjectStart)
            _finish = WorkTime.Add(_start, _duration)
            For Each field In owner.CustomFields.Values.Where(Function(f) f.DefaultValue <> "" AndAlso f.Id < FieldIds.ResourceBase)
                SetField(CType(field.Id, PjField), field.DefaultValue)
            Next
        End Sub

        Public Property Name As String = ""
        Public Property Notes As String = ""
        Public Property Active As Boolean = True
        Public Property Manual As Boolean
        Public Property IsPublished As Boolean = True
        Public Property ConstraintType As PjConstraint = PjConstraint.pjASAP
        Public Property Priority As Integer = 500
        Public Property LevelingDelay As Double
        Public Property HyperlinkHREF As String = ""
        Public Property StatusManagerName As String = ""
        Public Property Text1 As String = ""
        Public Property Text2 As String = ""
        Public Property Text3 As String = ""
        Public Property Text10 As String = ""
        Public Property Text11 As String = ""
        Public Property Text12 As String = ""
        Public Property Text13 As String = ""
        Public Property Text14 As String = ""
        Public Property Text15 As String = ""
        Public Property Text16 As String = ""
        Public Property Text27 As String = ""
        Public Property Text28 As String = ""
        Public Property Text30 As String = ""
        Public Property Number1 As Double
        Public Property Number2 As Double
        Public Property Number3 As Double
        Public Property Number10 As Double
        Public Property Flag1 As Boolean
        Public Property Flag2 As Boolean
        Public Property Flag10 As Boolean
        Public Property Flag11 As Boolean
        Public Property Flag12 As Boolean
        Public Property Flag20 As Boolean

        ''' <summary>The position in the task list (the project summary task is 0).</summary>
        Public ReadOnly Property ID As Integer
            Get
                Return Owner.TaskList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property UniqueID As Integer
            Get
                Return _uid
            End Get
        End Property

        Public ReadOnly Property GUID As String
            Get
                Return _guid
            End Get
        End Property

        Public ReadOnly Property Assignments As Assignments
            Get
                Return New Assignments(Owner, Me, Nothing)
            End Get
        End Property

        '---------------------------------------------------------------- outline

        ''' <summary>The outline level, at most one deeper than the task above.</summary>
        Public Property OutlineLevel As Short
            Get
                Return _level
            End Get
            Set(value As Short)
                Dim index = Owner.TaskList.IndexOf(Me)
                Dim deepest = If(index > 0, Owner.TaskList(index - 1).OutlineLevel + 1, 1)
                _level = CShort(Math.Max(1, Math.Min(value, deepest)))
            End Set
        End Property

        ''' <summary>The direct subtasks: the tasks below at the next level, up to the next task at this level or above.</summary>
        Friend Function Children() As List(Of Task)
            Dim list As New List(Of Task)
            Dim tasks = Owner.TaskList
            For i = tasks.IndexOf(Me) + 1 To tasks.Count - 1
                If tasks(i)._level <= _level Then Exit For
                If tasks(i)._level = _level + 1 Then list.Add(tasks(i))
            Next
            Return list
        End Function

        Public ReadOnly Property Summary As Boolean
            Get
                Return Children().Count > 0
            End Get
        End Property

        Public ReadOnly Property OutlineNumber As String
            Get
                Dim counters As New List(Of Integer)
                For Each task In Owner.TaskList
                    Do While counters.Count > task._level : counters.RemoveAt(counters.Count - 1) : Loop
                    Do While counters.Count < task._level : counters.Add(0) : Loop
                    counters(task._level - 1) += 1
                    If task Is Me Then Return String.Join(".", counters)
                Next
                Return "0"
            End Get
        End Property

        Public Sub OutlineHideSubTasks()
            Collapsed = True
        End Sub

        Public Sub OutlineShowAllTasks()
            Collapsed = False
            For Each child In Children()
                child.OutlineShowAllTasks()
            Next
        End Sub

        ''' <summary>Deletes the task with its subtasks, assignments and links.</summary>
        Public Sub Delete()
            For Each child In Children()
                child.Delete()
            Next
            Owner.AssignmentList.RemoveAll(Function(a) a.TaskUid = _uid)
            Owner.TaskList.Remove(Me)
            Owner.App.Selection.Remove(Me)
            Successors = ""
        End Sub

        '---------------------------------------------------------------- dates and durations

        Public Property Start As Object
            Get
                If Summary Then Return Children().Min(Function(c) CDate(c.Start))
                Return _start
            End Get
            Set(value As Object)
                _start = CDate(value)
                _finish = WorkTime.Add(_start, _duration)
            End Set
        End Property

        Public Property Finish As Object
            Get
                If Summary Then Return Children().Max(Function(c) CDate(c.Finish))
                Return _finish
            End Get
            Set(value As Object)
                _finish = CDate(value)
                If _finish < _start Then _start = _finish
                _duration = WorkTime.Between(_start, _finish)
            End Set
        End Property

        Public Property Duration As Object
            Get
                If Summary Then Return WorkTime.Between(CDate(Start), CDate(Finish))
                Return _duration
            End Get
            Set(value As Object)
                _duration = WorkTime.Minutes(value)
                _finish = WorkTime.Add(_start, _duration)
            End Set
        End Property

        '---------------------------------------------------------------- work, progress and cost

        ''' <summary>The assignments of work resources, which hold the task's work when there are any.</summary>
        Friend Function WorkParts() As List(Of Assignment)
            Return Owner.AssignmentList.Where(Function(a) a.TaskUid = _uid AndAlso a.IsWork).ToList()
        End Function

        ''' <summary>
        ''' Sets total over the parts, each in proportion to what held gives it now (equal shares when all hold 0).
        ''' </summary>
        Private Shared Sub Spread(parts As List(Of Assignment), total As Double, held As Func(Of Assignment, Double), apply As Action(Of Assignment, Double))
            Dim sum = parts.Sum(held)
            Dim share = parts.Select(Function(a) If(sum > 0, held(a) / sum, 1 / parts.Count)).ToList()
            For i = 0 To parts.Count - 1
                apply(parts(i), total * share(i))
            Next
        End Sub

        Public Property Work As Object
            Get
                If Summary Then Return Children().Sum(Function(c) CDbl(c.Work))
                Dim parts = WorkParts()
                Return If(parts.Count > 0, parts.Sum(Function(a) a.W), _work)
            End Get
            Set(value As Object)
                Dim total = WorkTime.Minutes(value), parts = WorkParts()
                If parts.Count = 0 Then _work = Math.Max(total, _actual) : Return
                Spread(parts, total, Function(a) a.W, Sub(a, v) a.Work = v)
            End Set
        End Property

        Public Property ActualWork As Object
            Get
                If Summary Then Return Children().Sum(Function(c) CDbl(c.ActualWork))
                Dim parts = WorkParts()
                Return If(parts.Count > 0, parts.Sum(Function(a) a.A), _actual)
            End Get
            Set(value As Object)
                Dim total = WorkTime.Minutes(value), parts = WorkParts()
                If parts.Count = 0 Then _actual = total : _work = Math.Max(_work, total) : Return
                Spread(parts, total, Function(a) a.W, Sub(a, v) a.ActualWork = v)
            End Set
        End Property

        Public Property RemainingWork As Object
            Get
                Return CDbl(Work) - CDbl(ActualWork)
            End Get
            Set(value As Object)
                Dim total = WorkTime.Minutes(value), parts = WorkParts()
                If parts.Count = 0 Then _work = _actual + total : Return
                Spread(parts, total, Function(a) a.W - a.A, Sub(a, v) a.RemainingWork = v)
            End Set
        End Property

        ''' <summary>
        ''' With work, the share of it that is actual work (setting it sets the actual work); a
        ''' summary task gives the duration-weighted percent of its subtasks.
        ''' </summary>
        Public Property PercentComplete As Object
            Get
                If Summary Then
                    Dim kids = Children(), total = kids.Sum(Function(c) CDbl(c.Duration))
                    If total = 0 Then Return CInt(kids.Average(Function(c) CInt(c.PercentComplete)))
                    Return CInt(Math.Round(kids.Sum(Function(c) CDbl(c.Duration) * CInt(c.PercentComplete)) / total))
                End If
                Dim work = CDbl(Me.Work)
                ' Percent complete here is actual work over work, unlike Microsoft Project, where
                ' it is actual duration over duration; there, progress measured by work is
                ' PercentWorkComplete. For example, 240 actual minutes of 960 minutes of work
                ' gives 25 here, whatever the task's duration.
                Return If(work > 0, CInt(Math.Round(100 * CDbl(ActualWork) / work)), _percent)
            End Get
            Set(value As Object)
                _percent = CInt(value)
                ActualWork = CDbl(Work) * _percent / 100
            End Set
        End Property

        ''' <summary>The fixed cost plus the cost of the assignments (a summary task adds up its subtasks).</summary>
        Public Property Cost As Object
            Get
                If Summary Then Return Children().Sum(Function(c) CDbl(c.Cost))
                Return _fixedCost + Owner.AssignmentList.Where(Function(a) a.TaskUid = _uid).Sum(Function(a) a.Cost)
            End Get
            Set(value As Object)
                _fixedCost = Num(value) - (CDbl(Cost) - _fixedCost)
            End Set
        End Property

        '---------------------------------------------------------------- resources and links

        Friend Function Assign(resource As Resource, units As Double) As Assignment
            Dim assignment As New Assignment(Owner) With {.TaskUid = _uid, .ResourceUid = resource.UniqueID, .Units = units}
            ' The first work resource takes over the work the task held on its own.
            If assignment.IsWork AndAlso WorkParts().Count = 0 Then
                assignment.W = _work
                assignment.A = _actual
            End If
            Owner.AssignmentList.Add(assignment)
            Return assignment
        End Function

        ''' <summary>"Name" for 100 % of a work resource, "Name[50%]" for other units, "Name[5]" for a material's quantity.</summary>
        Public Property ResourceNames As String
            Get
                Return String.Join(",", Owner.AssignmentList.Where(Function(a) a.TaskUid = _uid).Select(
                    Function(a) a.ResourceName & If(Not a.IsWork, "[" & CDbl(a.Units) & "]", If(CDbl(a.Units) = 1, "", "[" & CDbl(a.Units) * 100 & "%]"))))
            End Get
            Set(value As String)
                ' Commas inside brackets belong to the units ("[$1,200]"). Resources not in the
                ' project are added, and assignments to resources no longer named are removed.
                Dim kept As New List(Of Integer)
                For Each part In Regex.Split(If(value, ""), ",(?![^\[]*\])").Select(Function(p) p.Trim()).Where(Function(p) p <> "")
                    Dim m = Regex.Match(part, "^(.*?)\s*(\[(.*)\])?$")
                    Dim name = m.Groups(1).Value
                    Dim resource = Owner.ResourceList.Find(Function(r) r.Name = name)
                    If resource Is Nothing Then resource = Owner.Resources.Add(name)
                    Dim units = If(m.Groups(3).Success, Num(m.Groups(3).Value) / If(m.Groups(3).Value.Contains("%"), 100, 1), 1)
                    Dim assignment = Owner.AssignmentList.Find(Function(a) a.TaskUid = _uid AndAlso a.ResourceUid = resource.UniqueID)
                    If assignment Is Nothing Then assignment = Assign(resource, units) Else assignment.Units = units
                    kept.Add(resource.UniqueID)
                Next
                Owner.AssignmentList.RemoveAll(Function(a) a.TaskUid = _uid AndAlso Not kept.Contains(a.ResourceUid))
            End Set
        End Property

        ''' <summary>Links as "uniqueID → text after the number" pairs, e.g. "3FS+2d" gives (3, "FS+2d").</summary>
        Private Shared Function ParseLinks(text As String) As List(Of KeyValuePair(Of Integer, String))
            Return Regex.Matches(If(text, ""), "(\d+)([^,]*)").Cast(Of Match)().Select(
                Function(m) New KeyValuePair(Of Integer, String)(CInt(m.Groups(1).Value), m.Groups(2).Value.Trim())).ToList()
        End Function

        ''' <summary>The predecessors' IDs, comma separated, with their link type and lag ("3,5SS+1d").</summary>
        Public Property Predecessors As String
            Get
                Return String.Join(",", ParseLinks(_links).Select(Function(l) Owner.TaskByUid(l.Key).ID & l.Value))
            End Get
            Set(value As String)
                _links = String.Join(",", ParseLinks(value).Select(Function(l) Owner.Tasks(l.Key).UniqueID & l.Value))
            End Set
        End Property

        Public Property Successors As String
            Get
                Return String.Join(",", Owner.TaskList.SelectMany(
                    Function(t) ParseLinks(t._links).Where(Function(l) l.Key = _uid).Select(Function(l) t.ID & l.Value)))
            End Get
            Set(value As String)
                Dim wanted = ParseLinks(value).Select(Function(l) New KeyValuePair(Of Task, String)(Owner.Tasks(l.Key), l.Value)).ToList()
                For Each task In Owner.TaskList
                    Dim links = ParseLinks(task._links).Where(Function(l) l.Key <> _uid).Select(Function(l) l.Key & l.Value).ToList()
                    links.AddRange(wanted.Where(Function(w) w.Key Is task).Select(Function(w) _uid & w.Value))
                    task._links = String.Join(",", links)
                Next
            End Set
        End Property

        '---------------------------------------------------------------- fields by id

        ''' <summary>A custom field's value as text (flags as "Yes"/"No").</summary>
        Public Function GetField(FieldID As PjField) As String
            Dim value = CallByName(Me, FieldIds.NameOfId(FieldID), CallType.Get)
            If TypeOf value Is Boolean Then Return If(CBool(value), "Yes", "No")
            Return CStr(value)
        End Function

        Public Sub SetField(FieldID As PjField, Value As String)
            Dim name = FieldIds.NameOfId(FieldID)
            If name.StartsWith("Flag") Then
                CallByName(Me, name, CallType.Let, {"yes", "true", "1"}.Contains(Trim(Value).ToLowerInvariant()))
            ElseIf name.StartsWith("Number") Then
                CallByName(Me, name, CallType.Let, If(Trim(Value) = "", 0, CDbl(Value)))
            Else
                CallByName(Me, name, CallType.Let, Value)
            End If
        End Sub
    End Class

    Public Class Resource
        Friend ReadOnly Owner As Project
        Private _uid As Integer

        Friend Sub New(owner As Project)
            Me.Owner = owner
            _uid = owner.NextUid
            owner.NextUid += 1
        End Sub

        Public Property Name As String = ""
        Public Property Initials As String = ""
        Public Property Group As String = ""
        Public Property EMailAddress As String = ""
        Public Property HyperlinkAddress As String = ""
        Public Property Type As PjResourceTypes = PjResourceTypes.pjResourceTypeWork
        Public Property MaxUnits As Object = 1.0
        Public Property StandardRate As Object = 0.0
        Public Property OvertimeRate As Object = 0.0
        Public Property Text1 As String = ""
        Public Property Text2 As String = ""
        Public Property Text3 As String = ""
        Public Property Text4 As String = ""
        Public Property Text5 As String = ""
        Public Property Text6 As String = ""
        Public Property Text7 As String = ""
        Public Property Text8 As String = ""
        Public Property Text9 As String = ""
        Public Property Text10 As String = ""
        Public Property Text11 As String = ""
        Public Property Text12 As String = ""
        Public Property Text13 As String = ""
        Public Property Text14 As String = ""
        Public Property Text15 As String = ""
        Public Property Text16 As String = ""
        Public Property Text17 As String = ""
        Public Property Text18 As String = ""
        Public Property Text19 As String = ""
        Public Property Text20 As String = ""
        Public Property Text21 As String = ""
        Public Property Text22 As String = ""
        Public Property Text23 As String = ""
        Public Property Text24 As String = ""
        Public Property Text25 As String = ""
        Public Property Text26 As String = ""
        Public Property Text27 As String = ""
        Public Property Text28 As String = ""
        Public Property Text29 As String = ""
        Public Property Text30 As String = ""
        Public Property Number1 As Double
        Public Property Flag1 As Boolean
        Public Property Flag2 As Boolean

        Public ReadOnly Property ID As Integer
            Get
                Return Owner.ResourceList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property UniqueID As Integer
            Get
                Return _uid
            End Get
        End Property

        Public ReadOnly Property Assignments As Assignments
            Get
                Return New Assignments(Owner, Nothing, Me)
            End Get
        End Property

        Public ReadOnly Property RemainingWork As Object
            Get
                Return Owner.AssignmentList.Where(Function(a) a.ResourceUid = _uid).Sum(Function(a) a.W - a.A)
            End Get
        End Property

        ''' <summary>Deletes the resource with its assignments.</summary>
        Public Sub Delete()
            Owner.AssignmentList.RemoveAll(Function(a) a.ResourceUid = _uid)
            Owner.ResourceList.Remove(Me)
        End Sub
    End Class

    ''' <summary>A resource on a task. Work = actual work + remaining work, in minutes.</summary>
    Public Class Assignment
        Friend ReadOnly Owner As Project
        Friend TaskUid As Integer
        Friend ResourceUid As Integer
        Friend W As Double
        Friend A As Double

        Friend Sub New(owner As Project)
            Me.Owner = owner
        End Sub

        ''' <summary>Units: 1 is 100 % of a work resource; for a material it is the quantity.</summary>
        Public Property Units As Object = 1.0

        Public ReadOnly Property Task As Task
            Get
                Return Owner.TaskByUid(TaskUid)
            End Get
        End Property

        Public ReadOnly Property Resource As Resource
            Get
                Return Owner.ResourceByUid(ResourceUid)
            End Get
        End Property

        Public ReadOnly Property ResourceID As Integer
            Get
                Return Resource.ID
            End Get
        End Property

        Public ReadOnly Property ResourceName As String
            Get
                Return Resource.Name
            End Get
        End Property

        Public ReadOnly Property ResourceType As PjResourceTypes
            Get
                Return Resource.Type
            End Get
        End Property

        Friend ReadOnly Property IsWork As Boolean
            Get
                Return Resource.Type = PjResourceTypes.pjResourceTypeWork
            End Get
        End Property

        ''' <summary>Work hours times the standard rate for a work resource, units times the rate for a material.</summary>
        Friend ReadOnly Property Cost As Double
            Get
                ' Only the standard rate counts here. Microsoft Project also adds overtime work at
                ' the overtime rate and the cost per use, so costs there can be higher than this
                ' stub reports.
                Return If(IsWork, W / 60, CDbl(Units)) * Num(Resource.StandardRate)
            End Get
        End Property

        Public ReadOnly Property Start As Object
            Get
                Return Task.Start
            End Get
        End Property

        Public ReadOnly Property Finish As Object
            Get
                Return Task.Finish
            End Get
        End Property

        Public Property Work As Object
            Get
                Return W
            End Get
            Set(value As Object)
                W = Math.Max(WorkTime.Minutes(value), A)
            End Set
        End Property

        Public Property ActualWork As Object
            Get
                Return A
            End Get
            Set(value As Object)
                A = WorkTime.Minutes(value)
                W = Math.Max(W, A)
            End Set
        End Property

        Public Property RemainingWork As Object
            Get
                Return W - A
            End Get
            Set(value As Object)
                W = A + WorkTime.Minutes(value)
            End Set
        End Property

        Public Sub Delete()
            ' When the last work resource goes, the task keeps the work its assignments held.
            Dim task = Me.Task, work = task.Work, actual = task.ActualWork
            Owner.AssignmentList.Remove(Me)
            If IsWork AndAlso task.WorkParts().Count = 0 Then
                task.ActualWork = actual
                task.Work = work
            End If
        End Sub

        ''' <summary>
        ''' The assignment's work (or actual work) by week from the week holding StartDate to
        ''' EndDate. Work is spread evenly over the working time from start to finish; actual work
        ''' fills that time from the start.
        ''' </summary>
        Public Function TimeScaleData(StartDate As Object, EndDate As Object,
                                      Optional Type As PjAssignmentTimescaledData = PjAssignmentTimescaledData.pjAssignmentTimescaledWork,
                                      Optional TimeScaleUnit As PjTimescaleUnit = PjTimescaleUnit.pjTimescaleWeeks,
                                      Optional Count As Integer = 1) As TimeScaleValues
            Dim s = CDate(Start), f = CDate(Finish)
            ' Only actual work gets its own figures. Any other Type, such as cost or remaining
            ' work, gives the assignment's work, while Microsoft Project returns the figures of
            ' the requested type.
            Dim amount = If(Type = PjAssignmentTimescaledData.pjAssignmentTimescaledActualWork, A, W)
            Dim fillEnd = If(W > 0, WorkTime.Add(s, WorkTime.Between(s, f) * amount / W), s)
            Dim span = WorkTime.Between(s, fillEnd)
            Dim values As New List(Of TimeScaleValue)
            Dim from = CDate(StartDate).Date
            ' Periods start on the Sunday on or before StartDate. Microsoft Project starts weeks
            ' on the project's chosen week-start day.
            from = from.AddDays(-CInt(from.DayOfWeek))
            Do While from < CDate(EndDate)
                ' TimeScaleUnit is ignored, so every period is Count weeks long. Microsoft Project
                ' sizes the periods by that unit, for example days or months.
                Dim [to] = from.AddDays(7 * Count)
                Dim share = If(span > 0, WorkTime.Between(If(from > s, from, s), If([to] < fillEnd, [to], fillEnd)) / span, If(s >= from AndAlso s < [to], 1, 0))
                ' A period with no work gets the value 0 here. Microsoft Project gives an empty
                ' value for such periods.
                values.Add(New TimeScaleValue(from, amount * share))
                from = [to]
            Loop
            Return New TimeScaleValues(values)
        End Function
    End Class

    Public Class TimeScaleValues
        Implements IEnumerable

        Private ReadOnly _values As List(Of TimeScaleValue)

        Friend Sub New(values As List(Of TimeScaleValue))
            _values = values
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function
    End Class

    Public Class TimeScaleValue
        Friend Sub New(startDate As Date, value As Double)
            Me.StartDate = startDate
            Me.Value = value
        End Sub

        Public ReadOnly Property StartDate As Object
        Public ReadOnly Property Value As Object
    End Class

End Namespace
