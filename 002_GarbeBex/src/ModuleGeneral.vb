' Drives the add-in's commands against the open schedule through the Project interop API, and
' manages component templates that are built as temporary projects. The schedule commands
' (archive, check, levelling, status and procurement updates, resource and manager changes) start
' with InitializeProject. That call binds the shared Add_dev_item.msProjectApp and
' Add_dev_item.MyProject and ensures a Material_Procurement material resource exists; each command
' then rebinds MyProject to whichever project is active. Template work runs in order:
' CreateTemplate or EditTemplate opens a new project, collects component values into
' Globals.ThisAddIn.CustomSolutionValues through dialog forms and records itself in LastMethod;
' SaveTemplate later reads that project and those values back and passes them to
' CustomSolutionsManager. LevelMe copies tasks and resources into lists for ACS, calls
' OptimizeSchedule and writes the returned ACStasks back as start dates or levelling delays.
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net.Security
Imports System.Reflection.Emit
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports System.Xml.Linq
Imports System.Xml

Module ModuleGeneral
    ''' <summary>
    ''' Name of the template workflow left open by CreateTemplate or EditTemplate, or empty when
    ''' none is pending. While it is set, the next CreateTemplate or EditTemplate asks for
    ''' confirmation and closes the active project without saving. SaveTemplate clears it once work
    ''' types pass, or when the summary-task name does not match.
    ''' </summary>
    Dim LastMethod As String

    ''' <summary>
    ''' Binds Add_dev_item.msProjectApp once from the add-in host, then points MyProject at the
    ''' active project, or at the last entry of Projects when none is active. It then makes sure the
    ''' bound project has a Material_Procurement material resource at a standard rate of 1, so later
    ''' code that assigns or costs that resource finds it. Errors are caught and shown only in debug
    ''' mode, and ManageCustomSolutionsFile still runs after them.
    ''' </summary>
    Public Sub InitializeProject()
        Try
            If Add_dev_item.msProjectApp Is Nothing Then
                Add_dev_item.msProjectApp = Globals.ThisAddIn.Application
            End If
            If Add_dev_item.msProjectApp IsNot Nothing Then
                If Add_dev_item.msProjectApp.ActiveProject Is Nothing Then
                    MessageBox.Show("No project is currently active. Setting it!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If Add_dev_item.msProjectApp.Projects.Count > 0 Then
                        ' Projects is 1-based, so Item(Count) is the last project in the
                        ' collection; with three open it picks Item(3), which then becomes
                        ' MyProject and is activated.
                        Add_dev_item.MyProject = Add_dev_item.msProjectApp.Projects.Item(Add_dev_item.msProjectApp.Projects.Count)
                        Add_dev_item.MyProject.Activate()
                    Else
                        MessageBox.Show("No projects are currently open.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
                    Add_dev_item.MyProject.Activate()
                End If
            Else
                MessageBox.Show("Microsoft Project application is not available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Dim MatProcResource As Microsoft.Office.Interop.MSProject.Resource = Nothing
            ' With no project open, MyProject is still Nothing here, so reading Resources throws
            ' and the Catch below handles it.
            For Each R As Microsoft.Office.Interop.MSProject.Resource In Add_dev_item.MyProject.Resources
                If R.Name = "Material_Procurement" Then
                    MatProcResource = R
                    Exit For
                End If
            Next

            If MatProcResource Is Nothing Then
                MatProcResource = Add_dev_item.MyProject.Resources.Add("Material_Procurement")
                ' A material resource's cost is its units times its standard rate, so a rate of 1
                ' makes the units placed on Material_Procurement equal its cost. EditTemplate
                ' relies on this when it sums those units as the component cost.
                MatProcResource.StandardRate = 1
                MatProcResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
            End If

            ' Exit Sub inside the Try skips the ManageCustomSolutionsFile call after End Try. The
            ' template file is therefore managed only when the WorkType enterprise field resolves,
            ' or when an exception was caught above.
            If Not EnterpriseFieldsExist() Then
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Enterprise fields do not exist in this project.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Exit Sub
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred initializing the app: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
        TemplateFileManager.ManageCustomSolutionsFile()
    End Sub

    ''' <summary>
    ''' Resolves the task field named WorkType to its field constant and returns True only when that
    ''' constant is Enterprise Text1. Any other constant returns False. A name the application
    ''' cannot resolve throws, which is logged in debug mode and also gives False. InitializeProject
    ''' and RenameCustomFields both branch on this result.
    ''' </summary>
    Private Function EnterpriseFieldsExist() As Boolean
        Try
            Dim taskField As Microsoft.Office.Interop.MSProject.PjField
            taskField = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("WorkType", Microsoft.Office.Interop.MSProject.PjFieldType.pjTask)
            If taskField = Microsoft.Office.Interop.MSProject.PjField.pjTaskEnterpriseText1 Then
                Return True
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                Add_dev_item.AppendLog("We checked for Worktype and got this : " & ex.Message)
            End If
            ' Field does not exist
            Err.Clear()
            Return False
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Prepares the active schedule for archiving by unpublishing or deactivating tasks according
    ''' to their progress, then marks the project as archived when it is held on a server.
    ''' ArchiveCount counts every task changed across both passes and decides which closing message
    ''' is shown.
    ''' </summary>
    Public Sub Archive()
        Dim t As Microsoft.Office.Interop.MSProject.Task
        Dim ArchiveCount As Integer = 0
        Dim Result As Long
        Try


            InitializeProject()
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
            ArchiveCount = 0
            Add_dev_item.MyProject.Application.OutlineShowAllTasks()
            For Each t In Add_dev_item.MyProject.Tasks
                ' Blank rows in a Project task collection come back as Nothing, so they are
                ' skipped before any property is read.
                If t IsNot Nothing Then
                    If t.Active Then
                        ' Non-summary branch: a finished task is only unpublished, an unstarted
                        ' one is made inactive, and a partly done one has its remaining work saved
                        ' and cleared before it is unpublished. Summary tasks are left for the
                        ' second pass.
                        If t.PercentComplete = 100 Then
                            If t.Summary = False Then
                                t.IsPublished = False
                                ArchiveCount = ArchiveCount + 1
                            End If
                        Else
                            If t.PercentComplete = 0 Then
                                If t.Summary = False Then
                                    t.Active = False
                                    ArchiveCount = ArchiveCount + 1
                                End If
                            Else
                                ' Reached only when PercentComplete is neither 0 nor 100, so this
                                ' test holds for every value from 1 to 99.
                                If t.PercentComplete < 100 Then
                                    If t.Summary = False Then
                                        ' RemainingWork is in minutes, so dividing by 60 stores
                                        ' hours: 450 minutes left becomes 7.5 in Number10, the
                                        ' column the final message points the user to. The value
                                        ' must be saved before RemainingWork is zeroed on the next
                                        ' line.
                                        t.Number10 = t.RemainingWork / 60
                                        t.RemainingWork = 0
                                        t.IsPublished = False
                                        ArchiveCount = ArchiveCount + 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' A second pass deactivates active summary tasks that have not started. Running it
            ' after the first pass means their subtasks were already handled there.
            For Each t In Add_dev_item.MyProject.Tasks
                If t IsNot Nothing Then
                    If t.Active Then
                        If t.PercentComplete = 0 Then
                            If t.Summary = True Then
                                t.Active = False
                                ArchiveCount = ArchiveCount + 1
                            End If
                        End If
                    End If
                End If
            Next

            ' Both ArchiveStatus and Archive_Status are tried, each in its own Try. Whichever
            ' project-level field exists on the summary task gets "Archive", and a missing one
            ' fails only its own attempt, which is reported in debug mode.
            If Not Add_dev_item.MyProject.ServerURL Is Nothing Then

                'Writing Custum Column works only when project is checkout to PWA.
                Try
                    ' FieldNameToFieldConstant turns the field's display name into the constant
                    ' that SetField needs; Result holds it as a Long.
                    Result = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("ArchiveStatus", Microsoft.Office.Interop.MSProject.PjFieldType.pjProject)
                    Add_dev_item.MyProject.ProjectSummaryTask.SetField(Result, "Archive")
                Catch ex As Exception
                    If Globals.ThisAddIn.Gdebug = True Then
                        MessageBox.Show("Field 'ArchiveStatus' does not exist: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Try

                Try
                    Result = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("Archive_Status", Microsoft.Office.Interop.MSProject.PjFieldType.pjProject)
                    Add_dev_item.MyProject.ProjectSummaryTask.SetField(Result, "Archive")
                Catch ex As Exception
                    If Globals.ThisAddIn.Gdebug = True Then
                        MessageBox.Show("Field 'Archive_Status' does not exist: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Try
            End If
            If ArchiveCount > 0 Then
                MessageBox.Show("Task Publishing parameters have changed! [" & ArchiveCount & "]" & vbCr & "Please Publish the schedule. Previous remaining work is in the Number10 column!")
            Else
                MessageBox.Show("No tasks needed to be changed!")
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred in archiive: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Clears resource assignments from summary tasks, then runs Project's built-in levelling
    ''' through LevelProject followed by the ACS levelling through LevelMe. Because of that order,
    ''' LevelMe starts from dates Project has already levelled.
    ''' </summary>
    Public Sub CheckSchedule()
        Dim t As Microsoft.Office.Interop.MSProject.Task
        Dim a As Microsoft.Office.Interop.MSProject.Assignment

        Try

            InitializeProject()

            ' After InitializeProject, MyProject can differ from the active project when it was
            ' bound earlier. The names are compared so the user is told before MyProject is
            ' rebound to the active one.
            If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
                MsgBox("We have switched to this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
            For Each t In Add_dev_item.MyProject.Tasks
                If t.Summary Then
                    If t.Assignments.Count <> 0 Then
                        ' Deletes from the last index down to 1 because each Delete removes an
                        ' item and renumbers the ones after it; counting upward would skip every
                        ' other assignment.
                        For i As Integer = t.Assignments.Count To 1 Step -1
                            t.Assignments.Item(i).Delete()
                        Next
                    End If
                End If
            Next
            LevelProject()
            LevelMe()
            MessageBox.Show("The schedule has been checked. Resource assignments have been leveled via our best effort." & vbCr & "Please review!")
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds an ACSResource for each work resource and an ACSTask for each active, unfinished,
    ''' non-summary task that still has work, then runs ACS.OptimizeSchedule. Each returned task is
    ''' written back in one of two ways: unstarted tasks with a lag get a levelling delay, and the
    ''' others get a start date shifted by their day offset and applied through UpdateProject.
    ''' </summary>
    Public Sub LevelMe()
        Dim Optimizer As ACS
        Dim pjTask As Microsoft.Office.Interop.MSProject.Task
        Dim CurAssignment As Microsoft.Office.Interop.MSProject.Assignment
        Dim R As Microsoft.Office.Interop.MSProject.Resource
        Dim ACSList As New List(Of ACSTask)
        Dim ACSTsk As ACSTask
        Dim ACSRes As ACSResource
        Dim ACSlist2 As New List(Of ACSResource)
        InitializeProject()
        Dim TodayDate As DateTime = DateAndTime.Now
        Dim NewFinishDate As DateTime
        Dim NewStartDate As DateTime
        Dim MyStartDate As DateTime
        'We dont start a project on sat or sun so here we code to correct that. we cant use Day-of-week first method as that depends on the regional settings
        Dim diff As Integer
        ' When StatusDate does not hold a date, today becomes the status date so the week
        ' calculation below has a date to start from.
        If Not IsDate(Add_dev_item.MyProject.StatusDate) Then
            Add_dev_item.MyProject.StatusDate = TodayDate
        End If
        ' DayOfWeek numbers Sunday 0 through Saturday 6, so subtracting 1 and wrapping negatives
        ' by 7 gives the days since Monday: a Wednesday gives 2, and a Sunday gives -1, then 6.
        ' Subtracting that from the status date yields the Monday of its week, whatever the
        ' regional first-day setting.
        diff = CInt(CDate(Add_dev_item.MyProject.StatusDate).DayOfWeek) - 1
        If diff < 0 Then
            diff += 7 ' Adjust for Sunday being the first day of the week
        End If
        Dim firstDayOfTheWeek As DateTime = CDate(Add_dev_item.MyProject.StatusDate).AddDays(-diff)

        'Check we are connected to my project
        If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
            MsgBox("We have switched to this project")
        End If
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
        Add_dev_item.MyProject.Activate()

        ' Get a list of resources and tasks.
        ' Note if duration = 0 this means Pjoject is off line need to assign including remaining work !

        ' Get the list of resources, specify any that are still needing to be assigned having first removed all assignments
        Try
            For Each R In Add_dev_item.MyProject.Resources
                ' Only work resources become ACS resources; material resources such as
                ' Material_Procurement, and cost resources, are left out, matching the assignment
                ' filter below.
                If R.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeWork Then
                    ACSRes = New ACSResource
                    ACSRes.Name = R.Name
                    ' A MaxUnits of 1 gives a capacity of 8 and 0.5 gives 4.
                    ACSRes.Capacity = R.MaxUnits * 8 'Work done per day
                    ACSlist2.Add(ACSRes)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("An error occurred while adding resources: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' Get a list of tasks. Make sure you are not trying to update summay level items and only do ones that have work left and a duration.
            For Each pjTask In Add_dev_item.MyProject.Tasks
                If pjTask IsNot Nothing AndAlso pjTask.Summary = False Then
                    'schedule tasks that have remaining work and are active.
                    If pjTask.RemainingWork <> 0 And pjTask.PercentComplete < 100 And pjTask.Active Then
                        If pjTask.Assignments.Count > 0 Then
                            ' Find the resource that needs to be levelled this will be the assignment with the highest remaining work for a resource, ignoring dates from MSP regarding start and finish
                            ' it might be better to allow two resourcxes to be levelled here but still need the main one, this will involve criss crossing data, hopefully the list will be sorted in
                            ' order in due coarse, which suggests we should adress that first.
                            Dim currentMaxWork As Double = 0
                            Dim resourceWithMaxWork As Microsoft.Office.Interop.MSProject.Assignment = Nothing

                            ' Find the assignment with the maximum remaining work
                            For Each CurAssignment In pjTask.Assignments
                                If CurAssignment.RemainingWork > currentMaxWork And CurAssignment.ResourceType = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeWork Then
                                    currentMaxWork = CurAssignment.RemainingWork
                                    resourceWithMaxWork = CurAssignment
                                End If
                            Next
                            If resourceWithMaxWork IsNot Nothing Then
                                'Workout Calculation variabiles Initialization 
                                Dim Start_PjStart As DateTime
                                Dim _StartDiff_PjStart As Integer
                                Dim _FinishDiff_pjStart As Integer

                                Start_PjStart = CDate(Add_dev_item.MyProject.Start)

                                'At this stage we are only interested in setting the ACSTask list using the resource with the highest amount of remaining and ignoring summaries
                                ' Now populate the task list

                                _StartDiff_PjStart = DateDiff(DateInterval.Day, CDate(pjTask.Start), Start_PjStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                _FinishDiff_pjStart = DateDiff(DateInterval.Day, CDate(pjTask.Finish), Start_PjStart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                If _StartDiff_PjStart < 0 Then
                                    _StartDiff_PjStart = 0
                                End If
                                ' Duration and Demand are passed in Project's minutes as read, and
                                ' Lag is the current levelling delay. ID is what links the ACS
                                ' result back to the Project task in the write-back loop.
                                ACSTsk = New ACSTask With {
                                    .Name = pjTask.Name,
                                    .ID = pjTask.ID,
                                    .Duration = pjTask.Duration,
                                    .Demand = resourceWithMaxWork.RemainingWork,
                                    .Lag = pjTask.LevelingDelay,
                                    .StartDate = _StartDiff_PjStart,
                                    .EndDate = _FinishDiff_pjStart,
                                    .ResourceName = resourceWithMaxWork.Resource.Name
                                }
                                ACSList.Add(ACSTsk)
                            End If
                        End If
                    End If
                End If
            Next
            'Work out the optimized schedule
        Catch ex As Exception
            MessageBox.Show("An error occurred while adding tasks: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The optimizer runs even when either Try above failed partway. In that case it receives
        ' whatever resources and tasks were collected before the error.
        Optimizer = New ACS(ACSList, ACSlist2)
        Optimizer.OptimizeSchedule()

        ' Matches each project task to its ACS result by ID; the inner Exit For stops at the first
        ' match, so each task is updated at most once.
        For Each pjTask In Add_dev_item.MyProject.Tasks
            'we need to alter the Add_dev_item.MyProject here.
            For Each ACSTsk In Optimizer.ACStasks
                If pjTask IsNot Nothing AndAlso ACSTsk.ID = pjTask.ID Then
                    ' An unstarted task with a positive lag keeps its dates and only gets that lag
                    ' as its levelling delay. Started tasks, or tasks with zero lag, take the date
                    ' path instead.
                    If pjTask.PercentComplete = 0 And ACSTsk.Lag > 0 Then
                        pjTask.LevelingDelay = ACSTsk.Lag
                    Else
                        ' EditGoTo selects the task's row. UpdateProject below is called with its
                        ' All argument left at the default, which applies the update to the
                        ' selected task.
                        Add_dev_item.MyProject.Application.EditGoTo(pjTask.ID)
                        ' A positive offset moves the start forward by that many days through the
                        ' project calendar; for example, 3 becomes DateAdd(start, "3d"). Zero or
                        ' negative offsets subtract the absolute value and are then clamped to the
                        ' Monday of the status week, so a start is never pulled back before that
                        ' Monday.
                        If ACSTsk.StartDate > 0 Then
                            NewStartDate = Add_dev_item.MyProject.Application.DateAdd(pjTask.Start, Math.Abs(ACSTsk.StartDate) & "d")
                        Else
                            NewStartDate = Add_dev_item.MyProject.Application.DateSubtract(pjTask.Start, Math.Abs(ACSTsk.StartDate) & "d")
                            If NewStartDate < firstDayOfTheWeek Then
                                NewStartDate = firstDayOfTheWeek
                            End If
                        End If
                        Add_dev_item.MyProject.Application.UpdateProject(, NewStartDate)
                    End If
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Brings the schedule up to the current week. It first runs UpdateProc for procurement tasks,
    ''' then updates the whole project as of the Monday of the current week. Finally it restores the
    ''' status date to now and collapses summary tasks that are inactive or complete.
    ''' </summary>
    Public Sub UpdateStatus()

        'Show all the tasks to make it easier for the user to know what is already assigned to a task.
        Dim TodayDate As DateTime
        Dim Diff As Integer
        Dim FirstDayOfTheWeek As DateTime
        Dim pjTask As Microsoft.Office.Interop.MSProject.Task
        Try
            InitializeProject()
            If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
                MsgBox("We have switched To this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
            Try
                Add_dev_item.MyProject.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            TodayDate = DateAndTime.Now

            'We dont start a project on sat or sun so here we code To correct that. we cant use Day-of-week first method as that depends on the regional settings
            Diff = 0
            ' Same Monday calculation as LevelMe, but from today: on a Friday DayOfWeek is 5, Diff
            ' is 4 and FirstDayOfTheWeek is four days earlier; on a Sunday Diff wraps from -1 to
            ' 6.
            Diff = CInt(TodayDate.DayOfWeek) - 1
            If Diff < 0 Then
                Diff += 7 ' Adjust for Sunday being the first day of the week
            End If
            FirstDayOfTheWeek = TodayDate.AddDays(-Diff)


            Try

                'Set the status date so this is the first of the week
                UpdateProc()
                ' UpdateProc sets its own status date to now and may mark procurement tasks
                ' complete, so the Monday is written only after it returns.
                Add_dev_item.MyProject.StatusDate = FirstDayOfTheWeek
                ' UpdateProject with All set to True updates every task through the Monday. The
                ' status date then goes back to the current moment.
                Add_dev_item.MyProject.Application.UpdateProject(True, FirstDayOfTheWeek)
                Add_dev_item.MyProject.StatusDate = TodayDate

                'Work through the tasks for the IBPM project 
                For Each pjTask In Add_dev_item.MyProject.Tasks
                    If pjTask.Summary Then
                        ' Collapsing inactive or finished summaries leaves only live work expanded
                        ' after OutlineShowAllTasks opened everything.
                        If (Not pjTask.Active OrElse pjTask.PercentComplete = 100) Then
                            pjTask.OutlineHideSubTasks()
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("An Error occurred While updating the project   " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            MsgBox("The project has been updated To the current week!")
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An Error occurred In update status " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Moves remaining work from the resource whose ID is ResourceFromID to the one whose ID is
    ''' ResourceToID, on every task that has remaining work. For each such task, the From
    ''' assignment's remaining work is remembered and set to 0. That amount is then added to the To
    ''' assignment's Work, or a new To assignment is created with it as its Work.
    ''' </summary>
    Public Sub ChangeResource()

        Dim pjTask As Microsoft.Office.Interop.MSProject.Task
        Dim CurAssignment As Microsoft.Office.Interop.MSProject.Assignment
        Dim R As Microsoft.Office.Interop.MSProject.Resource

        Dim ResourceFromID As String
        Dim ResourceToID As String
        Dim RemainingWork As Integer
        Dim foundTarget As Boolean

        ' The IDs are held as strings and converted with CDbl for the ResourceID comparisons, so
        ' "0" and "1" compare as 0 and 1.
        ResourceFromID = 0
        ResourceToID = 1

        'Check we are connected to IBPM
        InitializeProject()
        If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
            MsgBox("We have switched To this project")
        End If
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject

        For Each pjTask In Add_dev_item.MyProject.Tasks
            If pjTask.RemainingWork > 0 Then
                If pjTask.Assignments.Count > 0 Then
                    foundTarget = False
                    ' One pass over the assignments both captures the From amount and notes
                    ' whether the To resource is already on the task. The If blocks below then
                    ' choose between adding a new assignment and topping up the existing one.
                    For Each Asg As Microsoft.Office.Interop.MSProject.Assignment In pjTask.Assignments
                        If Asg.ResourceID = CDbl(ResourceFromID) Then
                            RemainingWork = Asg.RemainingWork
                            CurAssignment = Asg
                            CurAssignment.RemainingWork = 0
                        End If
                        If Asg.ResourceID = CDbl(ResourceToID) Then
                            foundTarget = True
                        End If
                    Next
                    If Not foundTarget Then
                        ' A task with no From assignment still reaches here with RemainingWork at
                        ' 0, so it gets a To assignment with zero work.
                        CurAssignment = pjTask.Assignments.Add(pjTask.ID, ResourceToID)
                        CurAssignment.Work = RemainingWork
                    End If
                    If foundTarget Then
                        ' First cannot throw here, because foundTarget means an assignment with
                        ' that ResourceID was seen in the loop above.
                        CurAssignment = pjTask.Assignments.Cast(Of Microsoft.Office.Interop.MSProject.Assignment)().First(Function(a) a.ResourceID = CDbl(ResourceToID))
                        CurAssignment.Work = CurAssignment.Work + RemainingWork
                    End If

                End If
            End If
            ' Reset for each task so one task's transferred amount is never added to the next
            ' task's target.
            RemainingWork = 0
        Next
        MessageBox.Show("The remaining work For resource " & Add_dev_item.MyProject.Resources.Item(ResourceFromID).Name & " has been changed To " & Add_dev_item.MyProject.Resources.Item(ResourceToID).Name)
    End Sub

    ''' <summary>
    ''' Only confirms that a project is bound. When the active project differs from MyProject, it
    ''' tells the user, rebinds MyProject to the active project and activates it.
    ''' </summary>
    Public Sub TransferTask()
        Dim pjTask As Microsoft.Office.Interop.MSProject.Task
        Dim R As Microsoft.Office.Interop.MSProject.Resource
        Dim ComponentName As String
        Dim asking As Integer


        'Check that we are connected to Builds IBPM
        InitializeProject()
        If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
            MsgBox("We have switched To this project")
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
        End If


    End Sub

    ''' <summary>
    ''' Sets the status manager of each task to the application's user name. The loop stops at the
    ''' first task whose StatusManagerName is empty, which is the case for projects not held on a
    ''' server. Tasks before that one may already have been changed when the message appears.
    ''' </summary>
    Public Sub ChangeManager()
        Dim pjTask As Microsoft.Office.Interop.MSProject.Task
        Dim NewName As String
        'Check that we are connected to Builds IBPM
        InitializeProject()
        If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
            MsgBox("We have switched To this project")
        End If
        NewName = Add_dev_item.msProjectApp.UserName
        Add_dev_item.MyProject.Application.OutlineShowAllTasks()
        For Each pjTask In Add_dev_item.MyProject.Tasks
            If Not pjTask Is Nothing Then
                If pjTask.StatusManagerName = "" Then
                    MsgBox("You need To be connected To a project server To run this command")
                    Exit For
                End If
                pjTask.StatusManagerName = NewName
            End If
        Next
        MessageBox.Show("Changing Of the manager Is complete. Please update team.", "Change Manager", MessageBoxButtons.OK)
    End Sub
    ''' <summary>
    ''' Updates in-progress procurement tasks: active, non-summary tasks whose Text1 and
    ''' ResourceNames both contain "Proc" and whose progress is between 1 and 99 percent. A
    ''' published task is updated through the status date, and a task whose finish has passed
    ''' prompts the user to mark it 100 percent complete. Each task has its own Try, so one failure
    ''' is reported and the loop continues.
    ''' </summary>
    Public Sub UpdateProc()

        'Check that we are connected to IBPM
        Try
            InitializeProject()
            If Not (Add_dev_item.MyProject.Name = Add_dev_item.msProjectApp.ActiveProject.Name) Then
                MsgBox("We have switched To this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Try
                Add_dev_item.MyProject.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' The status date becomes the current moment. The UpdateProject call below uses it,
            ' and UpdateStatus overwrites it afterwards.
            Add_dev_item.MyProject.StatusDate = DateAndTime.Now
            'Get the list of tasks and loop through them - pretty hairy stuff.


            Dim pjTask As Microsoft.Office.Interop.MSProject.Task
            Dim Updated As Integer
            Dim pmpPercent As Integer

            Dim DialogResult As Integer

            Dim f_Finish As Date
            Updated = 0
            For Each pjTask In Add_dev_item.MyProject.Tasks
                Try
                    ' InStr returns the 1-based position of the match, or 0 when there is none.
                    ' Under the default binary comparison it is case-sensitive, so "Procurement"
                    ' matches but "procurement" does not.
                    If Not (pjTask Is Nothing) AndAlso InStr(pjTask.Text1, "Proc") > 0 Then
                        ' Going to and selecting the row makes the task the current selection.
                        ' UpdateProject below acts on that selection because its first argument is
                        ' False.
                        Add_dev_item.MyProject.Application.EditGoTo(pjTask.ID)
                        Add_dev_item.MyProject.Application.SelectRow()
                        If pjTask.Active Then
                            If InStr(1, pjTask.ResourceNames, "Proc") > 0 Then
                                If pjTask.PercentComplete > 0 Then
                                    If pjTask.PercentComplete < 100 Then
                                        'in progress
                                        pmpPercent = pjTask.PercentComplete
                                        ' The finish is captured before UpdateProject, so the
                                        ' overdue check below compares the date as it was before
                                        ' the update could move it.
                                        f_Finish = pjTask.Finish
                                        If pjTask.Summary = False Then
                                            If pjTask.IsPublished Then
                                                Add_dev_item.MyProject.Activate()
                                                pjTask.OutlineShowAllTasks()
                                                Add_dev_item.MyProject.Application.EditGoTo(pjTask.ID)
                                                ' pj0or100Percent updates the selected task through
                                                ' the status date, treating it as either 0 or 100
                                                ' percent complete.
                                                DialogResult = Add_dev_item.MyProject.Application.UpdateProject(False, Add_dev_item.MyProject.StatusDate, Microsoft.Office.Interop.MSProject.PjProjectUpdate.pj0or100Percent)
                                                Updated += 1
                                            End If
                                            If f_Finish < DateAndTime.Now Then
                                                ' Only Yes sets the task to 100 percent; No leaves
                                                ' its progress as the update above left it.
                                                DialogResult = MsgBox("Has the product come In " & pjTask.Name & " arrived?", vbYesNo)
                                                If DialogResult = vbYes Then
                                                    pjTask.PercentComplete = 100
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show("An Error occurred While processing task " & pjTask.Name & " " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
            ' Collapses inactive or finished summaries the same way UpdateStatus does, so running
            ' UpdateProc on its own leaves the outline in the same shape.
            For Each pjTask In Add_dev_item.MyProject.Tasks
                If pjTask.Summary Then
                    If Not pjTask.Active OrElse pjTask.PercentComplete = 100 Then
                        pjTask.OutlineHideSubTasks()
                    End If
                End If
            Next
            MsgBox("Procurement Tasks have been updated" & Vbcr & "Note only the tasks that have been started are available To update!")
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An Error occurred updating Proc " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Starts a new component template in a fresh project. It prepares fields and columns and asks
    ''' for a component name, then collects component values through CustomSolutionEntryFormI. It
    ''' can optionally copy tasks from an existing template chosen in TemplateSelectionFormI. The
    ''' project is left open for the user to finish and store with SaveTemplate.
    ''' </summary>
    Public Sub CreateTemplate()
        Dim MyProject As Microsoft.Office.Interop.MSProject.Project
        Dim MyCustomSolutionsManager As New CustomSolutionsManager
        Dim newComponentName As String
        Dim processed As Boolean
        Dim CustomSolutions As List(Of CustomSolution)
        Dim CustomSolution As CustomSolution
        ' A pending workflow is abandoned only on Yes: the active project, normally the earlier
        ' template, is closed without saving before a new one is started.
        If LastMethod <> "" Then
            Dim Reply As DialogResult
            Reply = MessageBox.Show("Are you sure you want To cancel the" & LastMethod & "?", "Cancel: " & LastMethod, MessageBoxButtons.YesNo)
            If Reply = System.Windows.Forms.DialogResult.No Then
                Exit Sub
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Application.FileCloseEx(Microsoft.Office.Interop.MSProject.PjSaveType.pjDoNotSave)
            LastMethod = "CreateTemplate"
        End If

        LastMethod = "CreateTemplate"
        ' MyProject here is local and separate from Add_dev_item.MyProject. RenameCustomFields
        ' rebinds the shared one to the active project, and the view and table calls below also
        ' act on the active project.
        MyProject = Add_dev_item.msProjectApp.Projects.Add()
        MyProject.Application.OutlineShowAllTasks()
        ' Makes fixed work the default task type, and SetTaskMode(False) makes new tasks
        ' auto-scheduled. Durations then recalculate from work and units as tasks are filled in,
        ' and durations typed without units are read as days.
        MyProject.Application.OptionsSchedule(, , , , , Microsoft.Office.Interop.MSProject.PjTaskFixedType.pjFixedWork)
        MyProject.Application.SetTaskMode(False)
        MyProject.DefaultDurationUnits = Microsoft.Office.Interop.MSProject.PjUnit.pjDay
        RenameCustomFields()
        TemplateFileManager.ManageCustomSolutionsFile()
        Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")
        ' Adds a Text1 column titled WorkType and a Work column to the current table, so both can
        ' be edited beside the task names.
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", , 2, , False, 255, 1, , 1, , , , 8)
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", , 2, , False, 255, 1, 5, 1, , , , 8)
        Add_dev_item.msProjectApp.ColumnBestFit(8)
        Add_dev_item.msProjectApp.SetSplitBar(10)


        Dim MatProcResource As Microsoft.Office.Interop.MSProject.Resource = Nothing

        For Each R As Microsoft.Office.Interop.MSProject.Resource In MyProject.Resources
            If R.Name = "Material_Procurement" Then
                MatProcResource = R
                Exit For
            End If
        Next

        If MatProcResource Is Nothing Then
            MatProcResource = MyProject.Resources.Add("Material_Procurement")
            MatProcResource.StandardRate = 1
            MatProcResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
        End If


        'Get the name of the component.
        processed = False
        ' Repeats until the name passes IsSharePointFriendly. InputBox returns an empty string
        ' both for Cancel and for a blank entry, and either one abandons the command, leaving the
        ' new project open and LastMethod set.
        Do While processed = False
            newComponentName = InputBox("Please enter the component name", , "Component Name")
            If newComponentName = "" Then
                Exit Sub
            End If
            If IsSharePointFriendly(newComponentName) Then
                processed = True
            Else
                MessageBox.Show("The component name contains invalid characters. Please enter a valid name.", "Invalid Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Loop

        ' The template XML is downloaded only when connected and when IsFileUpdated reports a
        ' change, so the template list shown later is current.
        If TemplateFileManager.IsProjectOnlineConnected() Then
            'We check that we are connected and we check that the file has been updated. We wont have all the info otherwise
            If TemplateFileManager.IsFileUpdated() Then
                'Download the latest version of the xml file.
                TemplateFileManager.DownloadFile()
            End If
        End If


        'Set up the template at a later state we will load in for editing.
        'Load up a the custom solutions form which selects a template
        CustomSolutions = New List(Of CustomSolution)
        ' Seed entry for a template created from scratch. It stays the chosen CustomSolution when
        ' no existing template is loaded below.
        CustomSolution = New CustomSolution With {
            .ComponentName = newComponentName,
            .ComponentDescription = "",
            .ComponentCost = 0,
            .ComponentOption = False,
            .ComponentType = "Hardware",
            .LeadTime = 0,
            .ModelID = 0,
            .OptionGroupName = "",
            .PartNumber = ""
        }
        CustomSolutions.Add(CustomSolution)

        ' These shared values are what CustomSolutionEntryFormI edits, and what the merge below
        ' and SaveTemplate read back. ComponentType is not reset here, so it keeps whatever value
        ' the previous workflow left.
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = newComponentName
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = 0
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""

        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()
        ' A MYID of -1 after the entry form means the user backed out, so nothing more is built;
        ' the new project stays open.
        If Add_dev_item.MYID = -1 Then
            Exit Sub
        End If
        Dim DialogResult As DialogResult
        DialogResult = MessageBox.Show("Would you Like to copy a  templates tasks?", "Load Template", MessageBoxButtons.YesNo)
        If DialogResult = vbYes Then
            ' MYID is cleared before the selection form, so closing it without a choice leaves 0,
            ' which skips loading and copying template tasks.
            Add_dev_item.MYID = 0
            ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()
            If Not Add_dev_item.MYID = 0 Then
                CustomSolutions = MyCustomSolutionsManager.LoadCustomSolutions(Add_dev_item.MYID, False, False, "")
            End If
        End If
        ' Without a loaded template the list still holds the single seed entry, so First returns
        ' it. An empty loaded list falls back to a blank CustomSolution.
        If CustomSolutions.Count <> 0 Then
            CustomSolution = CustomSolutions.First
        Else
            CustomSolution = (New CustomSolution)
        End If

        ' Form values override the template only when they are set: text fields when not Nothing,
        ' numbers when not 0. A template cost of 120 survives a form cost of 0, while a form cost
        ' of 95 replaces it. ComponentOption is copied unconditionally.
        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentDescription Is Nothing Then CustomSolution.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription

        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0 Then CustomSolution.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost

        CustomSolution.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption

        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentType Is Nothing Then CustomSolution.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType

        If Not Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0 Then CustomSolution.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime

        If Not Globals.ThisAddIn.CustomSolutionValues.ModelID = 0 Then CustomSolution.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID

        If Not Globals.ThisAddIn.CustomSolutionValues.OptionGroupName Is Nothing Then CustomSolution.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName

        If Not Globals.ThisAddIn.CustomSolutionValues.PartNumber Is Nothing Then CustomSolution.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber

        ' A fresh ID is taken even when tasks come from an existing template, so the saved result
        ' is a new component rather than an overwrite. SaveTemplate reads it from CS_ComponentID
        ' and refuses values below 0.
        Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = MyCustomSolutionsManager.GetNextID

        Globals.ThisAddIn.CustomSolutionValues.ComponentName = newComponentName
        CustomSolution.CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID

        ' Tasks are copied only when a template was chosen. Tasks.Add appends with the next task
        ' ID, and each field is then set through Item(ct.TaskID). This lines up only when the
        ' template's task IDs run 1, 2, 3 and so on in list order.
        If Add_dev_item.MYID <> 0 Then
            If Not CustomSolution.CSTasks Is Nothing Then
                For Each ct In CustomSolution.CSTasks
                    MyProject.Tasks.Add(ct.TaskName)
                    If Not newComponentName Is Nothing Then
                        If Not ct.TaskDescription Is Nothing Then
                            ' Notes are prefixed with the component name and a line break; for a
                            ' component called Pump, the note reads "Pump Task Note" followed by
                            ' the template's description.
                            MyProject.Tasks.Item(ct.TaskID).Notes = newComponentName & " Task Note " & vbCr & ct.TaskDescription
                        End If
                    End If
                    If Not ct.WorkType Is Nothing Then MyProject.Tasks.Item(ct.TaskID).Text1 = ct.WorkType
                    If Not ct.TaskResource Is Nothing Then MyProject.Tasks.Item(ct.TaskID).ResourceNames = ct.TaskResource
                    If Not ct.OutlineLevel < 1 Then MyProject.Tasks.Item(ct.TaskID).OutlineLevel = ct.OutlineLevel
                    If Not ct.TaskDuration = 0 Then MyProject.Tasks.Item(ct.TaskID).Duration = ct.TaskDuration
                    If ct.TaskWork > 0 Then MyProject.Tasks.Item(ct.TaskID).Work = ct.TaskWork
                    MyProject.Tasks.Item(ct.TaskID).Manual = False
                Next

                ' Links are set in a second pass because a predecessor or successor string can
                ' refer to task IDs that did not exist yet during the first pass.
                For Each ct In CustomSolution.CSTasks
                    MyProject.Activate()
                    MyProject.Application.EditGoTo(ct.TaskID)
                    MyProject.Tasks.Item(ct.TaskID).Predecessors = ct.TaskPredessors
                    MyProject.Tasks.Item(ct.TaskID).Successors = ct.TaskSuccessors
                Next
            End If
        End If

        ' SaveTemplate compares the summary task's name with CustomSolutionValues.ComponentName to
        ' confirm the template project is still the active one, so both are set to the component
        ' name.
        MyProject.ProjectSummaryTask.Name = newComponentName
        MessageBox.Show("Please update the tasks for " & newComponentName & " item And link them accordingly" & vbCr & "You will need to press the Save Template button to add this to you database!")

        MyProject.DisplayProjectSummaryTask = True
    End Sub

    ''' <summary>
    ''' Opens an existing template for editing, after the same project set-up as CreateTemplate. It
    ''' loads the template chosen in TemplateSelectionFormI and rebuilds its tasks with parsed
    ''' resource assignments, totalling the Material_Procurement units as the component cost. The
    ''' user then adjusts values in CustomSolutionEntryFormI, and the template is written back at
    ''' once through UpdateCustomSolution. The project stays open for further edits and
    ''' SaveTemplate.
    ''' </summary>
    Public Sub EditTemplate()
        Dim MyProject As Microsoft.Office.Interop.MSProject.Project
        Dim MycustomSolutionsManager As New CustomSolutionsManager
        Dim TemplateID As Integer
        Dim EndCost As Integer
        Dim CustomSolutions As List(Of CustomSolution)
        Dim CustomSolution As CustomSolution
        Dim UpdatedCustomSolution As CustomSolution

        If LastMethod <> "" Then
            Dim Reply As DialogResult
            Reply = MessageBox.Show("Are you sure you want to cancel the" & LastMethod & "?", "Cancel: " & LastMethod, MessageBoxButtons.YesNo)
            If Reply = DialogResult.No Then
                Exit Sub
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Application.FileCloseEx(Microsoft.Office.Interop.MSProject.PjSaveType.pjDoNotSave)
            LastMethod = "EditTemplate"
        End If

        LastMethod = "EditTemplate"
        MyProject = Add_dev_item.msProjectApp.Projects.Add()
        MyProject.Application.OutlineShowAllTasks()
        MyProject.Application.OptionsSchedule(, , , , , Microsoft.Office.Interop.MSProject.PjTaskFixedType.pjFixedWork)
        MyProject.DefaultDurationUnits = Microsoft.Office.Interop.MSProject.PjUnit.pjDay
        RenameCustomFields()
        TemplateFileManager.ManageCustomSolutionsFile()
        Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", , 2, , False, 255, 1, , 1, , , , 8)
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", , 2, , False, 255, 1, 5, 1, , , , 8)
        Add_dev_item.msProjectApp.ColumnBestFit(8)
        Add_dev_item.msProjectApp.SetSplitBar(10)

        Dim MatProcResource As Microsoft.Office.Interop.MSProject.Resource = Nothing

        For Each R As Microsoft.Office.Interop.MSProject.Resource In MyProject.Resources
            If R.Name = "Material_Procurement" Then
                MatProcResource = R
                Exit For
            End If
        Next

        If MatProcResource Is Nothing Then
            MatProcResource = MyProject.Resources.Add("Material_Procurement")
            MatProcResource.StandardRate = 1
            MatProcResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
        End If

        'Set up the template at a later state we will load in for editing.
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = ""
        ' Values are reset before selection so the entry form never shows data from a previous
        ' component; ComponentType starts at "Hardware".
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.ComponentType = "Hardware"
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = 0
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""

        If TemplateFileManager.IsProjectOnlineConnected() Then
            'We check that we are connected and we check that the file has been updated. We wont have all the info otherwise
            If TemplateFileManager.IsFileUpdated() Then
                'Download the latest version of the xml file.
                TemplateFileManager.DownloadFile()
            End If
        End If

        ' The form reports the chosen template through Add_dev_item.MYID. A value of 0 means none
        ' was chosen, which ends the command with a message below.
        ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()

        'Add the template tasks so we can edit them
        If Add_dev_item.MYID <> 0 Then
            TemplateID = Add_dev_item.MYID
            CustomSolutions = MycustomSolutionsManager.LoadCustomSolutions(TemplateID, False, False, "")
            If CustomSolutions Is Nothing OrElse CustomSolutions.Count = 0 Then
                MessageBox.Show("Template loaded having no tasks for the given ID.")
            Else
                CustomSolution = CustomSolutions(0)
                ' The component name becomes the project name. CustomSolutionValues.ComponentName
                ' is later set from the same value, so SaveTemplate's name check matches once the
                ' summary task is renamed.
                MyProject.Name = CustomSolution.ComponentName
                For Each CsTask In CustomSolution.CSTasks
                    MyProject.Tasks.Add(CsTask.TaskName)
                    MyProject.Tasks.Item(CsTask.TaskID).Notes = CsTask.TaskDescription
                    MyProject.Tasks.Item(CsTask.TaskID).Text1 = CsTask.WorkType
                    'If we are using the data provided by the database, pre MSPDI format XML then we do this.
                    'We need to do a complex setting here where T2_R3[$50.00](dept1), T1_R4[50%](Role1) will come in as we need to switch it for the resources with their values, e.g. [$50.00], [50%]
                    'Currently so as to add data we need to add resources first and then add these to the tasks. We need to asdd these as workwork resources with
                    'material_Procurement
                    ' but then we need to add them as entries to a project by number and add in the codes
                    Dim resourceAssignments As New Dictionary(Of String, Double)
                    ' These are declared inside the task loop, so each task starts with an empty
                    ' resource list and an empty buffer.
                    Dim resourceList As New List(Of String)
                    Dim currentResource As New Text.StringBuilder
                    Dim insideBrackets As Boolean = False
                    Dim CheckResourceName As String
                    Dim parts As String()
                    Dim resourceName As String
                    Dim units As Double
                    Dim resourceID As Integer
                    Dim myResources As String
                    'Traverse the custom task resoruces  making sure that we parse so each resource is separated by a , unless it is wthin "[" or "]" 
                    'This will create a list with the resources seperated by , 
                    For Each c As Char In CsTask.TaskResource
                        If c = "["c Then
                            insideBrackets = True
                        ElseIf c = "]"c Then
                            insideBrackets = False
                        End If

                        If c = ","c AndAlso Not insideBrackets Then
                            resourceList.Add(currentResource.ToString().Trim())
                            currentResource.Clear()
                        ElseIf c = ","c AndAlso insideBrackets Then
                            If Globals.ThisAddIn.Gdebug Then MessageBox.Show("inside brackets and found ,")
                        Else
                            currentResource.Append(c)
                        End If
                    Next
                    If currentResource.Length > 0 Then
                        resourceList.Add(currentResource.ToString().Trim())
                    End If


                    'decide what to do with each resource name from the XML custom task resources field.
                    For Each resource As String In resourceList
                        CheckResourceName = ""
                        resource = resource.Trim()
                        ' The name is the text before "[". The bracket content loses "]", "$", ","
                        ' and "%" and is parsed with the current culture, so "[$50.00]" gives 50
                        ' and "[50%]" gives 0.5, as a percentage counts in hundredths. No bracket means 1 unit, and
                        ' non-numeric bracket content throws.
                        parts = resource.Split("["c)
                        resourceName = parts(0).Trim()
                        units = 1
                        If parts.Length > 1 Then
                            Dim unitsPart As String = parts(1).Replace("]", "").Replace("$", "").Replace(",", "").Replace("%", "").Trim()
                            units = Double.Parse(unitsPart)
                            If parts(1).Contains("%") Then units = units / 100
                        End If

                        resourceID = -1
                        ' Looks the resource up by exact name. An unknown name is added to the
                        ' project as a new resource with a rate of 1; it gets material type only
                        ' for Material_Procurement and work type otherwise.
                        For Each r As Microsoft.Office.Interop.MSProject.Resource In MyProject.Resources
                            If r.Name = resourceName Then
                                resourceID = r.ID
                                Exit For
                            End If
                        Next
                        If resourceID = -1 Then
                            Dim NewResource As Microsoft.Office.Interop.MSProject.Resource
                            NewResource = MyProject.Resources.Add(resourceName)
                            NewResource.StandardRate = 1
                            If resourceName = "Material_Procurement" Then
                                NewResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
                            Else
                                NewResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeWork
                            End If
                            resourceID = NewResource.ID
                        End If
                        ' A bracket of 0, such as "[0]", would give zero units, so it is raised to
                        ' 1.
                        If units = 0 Then
                            units = 1
                        End If
                        ' The assignment is added and then found again by resource ID, so its
                        ' Units can be set explicitly and, for Material_Procurement, added to
                        ' EndCost. At a standard rate of 1, two tasks each carrying
                        ' Material_Procurement[$50.00] add 50 twice, for an EndCost of 100.
                        ' EndCost is an Integer, so fractional units are rounded when added.
                        MyProject.Tasks.Item(CsTask.TaskID).Assignments.Add(CsTask.TaskID, resourceID, units)
                        For Each ctA As Microsoft.Office.Interop.MSProject.Assignment In MyProject.Tasks.Item(CsTask.TaskID).Assignments
                            If ctA.ResourceID = resourceID Then
                                ctA.Units = units
                                If ctA.ResourceName = "Material_Procurement" Then
                                    EndCost = EndCost + ctA.Units
                                End If
                            End If
                        Next
                        myResources = MyProject.Tasks.Item(CsTask.TaskID).ResourceNames

                    Next
                    ' Outline level, duration and work are set after the assignments. Work is
                    ' written only when it is non-zero, so a template without work keeps what the
                    ' assignments produced.
                    MyProject.Tasks.Item(CsTask.TaskID).OutlineLevel = CsTask.OutlineLevel
                    MyProject.Tasks.Item(CsTask.TaskID).Duration = CsTask.TaskDuration
                    MyProject.Tasks.Item(CsTask.TaskID).Manual = False
                    If Not CsTask.TaskWork = 0 Then MyProject.Tasks.Item(CsTask.TaskID).Work = CsTask.TaskWork
                Next

                ' Links are set only after every task exists, because predecessor and successor
                ' strings refer to other task IDs.
                For Each CsTask In CustomSolution.CSTasks
                    'Need to do the same thing here so as to set all the resources especially the MP one with a count.
                    MyProject.Application.EditGoTo(CsTask.TaskID)
                    MyProject.Tasks.Item(CsTask.TaskID).Predecessors = CsTask.TaskPredessors
                    MyProject.Tasks.Item(CsTask.TaskID).Successors = CsTask.TaskSuccessors
                Next

                MessageBox.Show("Please update the tasks For " & CustomSolution.ComponentName & " item And link them accordingly")

                ' The loaded template's values go into the shared values for the entry form and
                ' for SaveTemplate, with the summed Material_Procurement units in place of the
                ' stored cost.
                Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = TemplateID
                Globals.ThisAddIn.CustomSolutionValues.ComponentName = CustomSolutions(0).ComponentName
                Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = CustomSolutions(0).ComponentDescription
                Globals.ThisAddIn.CustomSolutionValues.ComponentCost = EndCost
                Globals.ThisAddIn.CustomSolutionValues.ComponentOption = CustomSolutions(0).ComponentOption
                Globals.ThisAddIn.CustomSolutionValues.ComponentType = CustomSolutions(0).ComponentType
                Globals.ThisAddIn.CustomSolutionValues.LeadTime = CustomSolutions(0).LeadTime
                Globals.ThisAddIn.CustomSolutionValues.ModelID = CustomSolutions(0).ModelID
                Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = CustomSolutions(0).OptionGroupName
                Globals.ThisAddIn.CustomSolutionValues.PartNumber = CustomSolutions(0).PartNumber
            End If
        Else
            MessageBox.Show("No template was selected")
            Exit Sub
        End If
        ' The entry form edits CustomSolutionValues in place; the values it leaves are copied back
        ' into the loaded CustomSolution below.
        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()

        If Not CustomSolutions Is Nothing AndAlso CustomSolutions.Count > 0 Then
            CustomSolution = CustomSolutions(0)
            CustomSolution.ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName
            CustomSolution.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
            CustomSolution.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost
            CustomSolution.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
            CustomSolution.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
            CustomSolution.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime
            CustomSolution.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
            CustomSolution.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
            CustomSolution.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        Else
            MessageBox.Show("Template Is Not loaded properly.")
            Exit Sub
        End If

        If Not CustomSolution Is Nothing Then
            ' CS_ComponentID comes from MYID, which still holds the chosen template's ID, so
            ' UpdateCustomSolution writes over that template rather than creating a new one.
            UpdatedCustomSolution = New CustomSolution With {
                .ComponentName = CustomSolution.ComponentName,
                .ComponentDescription = CustomSolution.ComponentDescription,
                .CS_ComponentID = Add_dev_item.MYID,
                .ComponentOption = CustomSolution.ComponentOption,
                .ComponentType = CustomSolution.ComponentType,
                .ComponentCost = CustomSolution.ComponentCost,
                .ModelID = CustomSolution.ModelID,
                .OptionGroupName = CustomSolution.OptionGroupName,
                .PartNumber = CustomSolution.PartNumber,
                .LeadTime = CustomSolution.LeadTime
            }
            If MyProject.Tasks.Count > 0 Then
                If UpdatedCustomSolution.CSTasks Is Nothing Then UpdatedCustomSolution.CSTasks = New List(Of CustomTask)
                ' Task data is read back from the project just built, so the stored template
                ' reflects the parsed assignments, with ResourceNames as Project formats them.
                For Each T As Microsoft.Office.Interop.MSProject.Task In MyProject.Tasks
                    Dim ct As New CustomTask With {
                            .TaskID = T.ID,
                            .TaskName = T.Name,
                            .TaskDescription = T.Notes,
                            .WorkType = T.Text1, ' Not initially but from the file
                            .TaskWork = T.Work,
                            .TaskDuration = T.Duration,
                            .TaskResource = T.ResourceNames, ' These should be a comma separated list of resources
                            .TaskPredessors = T.Predecessors,
                            .TaskSuccessors = T.Successors,
                            .TaskNotes = T.Notes,
                            .OutlineLevel = T.OutlineLevel
                    }
                    UpdatedCustomSolution.CSTasks.Add(ct)
                Next

                ' Writes the template now, before the user's edits; SaveTemplate later writes it
                ' again with the finished tasks.
                MycustomSolutionsManager.UpdateCustomSolution(UpdatedCustomSolution)
                MyProject.ProjectSummaryTask.Name = UpdatedCustomSolution.ComponentName
            End If

            MyProject.DisplayProjectSummaryTask = True

            MessageBox.Show("Please update the tasks accordingly And Then save the template")
        End If
        If CustomSolution Is Nothing Then
            LastMethod = ""
            MyProject.Application.FileCloseEx(Microsoft.Office.Interop.MSProject.PjSaveType.pjDoNotSave)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Makes sure every task in the active project has a work type in Text1, and that each work
    ''' type is recorded in WorkTypes.xml in the working folder. Unknown names prompt for a
    ''' description and are appended to the file at once with the next free ID. Returns False at the
    ''' first task without a work type, or the first description prompt left blank; work types added
    ''' before that stay in the file.
    ''' </summary>
    Public Function CheckAndAddWorkTypes() As Boolean
        Dim activeProject As Microsoft.Office.Interop.MSProject.Project = Add_dev_item.msProjectApp.ActiveProject
        Dim xmlFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")
        Dim workTypes As New List(Of WorkType)
        Dim xmlns As String = "http://www.example.com/WorkTypes.xsd" ' Define the namespace

        If File.Exists(xmlFilePath) Then
            Dim doc As XDocument = XDocument.Load(xmlFilePath)
            ' Elements are matched in the given XML namespace, and each WorkType needs all four
            ' child elements. A missing element makes .Value throw, and a non-numeric ID makes
            ' Integer.Parse throw; neither is caught here.
            For Each wt As XElement In doc.Descendants(XName.Get("WorkType", xmlns))
                Dim workTypeID As Integer = Integer.Parse(wt.Element(XName.Get("WorkTypeID", xmlns)).Value)
                Dim workTypeName As String = wt.Element(XName.Get("WorkTypeName", xmlns)).Value
                Dim workTypeTaskPrefix As String = wt.Element(XName.Get("WorkTypeTaskPrefix", xmlns)).Value
                Dim workTypeDescription As String = wt.Element(XName.Get("WorkTypeDescription", xmlns)).Value
                Dim loadedWorkType As New WorkType With {
                       .WorkTypeID = workTypeID,
                       .WorkTypeName = workTypeName,
                       .WorkTypeTaskPrefix = workTypeTaskPrefix,
                       .WorkTypeDescription = workTypeDescription
                   }
                workTypes.Add(loadedWorkType)
            Next
        End If

        ' Tasks are read as Object, so Text1 is late-bound; comparing it with "" treats an empty
        ' Text1 as missing.
        For Each t As Object In activeProject.Tasks
            If t.Text1 = "" Then
                MessageBox.Show("All tasks must have a work type assigned before saving the template")
                Return False
            End If
            ' Matching is by exact, case-sensitive name. A new type is added to workTypes straight
            ' away, so a later task with the same name matches it instead of prompting again.
            Dim matchedWorkType As WorkType = workTypes.FirstOrDefault(Function(wt) wt.WorkTypeName = t.Text1)
            If matchedWorkType Is Nothing Then
                Dim workTypeDescription As String = InputBox("Enter a description for the New work type " & t.Text1, "New Work Type")
                If Not workTypeDescription = "" Then
                    Dim newWorkTypeID As Integer
                    ' IDs continue from the highest existing one: with IDs 1, 2 and 5 the new type
                    ' gets 6, and an empty list starts at 1. The prefix is the uppercased first
                    ' letter, so "assembly" gets "A".
                    If workTypes.Count > 0 Then
                        newWorkTypeID = workTypes.Max(Function(wt) wt.WorkTypeID) + 1
                    Else
                        newWorkTypeID = 1
                    End If
                    Dim newWorkType As New WorkType With {
                   .WorkTypeID = newWorkTypeID,
                   .WorkTypeName = t.Text1,
                   .WorkTypeDescription = workTypeDescription,
                   .WorkTypeTaskPrefix = t.Text1.Substring(0, 1).ToUpper()
            }
                    workTypes.Add(newWorkType)

                    ' Prepare the new work type entry to be appended
                    Dim newWorkTypeElement As XElement = New XElement(XName.Get("WorkType", xmlns),
                                                            New XElement(XName.Get("WorkTypeID", xmlns), newWorkType.WorkTypeID),
                                                            New XElement(XName.Get("WorkTypeName", xmlns), newWorkType.WorkTypeName),
                                                            New XElement(XName.Get("WorkTypeTaskPrefix", xmlns), newWorkType.WorkTypeTaskPrefix),
                                                            New XElement(XName.Get("WorkTypeDescription", xmlns), newWorkType.WorkTypeDescription)
                                                        )

                    ' The file is loaded and saved again for each new type, so every accepted type
                    ' is kept even if a later task ends the check early. When no file exists, a
                    ' new WorkTypes root is created around the element.
                    Dim XDoc As XDocument
                    ' Check if the file exists
                    If File.Exists(xmlFilePath) Then
                        ' Load the existing XDocument
                        XDoc = XDocument.Load(xmlFilePath)
                        XDoc.Root.Add(newWorkTypeElement)
                    Else
                        ' Create a new XDocument if the file doesn't exist
                        XDoc = New XDocument(
                                            New XElement(XName.Get("WorkTypes", xmlns), newWorkTypeElement)
                                        )
                    End If

                    ' Save the updated or new XDocument to the file
                    XDoc.Save(xmlFilePath)

                Else
                    MessageBox.Show("Description for the New work type Is required.")
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Stores the active template project as a CustomSolution. It refuses when no component ID was
    ''' assigned or when the summary-task name does not match the component name, then checks work
    ''' types. It builds the solution from CustomSolutionValues, the project's cost and duration,
    ''' and every task's fields, and writes it through UpdateCustomSolution. Finally it closes the
    ''' project without saving and, outside admin mode, checks the template file back in.
    ''' </summary>
    Public Sub SaveTemplate()
        Dim CreatedProject As New CustomSolution
        Dim NewList As List(Of CustomSolution)
        Dim UpdatedCustomSolution As CustomSolution
        Dim MycustomSolutionsManager As New CustomSolutionsManager
        Dim MyProject As Microsoft.Office.Interop.MSProject.Project
        Dim t As Microsoft.Office.Interop.MSProject.Task
        Dim MatProcResource As Microsoft.Office.Interop.MSProject.Resource = Nothing

        ' A negative CS_ComponentID is refused; CreateTemplate sets it from GetNextID and
        ' EditTemplate sets it from the chosen template's ID.
        If Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID < 0 Then
            MessageBox.Show("No template was selected so we cannot continue! Please try editing or creating again.")
            Exit Sub
        End If

        ' CheckInFile is reached only at the end of the successful path, so each early exit below
        ' returns with the file still checked out.
        TemplateFileManager.CheckOutFile()

        MyProject = Add_dev_item.msProjectApp.ActiveProject

        ' CreateTemplate and EditTemplate name the summary task after the component, so a mismatch
        ' means another project is active. LastMethod is cleared so the next template command does
        ' not ask about a cancel.
        If Not MyProject.ProjectSummaryTask.Name = Globals.ThisAddIn.CustomSolutionValues.ComponentName Then
            MessageBox.Show("The project name does not match the component name. Did you switch to another project?")
            LastMethod = ""
            Exit Sub
        End If

        MyProject.Application.OutlineShowAllTasks()
        MyProject.Application.OptionsSchedule(, , , , , Microsoft.Office.Interop.MSProject.PjTaskFixedType.pjFixedWork)
        MyProject.Application.SetTaskMode(False)

        'Ok we are saving a template. Before we can do it we have to check if we have a worktype specified for all tasks.
        'We are doing this here so as to avoid the worktype not having a value for the custom solutions list.
        'Also each task in the project tasks hold the name of the worktype not the id! so it must be added Worktype and the worktype id added to the template when writing to xml
        If Not CheckAndAddWorkTypes() Then
            'Cannot continue regarding checking and adding worktypes
            Exit Sub
        End If

        ' LastMethod is cleared only once work types pass. A failed check leaves it set, so the
        ' next CreateTemplate or EditTemplate still asks before closing the active project.
        LastMethod = ""
        For Each R As Microsoft.Office.Interop.MSProject.Resource In MyProject.Resources
            If R.Name = "Material_Procurement" Then
                MatProcResource = R
                Exit For
            End If
        Next

        If MatProcResource Is Nothing Then
            MatProcResource = MyProject.Resources.Add("Material_Procurement")
            MatProcResource.StandardRate = 1
            MatProcResource.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
        End If

        ' Cost comes from the project total rather than from the entered value; with
        ' Material_Procurement at a rate of 1, that total includes its units. LeadTime converts
        ' the project duration from minutes to 8-hour days: 14,400 minutes gives 30.
        CreatedProject = New CustomSolution With {
                .ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName,
                .ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription,
                .CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID,
                .ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption,
                .ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType,
                .ComponentCost = MyProject.Cost,
                .ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID,
                .OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName,
                .PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber,
                .LeadTime = (MyProject.Duration / (8 * 60))
            }

        UpdatedCustomSolution = CreatedProject
        If MyProject.Tasks.Count > 0 Then
            UpdatedCustomSolution.CSTasks = New List(Of CustomTask)
            For Each t In MyProject.Tasks
                ' If(value, default) substitutes the default only when the task property is
                ' Nothing; an empty string or a 0 is kept as it is.
                Dim ct As New CustomTask With {
                        .TaskID = t.ID,
                        .TaskName = If(t.Name, "Task" & t.ID),
                        .TaskDescription = If(t.Notes, String.Empty),
                        .WorkType = If(t.Text1, String.Empty),
                        .TaskWork = If(t.Work, 0),
                        .TaskDuration = If(t.Duration, 0),
                        .TaskResource = If(t.ResourceNames, String.Empty), ' These should be a comma-separated list of resources
                        .TaskPredessors = If(t.Predecessors, String.Empty),
                        .TaskSuccessors = If(t.Successors, String.Empty),
                        .TaskNotes = If(t.Notes, String.Empty),
                        .OutlineLevel = t.OutlineLevel
                        }
                UpdatedCustomSolution.CSTasks.Add(ct)
            Next

            ' Add update logic
            If Not MycustomSolutionsManager.UpdateCustomSolution(UpdatedCustomSolution) Then
                ' On failure the template project stays open and the file stays checked out, so
                ' the save can be attempted again.
                MessageBox.Show("Failed to update the custom solution.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        ' Closing without saving discards the temporary project; the template then exists only in
        ' what UpdateCustomSolution stored.
        MyProject.Application.FileCloseEx(Microsoft.Office.Interop.MSProject.PjSaveType.pjDoNotSave)

        If Globals.ThisAddIn.AdminMode = False Then
            TemplateFileManager.CheckInFile(UpdatedCustomSolution.ComponentName, UpdatedCustomSolution.CS_ComponentID)
        End If

    End Sub

    ''' <summary>
    ''' For projects held on a server, it publishes after a Yes, but only when the project is
    ''' checked out (CanCheckIn is True). For local projects it falls back to SendTaskAssignments,
    ''' which drafts emails instead.
    ''' </summary>
    Public Sub UpdateTeam()
        Try
            If Add_dev_item.MyProject Is Nothing Then
                MessageBox.Show("There is nothing to send!", "Update Team")
                Exit Sub
            End If

            If Not Add_dev_item.MyProject.ServerURL Is Nothing Then
                If Add_dev_item.MyProject.CanCheckIn = False Then
                    MessageBox.Show("The project is not checked out.", "Update Team")
                    Exit Sub
                End If
                Dim DialogResult As DialogResult
                Dim msg As String = "Would you like to publish the schedule so that the team members are notified?"
                DialogResult = MessageBox.Show(msg, "Update Team", MessageBoxButtons.YesNo)
                If DialogResult = vbYes Then
                    Add_dev_item.MyProject.Application.Publish()
                End If
            Else
                SendTaskAssignments()
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred in UpdateTeam: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a null or empty name, or for any name containing one of the listed
    ''' characters, such as "Pump A/B" or "50% unit"; "Pump A-B" passes. All other characters,
    ''' including spaces and dots, are accepted.
    ''' </summary>
    Private Function IsSharePointFriendly(name As String) As Boolean

        ' Check for invalid characters
        Dim invalidChars As Char() = {
        "~"c, """"c, "#"c, "%"c, "&"c, "*"c, ":"c, "<"c, ">"c, "?"c, "/"c, "\"c, "{"c, "|"c, "}"c
    }
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(invalidChars) >= 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects one line per assignment, grouped by resource name, and flags each task that has
    ''' assignments through Flag1 and Flag2. It then opens one mail draft per resource that has
    ''' lines and an email address, using a mailto link handed to the default mail handler.
    ''' Resources without an address get no draft and no notice.
    ''' </summary>
    Public Sub SendTaskAssignments()
        Dim ResourceEmails As New Dictionary(Of String, List(Of String))
        Dim rList As Microsoft.Office.Interop.MSProject.Resource

        If Add_dev_item.MyProject.Tasks.Count = 0 Then
            MessageBox.Show("There are no tasks in the project.")
            Exit Sub
        End If

        For Each T In Add_dev_item.MyProject.Tasks
            If T.ResourceNames <> "" Then

                ' Check for assignments and prepare emails
                For Each A In T.Assignments
                    Dim resourceName As String = A.ResourceName
                    ' RemainingWork is in minutes, so 450 shows as 7.5 hours.
                    Dim assignmentInfo As String = T.Name & ": " & A.RemainingWork / 60 & " hours remaining"

                    ' The dictionary is keyed by the assignment's resource name and looked up by
                    ' the resource's Name below, so lines reach a resource only when the two names
                    ' match exactly.
                    If Not ResourceEmails.ContainsKey(resourceName) Then
                        ResourceEmails(resourceName) = New List(Of String)
                    End If

                    ResourceEmails(resourceName).Add(assignmentInfo)

                    ' Set Flag1
                    T.Flag1 = True
                Next

                If T.Flag2 = False Then
                    T.Flag2 = True
                End If
            End If

        Next

        ' Generate adnd send emails for each resource that has tasks
        For Each rList In Add_dev_item.MyProject.Resources
            If ResourceEmails.ContainsKey(rList.Name) AndAlso Not String.IsNullOrEmpty(rList.EMailAddress) Then
                ' Construct the email body
                Dim subject As String = "Task Assignments"
                Dim body As String = "Here are your task assignments for project: " & Add_dev_item.MyProject.Name & vbCrLf & String.Join(vbCrLf, ResourceEmails(rList.Name))
                ' Create the mailto link with subject and body
                Dim mailtoLink As String = $"mailto:{rList.EMailAddress}?subject={Uri.EscapeDataString(subject)}&body={Uri.EscapeDataString(body)}"
                ' Start the email client with the mailto link
                Process.Start(mailtoLink)
            End If
        Next

        ' Inform the user that all emails have been generated
        MessageBox.Show("All team Emails have been generated for you to send.", "Generating Emails")

    End Sub

    ''' <summary>
    ''' Prepares the active project's task fields for template work, unless the WorkType enterprise
    ''' field is present. It adds the WorkType and Work columns, renames five task fields (Text2,
    ''' Number1 to Number3, and Text1) to the names templates use, and fills the Text1 value list
    ''' with work types so tasks can pick from them. Errors while building the list are reported and
    ''' swallowed.
    ''' </summary>
    Public Sub RenameCustomFields()
        Dim MycustomSolutionsManager As New CustomSolutionsManager
        Dim oldName As String
        Dim newName As String
        Dim pjFieldName As String
        Dim visible As Boolean

        ' Activate the project
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
        Add_dev_item.MyProject.Activate()
        'if the background project has the enterprise fields, then the custom fields can no longer be modified.
        If EnterpriseFieldsExist() Then
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("This project is connected to a Project Web App (PWA) instance. Custom fields are managed at the server level.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Exit Sub
        End If

        'If we are connected to Project online then all fields will be fixed and cant be renamed - only project level custom fields can.
        'Actually in task fields there is a field called WorkType! : we need to be able to check for those and flag that FIELD correctly.
        Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", , 2, , False, 255, 1, , 1, , , , 8)
        Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", , 2, , False, 255, 1, 5, 1, , , , 8)
        Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
        Add_dev_item.msProjectApp.ColumnBestFit(8)
        Add_dev_item.msProjectApp.SetSplitBar(10)

        ' Rename fields
        RenameCustomField("PartNumber", Microsoft.Office.Interop.MSProject.PjField.pjTaskText2)
        ' Each rename goes through RenameCustomField, which skips a field already renamed to
        ' something else, so an existing user naming is kept.
        RenameCustomField("ComponentID", Microsoft.Office.Interop.MSProject.PjField.pjTaskNumber1)
        RenameCustomField("QTY", Microsoft.Office.Interop.MSProject.PjField.pjTaskNumber2)
        RenameCustomField("CSComponentID", Microsoft.Office.Interop.MSProject.PjField.pjTaskNumber3)
        RenameCustomField("WorkType", Microsoft.Office.Interop.MSProject.PjField.pjTaskText1)

        ' Work types come from CustomSolutionsManager.GetWorkTypes and feed the value list in both
        ' branches below.
        Dim WorkTypes As List(Of WorkType) = MycustomSolutionsManager.GetWorkTypes
        ' Populate WorkType list
        Try
            Dim ListModified As Boolean = False

            ' Get the original name of the pjTaskText1 custom field
            Dim originalName = Add_dev_item.MyProject.Application.CustomFieldGetName(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1)
            If Not originalName = Add_dev_item.MyProject.Application.FieldConstantToFieldName(Microsoft.Office.Interop.MSProject.PjField.pjTaskText1) Then
                ListModified = True
            End If
            If ListModified = False Then
                ' Set worktypes back to pjtextField1
                ' Enable value list for the renamed pjTaskText1 field
                Add_dev_item.MyProject.Application.CustomFieldValueList(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, True, "Build")

                ' Configure outline codes for the built-in Text1 field (assuming you renamed pjTaskText1 to "Build")
                Add_dev_item.MyProject.Application.CustomOutlineCodeEditEx(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1)

                ' Ensure the value list is set and edited
                Add_dev_item.MyProject.Application.CustomFieldPropertiesEx(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeValueList, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcNone, False)

                For Each item In WorkTypes
                    Add_dev_item.MyProject.Application.CustomFieldValueListAdd(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, item.WorkTypeName, item.WorkTypeDescription)
                Next
            Else
                'We are going to renamed pjTaskText1 field to be renderd to build
                'we need to get the list of worktyypes and look for a match for the custom field renamed to build.
                'if the worktypename exists as a field we simply set the value when doing procurement tasks, 
                ' if not we dont. hence we need to have a limit on the project which is connedted to PWA as to which choices we can make.
                ' this limit will be imposed as the fields will not exist so will not be added in the project and we can monitor and stop them.
                ' so some sort of verification is needed for each project.
                Dim MyWorkTypes As New HashSet(Of String)
                ' Values already typed into tasks are gathered into a HashSet, so each distinct
                ' name is added to the value list once, with itself as description, before the
                ' stored work types are added.
                For Each t As Microsoft.Office.Interop.MSProject.Task In Add_dev_item.MyProject.Tasks
                    If Not t Is Nothing Then
                        If Not String.IsNullOrEmpty(t.Text1) Then
                            MyWorkTypes.Add(t.Text1)
                        End If
                    End If
                Next

                Add_dev_item.MyProject.Application.CustomFieldValueList(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, True, "Build")

                ' Configure outline codes for the built-in Text1 field (assuming you renamed pjTaskText1 to "Build")
                Add_dev_item.MyProject.Application.CustomOutlineCodeEditEx(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1)

                ' Ensure the value list is set and edited
                Add_dev_item.MyProject.Application.CustomFieldPropertiesEx(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeValueList, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcNone, False)

                For Each Item In MyWorkTypes
                    Add_dev_item.MyProject.Application.CustomFieldValueListAdd(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, Item, Item)
                Next
                For Each item In WorkTypes
                    Add_dev_item.MyProject.Application.CustomFieldValueListAdd(Microsoft.Office.Interop.MSProject.PjCustomField.pjCustomTaskText1, item.WorkTypeName, item.WorkTypeDescription)
                Next
            End If

        Catch ex As Exception
            MessageBox.Show("An error occurred while creating the worktype list: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Renames one task field unless IsCustomFieldNameInUse reports that it already carries another
    ''' custom name. Any interop error is shown only in debug mode, and the field stays as it was.
    ''' </summary>
    Private Sub RenameCustomField(customFieldName As String, pjfieldID As Microsoft.Office.Interop.MSProject.PjField)
        Try
            ' Check if the custom field name is already in use correctly
            If IsCustomFieldNameInUse(customFieldName, pjfieldID) Then
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("The custom field name '" & customFieldName & "' is already in use.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                Exit Sub
            End If

            ' Rename the custom field
            Add_dev_item.MyProject.Application.CustomFieldRename(pjfieldID, customFieldName)

        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("Error renaming custom field '" & customFieldName & "': " & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Compares the field's current name with the requested name and with its built-in name.
    ''' Already holding the requested name gives False, so the rename just reapplies it. Holding any
    ''' other custom name gives True, which keeps that name. Holding the built-in name gives False,
    ''' so the field gets renamed. For Number2: "QTY" gives False, "Count" gives True, and "Number2"
    ''' gives False.
    ''' </summary>
    Private Function IsCustomFieldNameInUse(customFieldName As String, pjfieldID As Microsoft.Office.Interop.MSProject.PjField) As Boolean
        Dim currentCustomName As String = Add_dev_item.MyProject.Application.CustomFieldGetName(pjfieldID)
        Dim defaultFieldName As String = Add_dev_item.MyProject.Application.FieldConstantToFieldName(pjfieldID)

        ' Check if the current field name matches the new name
        If currentCustomName = customFieldName Then
            'No change needed, hence no duplicate is found
            Return False
        End If
        ' Check if the field has already been renamed to another name
        If currentCustomName <> defaultFieldName Then
            Return True
        End If

        'currently the other task fields we are looking for are pjNewTasks in Project client, these are for non custom tasks. We intend to call these
        'Build, Configure..
        Return False ' No duplicate found
    End Function

    ''' <summary>
    ''' Runs ACS on three fixed sample tasks and one resource of capacity 3; the optimized result is
    ''' not read back or written to any project.
    ''' </summary>
    Public Sub OptimizeProjectSchedule()
        Dim acsTasks As New List(Of ACSTask) From {
        New ACSTask With {.Name = "Task1", .Duration = 3, .Demand = 2, .Lag = 0},
        New ACSTask With {.Name = "Task2", .Duration = 2, .Demand = 1, .Lag = 1},
        New ACSTask With {.Name = "Task3", .Duration = 4, .Demand = 3, .Lag = 2}
    }

        Dim acsResources As New List(Of ACSResource) From {
        New ACSResource With {.Name = "Resource1", .Capacity = 3}
    }

        Dim Optimizer As New ACS(acsTasks, acsResources)
        Optimizer.OptimizeSchedule()
    End Sub
    ''' <summary>
    ''' Runs Project's own levelling, in standard order and week by week, over the range from today
    ''' to the project finish. StatusDate is set to today first because it is passed as the start of
    ''' the levelling range.
    ''' </summary>
    Public Sub LevelProject()
        InitializeProject()
        Add_dev_item.MyProject.StatusDate = DateAndTime.Today
        Add_dev_item.MyProject.Application.LevelingOptionsEx(False,
               False,
               True,
               Microsoft.Office.Interop.MSProject.PjLevelOrder.pjLevelStandard,
               False,
               Add_dev_item.MyProject.StatusDate,
               Add_dev_item.MyProject.Finish,
               Microsoft.Office.Interop.MSProject.PjLevelPeriodBasis.pjWeekByWeek,
               False,
               False,
               True,
               False
           )
        ' LevelNow(True) levels the entire project rather than only the selected resources.
        Add_dev_item.MyProject.Application.LevelNow(True)
    End Sub


End Module
