Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject
Imports System.IO

Module ModuleGeneral
#Region "Globals"
    Private LastMethod As String
#End Region
#Region "General"
    Sub InitializeProject()
        Try

            If Add_dev_item.msProjectApp Is Nothing Then
                Add_dev_item.msProjectApp = Globals.ThisAddIn.Application
            End If
            If Add_dev_item.msProjectApp IsNot Nothing Then
                If Add_dev_item.msProjectApp.ActiveProject Is Nothing Then
                    MessageBox.Show("No project is currently active. Setting it!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If Add_dev_item.msProjectApp.Projects.Count > 0 Then
                        ' With no active project, the last project in the Projects collection is
                        ' taken and activated.
                        Add_dev_item.MyProject = Add_dev_item.msProjectApp.Projects(Add_dev_item.msProjectApp.Projects.Count)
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

            Dim materialResource As Resource = Nothing
            For Each myresource As Resource In Add_dev_item.MyProject.Resources
                If myresource.Name = "Material_Procurement" Then
                    materialResource = myresource
                    Exit For
                End If
            Next

            If materialResource Is Nothing Then
                materialResource = Add_dev_item.MyProject.Resources.Add("Material_Procurement")
                ' A standard rate of 1 makes each unit of this material cost one currency unit, so
                ' quantities assigned to it read directly as cost.
                materialResource.StandardRate = 1
                materialResource.Type = PjResourceTypes.pjResourceTypeMaterial
            End If

            ' Automatic leveling is turned off so that leveling happens only when LevelProject or
            ' LevelMe asks for it.
            If Add_dev_item.MyProject.Application.AutoLevel Then
                MessageBox.Show("Auto leveling is enabled. Disabling it.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Add_dev_item.MyProject.Application.AutoLevel = False
            End If

            Add_dev_item.MyProject.Application.LevelingOptions(False)

            ' Check for Enterprise Custom Fields
            If Not EnterpriseFieldsExist() Then
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Enterprise fields do not exist in this project.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

                ' Exit Sub leaves the whole routine, so the template file step after the Try runs
                ' only when the enterprise fields exist or when the block threw.
                Exit Sub
            End If

        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred initializing the app: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End Try
        ' This runs whether the Try succeeded or failed, but not after the Exit Sub above.
        TemplateFileManager.ManageCustomSolutionsFile()
    End Sub
    Private Function EnterpriseFieldsExist() As Boolean

        Try
            ' Check if the enterprise custom field WorkType exists
            Dim workTypeField As PjField = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
            Return True
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                Add_dev_item.AppendLog("We checked for Worktype and got this : " & ex.Message)
            End If

            ' Handle the error if the field doesn't exist
            Err.Clear()
            ' Every lookup failure, whatever the cause, is reported as the field not existing.
            Return False
        End Try

    End Function

    Public Sub Archive()  'Sets up the schedule so that we can automaticly archive tasks and completed work 
        Try
            InitializeProject()
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
            Dim trow As Task

            Dim myCount As Integer = 0
            ' All outline levels are expanded first so that collapsed subtasks are reached in the
            ' pass below.
            Add_dev_item.MyProject.Application.OutlineShowAllTasks()

            'Perform scan of task tree To id completed tasks
            For Each trow In Add_dev_item.MyProject.Tasks
                If Not trow Is Nothing Then
                    If trow.Active Then
                        If trow.PercentComplete = 100 Then
                            If trow.Summary = False Then
                                trow.IsPublished = False
                                myCount += 1
                            End If
                        ElseIf trow.PercentComplete = 0 Then
                            ' Untouched leaf tasks are made inactive so they drop out of the
                            ' schedule and its totals.
                            If trow.Summary = False Then
                                trow.Active = False
                                myCount += 1
                            End If
                        ElseIf trow.PercentComplete < 100 Then
                            ' This branch catches 1 to 99 percent, since 100 and 0 are handled
                            ' above.
                            If trow.Summary = False Then
                                ' Remaining work is in minutes, so dividing by 60 keeps it in
                                ' hours in Number10 before it is zeroed. 480 minutes is stored as
                                ' 8.
                                trow.Number10 = trow.RemainingWork / 60
                                trow.RemainingWork = 0
                                trow.IsPublished = False
                                myCount += 1
                            End If
                        End If
                    End If
                End If
            Next
            ' Summaries are handled in a separate pass after every leaf task has been changed.
            For Each trow In Add_dev_item.MyProject.Tasks
                If Not trow Is Nothing Then
                    If trow.Active Then
                        If trow.PercentComplete = 0 Then
                            If trow.Summary = True Then
                                trow.Active = False
                                myCount += 1
                            End If
                        End If
                    End If
                End If
            Next
            'Update the enterprise value
            If Add_dev_item.MyProject.ServerURL IsNot Nothing Then
                'Get the id for the custom enterprise field then set it using the id 
                ' Get the field ID for "ArchiveStatus"
                Dim archiveStatusFieldId As Long
                Try
                    ' Two spellings of the archive field are tried, each in its own Try, so a
                    ' missing one does not stop the other from being set.
                    archiveStatusFieldId = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("ArchiveStatus", PjFieldType.pjProject)
                    ' Set the field value
                    Add_dev_item.MyProject.ProjectSummaryTask.SetField(CInt(archiveStatusFieldId), "Archive")
                Catch ex As Exception
                    ' Handle the error if the field name doesn't exist
                    If Globals.ThisAddIn.Gdebug = True Then
                        MessageBox.Show("Field 'ArchiveStatus' does not exist: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                End Try

                ' Get the field ID for "Archive_Status"
                Try
                    archiveStatusFieldId = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("Archive_Status", PjFieldType.pjProject)
                    ' Set the field value
                    Add_dev_item.MyProject.ProjectSummaryTask.SetField(CInt(archiveStatusFieldId), "Archive")
                Catch ex As Exception
                    ' Handle the error if the field name doesn't exist
                    If Globals.ThisAddIn.Gdebug = True Then
                        MessageBox.Show("Field 'Archive_Status' does not exist: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                End Try

            End If
            ' Begin asking to auto archive tasks 
            If myCount > 0 Then
                ' myCount counts every task changed in either pass. The publish question is asked
                ' in both outcomes.
                Dim usercheck As DialogResult = MessageBox.Show("Task Publishing parameters have changed! [" & myCount & "]" & vbCr & _
                                                     "Previous remaining work is in the Number10 column." & _
                                                     "Would you like to Publish the schedule!", "Archive Setup Success!", MessageBoxButtons.YesNo)
                If usercheck = DialogResult.Yes Then
                    Add_dev_item.MyProject.Application.Publish()
                End If
            Else
                Dim usercheck As DialogResult = MessageBox.Show("No tasks needed to be changed!" & _
                                                    "Would you like to Publish the schedule!", "Archive Setup Success!", MessageBoxButtons.YesNo)
                If usercheck = DialogResult.Yes Then
                    Add_dev_item.MyProject.Application.Publish()
                End If

            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred in archiive: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub 'Sets up the schedule so that we can automaticly archive tasks and completed work 
    Public Sub CheckSchedule()  'Checks the schedule and tells the user where to resolve issues like overallocations and lag
        Try
            InitializeProject()
            If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
                MsgBox("We have switched to this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()

            For Each trow As Task In Add_dev_item.MyProject.Tasks
                If trow.Summary Then
                    If trow.Assignments.Count <> 0 Then
                        For i As Integer = trow.Assignments.Count To 1 Step -1
                            ' Assignments on summary tasks are removed before leveling so that
                            ' only leaf work is leveled. These deletions are not part of the
                            ' CheckSchedule undo group.
                            trow.Assignments.Item(i).Delete()
                        Next
                    End If
                End If
            Next
            ' The undo group wraps both leveling passes, so one undo reverses LevelProject and
            ' LevelMe together.
            Add_dev_item.MyProject.Application.OpenUndoTransaction("CheckSchedule")
            ' Project's own leveling runs first, and the optimiser pass then works from the
            ' leveled dates.
            LevelProject()
            LevelMe()
            Add_dev_item.MyProject.Application.CloseUndoTransaction()
            MessageBox.Show("The schedule has been checked. Resource assignments have been leveled via our best effort." & vbCr & _
                            "Please review!")
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub 'Checks the schedule and tells the user where to resolve issues like overallocations 
    Public Sub LevelMe() '- SetpTo Level Current Schedule 
        Dim myACS As ACS
        Dim tasks As New List(Of ACSTask)()
        Dim myTask As ACSTask
        Dim myResource As ACSResource
        Dim resources As New List(Of ACSResource)()
        InitializeProject()
        Dim currentDate As DateTime = Now
        ' The status date is only set when it is empty. An existing status date drives the week
        ' calculation.
        If Not IsDate(Add_dev_item.MyProject.StatusDate) Then
            Add_dev_item.MyProject.StatusDate = currentDate
        End If

        Dim statusDate As Date = Add_dev_item.MyProject.StatusDate
        ' DayOfWeek counts Sunday as 0, so subtracting 1 makes Monday 0. Sunday gives -1 and is
        ' wrapped to 6. A Wednesday status date gives 2 and steps back to Monday.
        Dim dayOffset As Integer = CInt(statusDate.DayOfWeek) - 1
        If dayOffset < 0 Then
            dayOffset += 7
        End If

        ' AddDays keeps the time of day, so the start of the week is Monday at the status date's
        ' clock time, not at midnight.
        Dim startOfWeek As Date = statusDate.AddDays(-dayOffset)
        If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
            MsgBox("We have switched to this project")
        End If
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
        Add_dev_item.MyProject.Activate()
        ' Loop through the work resources in the project

        Try
            For Each projResource As Resource In Add_dev_item.MyProject.Resources
                ' Only work resources go to the optimiser; material and cost resources carry no
                ' capacity here.
                If projResource.Type = PjResourceTypes.pjResourceTypeWork Then
                    myResource = New ACSResource()
                    myResource.RID = projResource.UniqueID
                    ' MaxUnits is a fraction of full time, so capacity is in hours per day. A
                    ' MaxUnits of 1 gives 8, and 0.5 gives 4.
                    myResource.Capacity = projResource.MaxUnits * 8
                    resources.Add(myResource)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("An error occurred while adding resources: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Try
            For Each a_task As Task In Add_dev_item.MyProject.Tasks
                If a_task IsNot Nothing AndAlso a_task.Summary = False Then
                    ' Only leaf tasks that are active, unfinished and have remaining work go to
                    ' the optimiser.
                    If (a_task.RemainingWork <> 0 And a_task.PercentComplete < 100 And a_task.Active) Then
                        ' Check if the task has assignments
                        If a_task.Assignments.Count > 0 Then
                            ' Initialize a variable to hold the assignment with the highest remaining work
                            Dim maxRemainingWork As Double = 0
                            Dim dominantAssignment As Assignment = Nothing

                            ' Loop through each assignment in the collection
                            For Each curassignment As Assignment In a_task.Assignments
                                ' Check if the current assignment has more remaining work than the previously found maximum
                                If (curassignment.RemainingWork > maxRemainingWork And curassignment.ResourceType = PjResourceTypes.pjResourceTypeWork) Then
                                    maxRemainingWork = curassignment.RemainingWork
                                    dominantAssignment = curassignment
                                End If
                            Next
                            ' Now, dominantAssignment holds the work assignment with the most remaining work
                            If dominantAssignment IsNot Nothing Then
                                ' Offsets of the task start and finish from the project start
                                Dim projectStart As Date = Add_dev_item.MyProject.Start
                                ' DateDiff subtracts the first date from the second, so each value
                                ' is the project start minus the task date, in days. A task
                                ' starting 4 days before the project start gives 4. A task
                                ' starting 4 days after gives -4.
                                Dim startDayOffset As Integer = DateDiff(DateInterval.Day, a_task.Start, projectStart)
                                Dim endDayOffset As Integer = DateDiff(DateInterval.Day, a_task.Finish, projectStart)
                                ' Only the start offset is clamped to zero; the end offset can
                                ' stay negative.
                                If startDayOffset < 0 Then
                                    startDayOffset = 0
                                End If
                                ' Tasks whose assignments are all non-work resources produce no
                                ' ACSTask, so the loop below leaves them unchanged.
                                myTask = New ACSTask With {
                                    .Name = a_task.Name,
                                    .ID = a_task.ID,
                                    .Duration = a_task.Duration,
                                    .Demand = dominantAssignment.RemainingWork,
                                    .Lag = a_task.LevelingDelay,
                                    .StartDate = startDayOffset,
                                    .EndDate = endDayOffset,
                                    .RID = dominantAssignment.Resource.UniqueID
                                }
                                tasks.Add(myTask)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("An error occurred while adding tasks: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        myACS = New ACS(tasks, resources)

        ' Optimize the schedule
        myACS.OptimizeSchedule()

        ' Apply the optimized lags and start offsets to the project tasks
        For Each myprojTask As Task In Add_dev_item.MyProject.Tasks
            ' Tasks are matched on ID. A project task with no matching ACSTask is left as it is.
            For Each myacstask As ACSTask In myACS.ACStasks
                If myprojTask IsNot Nothing AndAlso myacstask.ID = myprojTask.ID Then
                    ' A task that has not started and has an optimised lag takes that lag as a
                    ' leveling delay. Every other matched task is rescheduled with UpdateProject
                    ' instead.
                    If myprojTask.PercentComplete = 0 And myacstask.Lag > 0 Then
                        myprojTask.LevelingDelay = myacstask.Lag
                    Else
                        ' UpdateProject is called with False, so the task must be the selected
                        ' one. EditGoTo selects it before the date is worked out.
                        Add_dev_item.MyProject.Application.EditGoTo(myprojTask.ID)
                        Dim NewDate As Date
                        ' StartDate is a day count. A positive count moves the task start later by
                        ' that many days, for example 3 becomes "3d". Zero or a negative count
                        ' moves it earlier by the absolute value.
                        If myacstask.StartDate > 0 Then
                            NewDate = Add_dev_item.MyProject.Application.DateAdd(myprojTask.Start, Math.Abs(myacstask.StartDate) & "d")
                        Else
                            NewDate = Add_dev_item.MyProject.Application.DateSubtract(myprojTask.Start, Math.Abs(myacstask.StartDate) & "d")
                            ' An earlier date is never allowed before the Monday of the status
                            ' week. A start 10 days back from a Wednesday status date is clamped
                            ' to that Monday.
                            If NewDate < startOfWeek Then
                                NewDate = startOfWeek
                            End If
                        End If

                        Add_dev_item.MyProject.Application.UpdateProject(False, NewDate, PjProjectUpdate.pjReschedule)
                    End If

                    Exit For ' Exit the loop once the matching task is found
                End If

            Next
        Next
    End Sub
    Public Sub UpdateStatus() 'Updates the project to the end of the most recently ended week in order to update progress 
        Dim CurDate As Date
        Try
            InitializeProject()
            If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
                MsgBox("We have switched To this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
            'Let's show All tasks 
            Try
                Add_dev_item.MyProject.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            'Set the current date Get the start of the week 
            CurDate = Now
            'Set a landmark at the start of the current week (Monday)

            Dim dayOffset As Integer = CInt(CurDate.DayOfWeek) - 1
            If dayOffset < 0 Then
                dayOffset += 7
            End If

            ' AddDays keeps the time of day, so the update date is Monday at the current clock
            ' time.
            Dim startOfWeek As Date = CurDate.AddDays(-dayOffset)
            '   Update the project to the start of the week,
            '   then hide the summary tasks that are completed or inactive

            Try
                ' UpdateProc runs first because it sets the status date to Now itself. The Monday
                ' status date is set after it so the weekly update is not overwritten.
                UpdateProc()
                Add_dev_item.MyProject.StatusDate = startOfWeek  ' StatusDate
                ' The first argument True updates every task, not only the selected ones, up to
                ' the start of the week.
                Add_dev_item.MyProject.Application.UpdateProject(True, startOfWeek, PjProjectUpdate.pjReschedule)
                ' The status date returns to the current time once the update has used Monday.
                Add_dev_item.MyProject.StatusDate = CurDate
                For Each summaryTask As Task In Add_dev_item.MyProject.Tasks
                    If Not summaryTask Is Nothing Then
                        If summaryTask.Summary Then
                            If Not summaryTask.Active OrElse summaryTask.PercentComplete = 100 Then
                                summaryTask.OutlineHideSubTasks()
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("An Error occurred While updating the project   " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            MsgBox("The project has been updated To the current week!")


        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An Error occurred In update status " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub 'Updates the project to the end of the most recently ended week in order to update progress 
    Public Sub ChangeResource() 'Allows a project manager to change the resource on a task based on the resource ID and manipulate the remaining
        'work accordingly, for now we change from Resource A to Resource B ,in this manual mode we do not check for resources availability 
        'it will just start charging and putting work in the task from the assigned resource at the point the status date exists
        'this is to be commpleted manualy at this stage. There is no need to add complexity to this method! 
        Dim atask As Task, curAssignment As Assignment, my_Resource As Microsoft.Office.Interop.MSProject.Resource
        Dim myResource As String = 0
        Dim ResourceToAdd As String = 1
        InitializeProject()
        If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
            MsgBox("We have switched To this project")
        End If
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
        'Now look at all of the tasks and resources where a_task has your resoure
        Dim switchcheck As Boolean
        Dim remainingwork As Integer
        For Each atask In Add_dev_item.MyProject.Tasks
            If atask.RemainingWork > 0 Then
                If atask.Assignments.Count > 0 Then
                    For Each resAssignment As Assignment In atask.Assignments
                        If resAssignment.ResourceID = myResource Then
                            ' The remaining work is saved before being zeroed so the same amount
                            ' can be given to the new resource.
                            remainingwork = resAssignment.RemainingWork
                            curAssignment = resAssignment
                            curAssignment.RemainingWork = 0
                        End If
                        If resAssignment.ResourceID = ResourceToAdd Then
                            switchcheck = True
                        End If
                    Next
                    If switchcheck = False Then
                        curAssignment = atask.Assignments.Add(atask.ID, ResourceToAdd)
                        curAssignment.Work = remainingwork
                    End If
                    If switchcheck = True Then
                        curAssignment = atask.Assignments.Cast(Of Assignment)().First(Function(a) a.ResourceID = ResourceToAdd)
                        curAssignment.Work += remainingwork
                    End If

                End If
            End If
            ' The carried amount is reset for each task so one task's work is not added to the
            ' next.
            remainingwork = 0
            switchcheck = False
        Next

        MessageBox.Show("The remaining work For resource " & Add_dev_item.MyProject.Resources(myResource).Name & " has been" & " changed To " & Add_dev_item.MyProject.Resources(ResourceToAdd).Name)
    End Sub 'Allows a project manager to change the resource on a task based on the resource ID and manipulate the remaining
    Public Sub TransferTask()  ' NOT IN USE SHOULD ALLOW US TO  SEND A SUB TASK FROM ONE SUMMARY TASK TO ANOTHER
        InitializeProject()
        If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
            MsgBox("We have switched To this project")
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Activate()
        End If


    End Sub  'NOT IN USE SHOULD ALLOW US TO  SEND A SUB TASK FROM ONE SUMMARY TASK TO ANOTHER
    Public Sub ChangeManager()  'Copies the information from the top level project down to the tasks To enable notifications 
        'This creates a track-able way to see who the manager(s) are for this particular workpackage. It enables us To 
        'Delegate the ability to update status In the place all project managers are more comfortable –In Microsoft Project! 
        InitializeProject()
        If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
            MsgBox("We have switched To this project")
        End If
        Dim aTask As Microsoft.Office.Interop.MSProject.Task
        Dim ThisUserName As String = Add_dev_item.msProjectApp.UserName
        ' show all the tasks
        Add_dev_item.MyProject.Application.OutlineShowAllTasks()

        'Set the current user as status manager of all tasks

        For Each aTask In Add_dev_item.MyProject.Tasks

            If Not aTask Is Nothing Then
                ' An empty status manager on any task is taken to mean no server connection. The
                ' loop stops there, and tasks already passed keep the new manager.
                If aTask.StatusManagerName = "" Then
                    MsgBox("You need To be connected To a project server To run this command")
                    Exit For
                Else
                    aTask.StatusManagerName = ThisUserName
                End If
            End If
        Next
        MessageBox.Show("Changing Of the manager Is complete. Please update team.", "Change Manager", MessageBoxButtons.OK)
    End Sub
    Public Sub UpdateProc()
        Try
            InitializeProject()
            If Add_dev_item.MyProject.Name <> Add_dev_item.msProjectApp.ActiveProject.Name Then
                MsgBox("We have switched To this project")
            End If
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Try
                Add_dev_item.MyProject.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            Add_dev_item.MyProject.StatusDate = (Now())
            'Update the procurement tasks that are in progress
            Dim PCtask As Microsoft.Office.Interop.MSProject.Task
            Dim Updates As Integer

            Dim workTypeFieldId As PjField
            ' The WorkType enterprise field is used when Project can resolve it; otherwise the
            ' local Text1 field holds the work type.
            If EnterpriseFieldsExist() = True Then
                workTypeFieldId = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
            Else
                workTypeFieldId = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("Text1", PjFieldType.pjTask)
            End If

            For Each PCtask In Add_dev_item.MyProject.Tasks
                Try
                    ' Only tasks whose work type field contains "Proc" anywhere in its text are
                    ' handled. The resource check below also needs "Proc" in the resource names,
                    ' which a Material_Procurement assignment satisfies.
                    If Not PCtask Is Nothing AndAlso InStr(PCtask.GetField(workTypeFieldId), "Proc") > 0 Then

                        ' EditGoTo and SelectRow put the selection on this one task, because
                        ' UpdateProject with a first argument of False acts only on the selected
                        ' tasks.
                        Add_dev_item.MyProject.Application.EditGoTo(PCtask.ID)
                        Add_dev_item.MyProject.Application.SelectRow()
                        If PCtask.Active Then
                            If InStr(1, PCtask.ResourceNames, "Proc") > 0 Then
                                ' Procurement tasks that have not started are skipped, which is
                                ' what the closing message tells the user.
                                If PCtask.PercentComplete > 0 Then
                                    If Globals.ThisAddIn.Gdebug = True Then
                                        MsgBox("Procurement Task " & PCtask.Name & " is in progress at:" & PCtask.PercentComplete)
                                    End If

                                    ' This loop runs at most twice for a task. Answering No sets
                                    ' the finish to tomorrow, so on the next pass ReviewDate is
                                    ' later than Now and the loop exits.
                                    Do While PCtask.PercentComplete < 100
                                        Dim ReviewDate As Date = PCtask.Finish
                                        If PCtask.Summary = False Then
                                            If PCtask.IsPublished Then
                                                Add_dev_item.MyProject.Activate()
                                                PCtask.OutlineShowAllTasks()
                                                Add_dev_item.MyProject.Application.EditGoTo(PCtask.ID)
                                                PCtask.ConstraintType = PjConstraint.pjASAP
                                                ' The 0-to-100 update runs only for published leaf
                                                ' tasks, at the status date that was set to Now
                                                ' above.
                                                Add_dev_item.MyProject.Application.UpdateProject(False, Add_dev_item.MyProject.StatusDate, PjProjectUpdate.pj0to100Percent)
                                                Updates += 1
                                            End If
                                            ' The arrival question is asked only once the task's
                                            ' finish has passed. A task still due in the future is
                                            ' left as the update made it.
                                            If ReviewDate < Now Then
                                                Dim reviewanswer As DialogResult = MessageBox.Show("Has the product come In " & PCtask.Name & " arrived?", "Part Arrived", MessageBoxButtons.YesNo)
                                                If reviewanswer = DialogResult.Yes Then
                                                    PCtask.PercentComplete = 100
                                                    Exit Do
                                                Else
                                                    ' Not arrived: the task is held at 80 percent and
                                                    ' its finish is pushed to one day from now, so it is
                                                    ' asked about again on a later run.
                                                    PCtask.PercentComplete = 80
                                                    PCtask.Finish = Now().AddDays(1)
                                                End If
                                            Else
                                                Exit Do
                                            End If
                                        Else
                                            Exit Do
                                        End If
                                    Loop

                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show("An Error occurred While processing task " & PCtask.Name & " " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
            ' Completed or inactive summaries are collapsed after the update so that only open
            ' work stays expanded.
            For Each PCtask In Add_dev_item.MyProject.Tasks
                If Not PCtask Is Nothing Then
                    If PCtask.Summary Then
                        If Not PCtask.Active OrElse PCtask.PercentComplete = 100 Then
                            PCtask.OutlineHideSubTasks()
                        End If
                    End If
                End If
            Next
            MsgBox("Procurement Tasks have been updated" & vbCr & "Note only the tasks that have been started are available To update!")

        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An Error occurred updating Proc " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Err.Clear()
        End Try
    End Sub
    Public Sub CreateTemplate()
        Dim myprojectsolution As Microsoft.Office.Interop.MSProject.Project
        Dim mySolutions As List(Of CustomSolution)
        Dim myCS As CustomSolution
        Dim myCSMIS As New CustomSolutionsManager()
        ' Check if LastMethod is not empty
        If LastMethod <> "" Then
            ' Ask the user if they want to cancel the current template work
            Dim cancelAnswer As DialogResult = MessageBox.Show("Are you sure you want To cancel the" & LastMethod & "?",
                                                  "Cancel: " & LastMethod,
                                                  MessageBoxButtons.YesNo)

            ' If the user chooses "No", exit the sub
            If cancelAnswer = DialogResult.No Then
                Exit Sub
            End If

            ' Close the active project without saving
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            ' Switching templates closes the active project without saving, so unsaved work in
            ' that template is dropped.
            Add_dev_item.MyProject.Application.FileCloseEx(PjSaveType.pjDoNotSave)

            LastMethod = "CreateTemplate"



        End If


        'Create the project for the solution 
        LastMethod = "CreateTemplate"
        ' Every template is built in a fresh project, leaving the schedule the user had open
        ' untouched.
        myprojectsolution = Add_dev_item.msProjectApp.Projects.Add()

        myprojectsolution.Application.OutlineShowAllTasks()
        ' Set the task type to fixed work and automatic scheduling


        myprojectsolution.Application.OptionsSchedule(, , , , , PjTaskFixedType.pjFixedWork)
        ' SetTaskMode(False) makes new tasks auto scheduled, so durations and links drive the
        ' dates.
        myprojectsolution.Application.SetTaskMode(False)
        myprojectsolution.DefaultDurationUnits = PjUnit.pjDay
        'Add custom fields to the project 
        RenameCustomFields()
        TemplateFileManager.ManageCustomSolutionsFile()
        Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")

        ' With no enterprise WorkType, the local Text1 column is shown under the title WorkType.
        ' Otherwise the enterprise field's internal name is resolved and shown.
        If Not EnterpriseFieldsExist() Then
            If Not IsFieldInCurrentTable("Text1") Then
                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            End If
        Else
            Try
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show(" Trying to put enterprise worktype in the view")
                End If
                'we need to resolve WorkType to the enterprise custom field name
                Dim workTypeField As Microsoft.Office.Interop.MSProject.PjField = Add_dev_item.msProjectApp.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
                Dim workTypeInternalName As String = Add_dev_item.msProjectApp.FieldConstantToFieldName(workTypeField)
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Resolved internal field name: " & workTypeInternalName)
                End If

                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , workTypeInternalName, "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            Catch ex As Exception
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Error resolving WorkType: " & ex.Message)
                End If
            End Try
        End If
        If Not IsFieldInCurrentTable("Work") Then
            Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", 10, 2, , False, 255, 1, 5, 1, , , , 8)
            Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
        End If
        Add_dev_item.msProjectApp.ColumnBestFit(8)
        Add_dev_item.msProjectApp.SetSplitBar(10)

        ' Check if the resource "Material_Procurement" exists in the project
        Dim aMaterial As Resource = Nothing
        For Each myresource As Resource In myprojectsolution.Resources
            If myresource.Name = "Material_Procurement" Then
                aMaterial = myresource
                Exit For
            End If
        Next

        ' If the resource does not exist, create it
        If aMaterial Is Nothing Then
            aMaterial = myprojectsolution.Resources.Add("Material_Procurement")
            aMaterial.StandardRate = 1
            aMaterial.Type = PjResourceTypes.pjResourceTypeMaterial
        End If

        Dim PartName As String
        Dim isNameValid As Boolean = False

        ' The prompt repeats until the name passes IsSharePointFriendly. An empty answer, which is
        ' also what Cancel returns, ends the routine.
        Do
            ' Prompt the user for the part name
            PartName = InputBox("Please enter the component name", "", "Component Name")

            ' If the input name is empty, exit the sub
            If PartName = "" Then
                Exit Sub
            End If

            ' Check if the input name is SharePoint friendly
            If IsSharePointFriendly(PartName) Then
                isNameValid = True
            Else
                MessageBox.Show("The component name contains invalid characters. Please enter a valid name.", "Invalid Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            ' Loop until a valid name is entered
        Loop Until isNameValid

        'Next lets see if the file we are using is older and download it if it is 
        If TemplateFileManager.IsProjectOnlineConnected() = True Then
            If TemplateFileManager.IsFileUpdated() = True Then
                TemplateFileManager.DownloadFile()
            End If
        End If

        mySolutions = New List(Of CustomSolution)

        myCS = New CustomSolution With {
                        .ComponentName = PartName,
                        .ComponentDescription = "",
                        .ComponentCost = 0,
                        .ComponentOption = False,
                        .ComponentType = "Hardware",
                        .LeadTime = 0,
                        .ModelID = 0,
                        .OptionGroupName = "",
                        .PartNumber = ""
                    }
        mySolutions.Add(myCS)

        'Obtain all of the other values from the solution fields 

        Globals.ThisAddIn.CustomSolutionValues.ComponentName = PartName
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = 0
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""
        ' if an id is -1 then exit 
        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()
        ' A MYID of -1 after the entry form means the form was cancelled, so no template is built.
        If Add_dev_item.MYID = -1 Then
            Exit Sub
        End If

        Dim UseTemplate As DialogResult = MessageBox.Show("Would you Like to copy a  templates tasks?", "Load Template", MessageBoxButtons.YesNo)
        If UseTemplate = DialogResult.Yes Then
            ' MYID is reset to 0 before the selection form, so any non-zero value afterwards means
            ' a template was picked.
            Add_dev_item.MYID = 0
            ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()
            ' If a template was selected then load its tasks
            If Add_dev_item.MYID <> 0 Then
                mySolutions = myCSMIS.LoadCustomSolutions(Add_dev_item.MYID, False, False, "")
            End If

        End If

        ' With no template chosen, the single entry built from the part name above is used.
        If mySolutions.Count <> 0 Then
            myCS = mySolutions.First()
        Else
            myCS = New CustomSolution
        End If

        ' Update properties if values are present in Globals.ThisAddIn.CustomSolutionValues
        If Globals.ThisAddIn.CustomSolutionValues.ComponentDescription Is Nothing = False Then
            ' Entered values replace template values only when present: text fields when not
            ' Nothing, numbers when not zero. ComponentOption is always copied.
            myCS.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
        End If
        If Globals.ThisAddIn.CustomSolutionValues.ComponentCost <> 0 Then
            myCS.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost
        End If
        myCS.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
        If Globals.ThisAddIn.CustomSolutionValues.ComponentType Is Nothing = False Then
            myCS.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
        End If
        If Globals.ThisAddIn.CustomSolutionValues.LeadTime <> 0 Then
            myCS.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime
        End If
        If Globals.ThisAddIn.CustomSolutionValues.ModelID <> 0 Then
            myCS.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
        End If
        If Globals.ThisAddIn.CustomSolutionValues.OptionGroupName Is Nothing = False Then
            myCS.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
        End If
        If Globals.ThisAddIn.CustomSolutionValues.PartNumber IsNot Nothing Then
            myCS.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        End If
        'Lets give the custom solution myCS the next ID of the custom solution table

        Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = myCSMIS.GetNextID()
        ' The new component gets a fresh ID, and the name is written back so SaveTemplate can
        ' match it against the summary task name.
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = PartName
        myCS.CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID

        'Now add the template tasks to the new project
        If Add_dev_item.MYID <> 0 Then
            ' Template tasks are copied only when a template was chosen in the selection form.
            ' Otherwise the new project starts empty.
            If Not myCS.CSTasks Is Nothing Then
                For Each csTask As CustomTask In myCS.CSTasks
                    myprojectsolution.Tasks.Add(csTask.TaskName)
                    Add_dev_item.MyProject.Tasks(Add_dev_item.MyProject.Tasks.Count).Manual = False
                    ' Gather notes for the current task from customtask
                    If PartName IsNot Nothing AndAlso csTask.TaskDescription IsNot Nothing Then
                        ' Tasks are addressed by stored TaskID right after being added. Stored IDs
                        ' must run 1, 2, 3 in list order for notes and fields to reach the task
                        ' just added.
                        myprojectsolution.Tasks(csTask.TaskID).Notes = PartName & " Task Note " & vbCr & csTask.TaskDescription
                    End If
                    If csTask.WorkType IsNot Nothing Then
                        myprojectsolution.Tasks(csTask.TaskID).Text1 = csTask.WorkType
                    End If
                    If csTask.TaskResource IsNot Nothing Then
                        myprojectsolution.Tasks(csTask.TaskID).ResourceNames = csTask.TaskResource
                    End If
                    If csTask.OutlineLevel >= 1 Then
                        myprojectsolution.Tasks(csTask.TaskID).OutlineLevel = csTask.OutlineLevel
                    End If
                    If csTask.TaskDuration <> 0 Then
                        myprojectsolution.Tasks(csTask.TaskID).Duration = csTask.TaskDuration
                    End If
                    If csTask.TaskWork > 0 Then
                        myprojectsolution.Tasks(csTask.TaskID).Work = csTask.TaskWork
                    End If
                    ' Set the automatic task mode for the current task
                    myprojectsolution.Tasks(csTask.TaskID).Manual = False


                Next
                ' Links are set only after every task exists, since a link can point to a task
                ' later in the list.
                For Each csTask As CustomTask In myCS.CSTasks
                    myprojectsolution.Activate()
                    myprojectsolution.Application.EditGoTo(csTask.TaskID)
                    myprojectsolution.Tasks(csTask.TaskID).Predecessors = csTask.TaskPredessors
                    myprojectsolution.Tasks(csTask.TaskID).Successors = csTask.TaskSuccessors
                Next
            End If
        End If

        'Setup of template is complete, the user saves it with the Save Template button
        myprojectsolution.ProjectSummaryTask.Name = PartName

        ' The summary task carries the part name, which is what SaveTemplate checks before it
        ' saves.
        MessageBox.Show("Please update the tasks for " & PartName & " item And link them accordingly" & vbCr & "You will need to press the Save Template button to add this to you database!")
        myprojectsolution.DisplayProjectSummaryTask = True


    End Sub

    Public Sub EditTemplate()   'will always just add the material procurement resource and use the standard project solutions (we will customize it to the local DB)
        Dim ThisID As Integer
        Dim myprojectsolution As Microsoft.Office.Interop.MSProject.Project
        Dim mySolutions As List(Of CustomSolution)
        Dim myCS As CustomSolution
        Dim NewCS As CustomSolution
        Dim myCSMIS As New CustomSolutionsManager()
        Dim allcosts As Integer
        Dim curAssignment As Assignment

        ' Check if LastMethod is not empty
        If LastMethod <> "" Then
            ' Ask the user if they want to cancel the current template work
            Dim cancelAnswer As DialogResult = MessageBox.Show("Are you sure you want to cancel the" & LastMethod & "?",
                                                  "Cancel: " & LastMethod,
                                                  MessageBoxButtons.YesNo)

            ' If the user chooses "No", exit the sub
            If cancelAnswer = DialogResult.No Then
                Exit Sub
            End If

            ' Close the active project without saving
            Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
            Add_dev_item.MyProject.Application.FileCloseEx(PjSaveType.pjDoNotSave)

            LastMethod = "EditTemplate"
        End If
        LastMethod = "EditTemplate"
        'Let's create a new project for the template
        myprojectsolution = Add_dev_item.msProjectApp.Projects.Add()

        myprojectsolution.Application.OutlineShowAllTasks()
        ' Set the task type to fixed work

        myprojectsolution.Application.OptionsSchedule(, , , , , PjTaskFixedType.pjFixedWork)
        myprojectsolution.DefaultDurationUnits = PjUnit.pjDay
        'Add custom fields to the project 
        RenameCustomFields()
        TemplateFileManager.ManageCustomSolutionsFile()
        Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")

        If Not EnterpriseFieldsExist() Then
            If Not IsFieldInCurrentTable("Text1") Then
                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            End If
        Else
            Try
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show(" Trying to put enterprise worktype in the view")
                End If
                'we need to resolve WorkType to the enterprise custom field name
                Dim tableWorkTypeField As Microsoft.Office.Interop.MSProject.PjField = Add_dev_item.msProjectApp.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
                Dim workTypeInternalName As String = Add_dev_item.msProjectApp.FieldConstantToFieldName(tableWorkTypeField)
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Resolved internal field name: " & workTypeInternalName)
                End If

                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , workTypeInternalName, "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            Catch ex As Exception
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Error resolving WorkType: " & ex.Message)
                End If
            End Try
        End If


        'Add work field 
        If Not IsFieldInCurrentTable("Work") Then
            Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", 10, 2, , False, 255, 1, 5, 1, , , , 8)
            Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
        End If
        Add_dev_item.msProjectApp.ColumnBestFit(8)
        Add_dev_item.msProjectApp.SetSplitBar(10)

        ' Check if the resource "Material_Procurement" exists in the project
        Dim aMaterial As Microsoft.Office.Interop.MSProject.Resource = Nothing
        For Each myresource As Resource In myprojectsolution.Resources
            If myresource.Name = "Material_Procurement" Then
                aMaterial = myresource
                Exit For
            End If
        Next

        ' If the resource does not exist, create it
        If aMaterial Is Nothing Then
            aMaterial = myprojectsolution.Resources.Add("Material_Procurement")
            aMaterial.StandardRate = 1
            aMaterial.Type = PjResourceTypes.pjResourceTypeMaterial
        End If

        'Instead of creating a new solution we now are going to edit a current solution
        'First we need to obtain the Id of the solution they want And load it. Then we need to parse the solution
        'into the project solution.
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.ComponentType = "Hardware"
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = 0
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""
        If TemplateFileManager.IsProjectOnlineConnected() = True Then
            If TemplateFileManager.IsFileUpdated() = True Then
                TemplateFileManager.DownloadFile()
            End If
        End If
        ' Open the templateselectionform 
        ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()
        ' Whether the WorkType field exists decides, for every task below, between the enterprise
        ' field and Text1.
        Dim TaskHasEnterpriseFields = EnterpriseFieldsExist()
        Dim workTypeField As PjField = Nothing

        If TaskHasEnterpriseFields = True Then
            workTypeField = myprojectsolution.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
        End If
        ' A MYID of 0 after the selection form means nothing was picked, and the routine ends with
        ' the new project left open.
        If Add_dev_item.MYID <> 0 Then
            ' Pass the ID to the function that loads the custom solutions
            ThisID = Add_dev_item.MYID
            mySolutions = myCSMIS.LoadCustomSolutions(ThisID, False, False, "")

            ' A template with no stored entry leaves the project empty but still goes on to the
            ' entry form.
            If mySolutions Is Nothing OrElse mySolutions.Count = 0 Then
                MessageBox.Show("Template loaded having no tasks for the given ID.")
            Else
                myCS = mySolutions(0)
                myprojectsolution.Name = myCS.ComponentName

                ' Tasks are addressed by their stored TaskID right after each is added. The stored
                ' IDs must therefore be 1, 2, 3 in the same order as the list, or fields land on
                ' the wrong task.
                For Each csTask As CustomTask In myCS.CSTasks
                    myprojectsolution.Tasks.Add(csTask.TaskName)
                    myprojectsolution.Tasks(myprojectsolution.Tasks.Count).Manual = False
                    ' Gather notes for the current task from customtask
                    myprojectsolution.Tasks(csTask.TaskID).Notes = csTask.TaskDescription
                    If TaskHasEnterpriseFields = True Then
                        Try
                            ' A WorkType value the enterprise field rejects is reported for that
                            ' task, and loading carries on.
                            myprojectsolution.Tasks(csTask.TaskID).SetField(workTypeField, csTask.WorkType)
                        Catch ex As Exception
                            MessageBox.Show("Error setting WorkType to: " & csTask.WorkType & " for task " & csTask.TaskID & ": " & ex.Message)
                        End Try
                    Else
                        myprojectsolution.Tasks(csTask.TaskID).Text1 = csTask.WorkType
                    End If

                    ' These are new for each task, so resource entries do not carry over between
                    ' tasks.
                    Dim resourceAssignmentsList As New List(Of String)
                    Dim resourceAssignmentsb As New Text.StringBuilder

                    ' Handle cases where commas are inside square brackets
                    Dim insideBrackets As Boolean = False
                    ' The resource text is split on commas, except for commas inside square
                    ' brackets. "SMT Workstation[$5,000.00],Material_Procurement[9000]" becomes
                    ' two entries, and the thousands comma stays with the first.
                    For Each ch As Char In csTask.TaskResource
                        If ch = "["c Then
                            insideBrackets = True
                        ElseIf ch = "]"c Then
                            insideBrackets = False
                        End If

                        If ch = ","c AndAlso Not insideBrackets Then
                            ' Add resource assignment to the list
                            resourceAssignmentsList.Add(resourceAssignmentsb.ToString().Trim())
                            resourceAssignmentsb.Clear()
                        ElseIf ch = ","c AndAlso insideBrackets Then
                            ' Comma inside square brackets is skipped
                            'example Add SMT Workstation[$5,000.00],Material_Procurement[9000]
                            If Globals.ThisAddIn.Gdebug = True Then
                                MessageBox.Show("inside brackets and found ,")
                            End If
                        Else
                            ' Append characters to the current resource assignment
                            resourceAssignmentsb.Append(ch)
                        End If
                    Next

                    ' Add the last resource assignment to the list
                    If resourceAssignmentsb.Length > 0 Then
                        ' The text after the last comma has no trailing comma to close it, so it
                        ' is added here.
                        resourceAssignmentsList.Add(resourceAssignmentsb.ToString().Trim())
                    End If


                    For Each resourceAssignment As String In resourceAssignmentsList
                        ' Remove empty spaces
                        resourceAssignment = resourceAssignment.Trim()

                        ' Split the resource assignment into name and units
                        Dim parts As String() = resourceAssignment.Split("["c)

                        ' Get the resource name
                        Dim resourceName As String = parts(0).Trim()

                        ' Get the units if provided, otherwise default to 1
                        Dim units As Double = 1
                        ' Text in brackets becomes the units once "]", "$", ",", and "%" are
                        ' removed. "[$5,000.00]" gives 5000 and "[50%]" gives 0.5, since a
                        ' percentage is divided by 100. An entry with no brackets keeps units of 1.
                        If parts.Length > 1 Then
                            ' Extract units
                            Dim qty As String = parts(1).Replace("]", "").Replace("$", "").Replace(",", "").Replace("%", "").Trim()
                            ' Parse the units value
                            units = Double.Parse(qty)
                            If parts(1).Contains("%") Then
                                units = units / 100
                            End If
                        End If


                        ' Find the resource ID by name
                        Dim resourceId As Integer = -1
                        ' Resources are matched by exact name. A name not yet in the project
                        ' creates a new resource at a standard rate of 1: material for
                        ' Material_Procurement, work for every other name.
                        For Each aResource As Resource In myprojectsolution.Resources
                            If aResource.Name = resourceName Then
                                resourceId = aResource.ID
                                Exit For
                            End If
                        Next

                        ' If the resource does not exist, create it
                        If resourceId = -1 Then
                            Dim newResource = myprojectsolution.Resources.Add(resourceName)
                            newResource.StandardRate = 1
                            If resourceName = "Material_Procurement" Then
                                newResource.Type = PjResourceTypes.pjResourceTypeMaterial
                            Else
                                newResource.Type = PjResourceTypes.pjResourceTypeWork
                            End If
                            resourceId = newResource.ID
                        End If
                        ' If units is 0, set units to 1
                        If units = 0 Then
                            ' Zero units would give an empty assignment, so zero is treated as 1.
                            units = 1
                        End If

                        ' Units is set again on the matching assignment in the loop below, so the
                        ' value parsed from the brackets is the one that stays.
                        myprojectsolution.Tasks(csTask.TaskID).Assignments.Add(csTask.TaskID, resourceId, units)
                        'Now Check if that resource id is a material resource if it is The amount of units we used we will
                        'accumulate the units assigned in AllCost, the total cost of the custom solution 
                        For Each curAssignment In myprojectsolution.Tasks(csTask.TaskID).Assignments
                            If curAssignment.ResourceID = resourceId Then
                                curAssignment.Units = units
                                If curAssignment.ResourceName = "Material_Procurement" Then
                                    ' Material_Procurement units add up across all tasks into
                                    ' allcosts. At a standard rate of 1 these units equal cost,
                                    ' and the total becomes ComponentCost below.
                                    allcosts += curAssignment.Units
                                End If
                            End If
                        Next
                    Next
                    myprojectsolution.Tasks(csTask.TaskID).OutlineLevel = csTask.OutlineLevel
                    myprojectsolution.Tasks(csTask.TaskID).Duration = csTask.TaskDuration
                    myprojectsolution.Tasks(csTask.TaskID).Manual = False
                    If csTask.TaskWork <> 0 Then
                        myprojectsolution.Tasks(csTask.TaskID).Work = csTask.TaskWork
                    End If


                Next

                ' Links are set in a second pass because a predecessor or successor can refer to a
                ' task later in the list, which does not exist until all tasks are added.
                For Each csTask As CustomTask In myCS.CSTasks
                    myprojectsolution.Application.EditGoTo(csTask.TaskID)
                    myprojectsolution.Tasks.Item(csTask.TaskID).Predecessors = csTask.TaskPredessors
                    myprojectsolution.Tasks.Item(csTask.TaskID).Successors = csTask.TaskSuccessors
                Next


                MessageBox.Show("Please update the tasks For " & myCS.ComponentName & " item And link them accordingly")
                Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = ThisID
                Globals.ThisAddIn.CustomSolutionValues.ComponentName = mySolutions(0).ComponentName
                Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = mySolutions(0).ComponentDescription
                Globals.ThisAddIn.CustomSolutionValues.ComponentCost = allcosts
                Globals.ThisAddIn.CustomSolutionValues.ComponentOption = mySolutions(0).ComponentOption
                Globals.ThisAddIn.CustomSolutionValues.ComponentType = mySolutions(0).ComponentType
                Globals.ThisAddIn.CustomSolutionValues.LeadTime = mySolutions(0).LeadTime
                Globals.ThisAddIn.CustomSolutionValues.ModelID = mySolutions(0).ModelID
                Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = mySolutions(0).OptionGroupName
                Globals.ThisAddIn.CustomSolutionValues.PartNumber = mySolutions(0).PartNumber
            End If
        Else
            MessageBox.Show("No template was selected")
            Exit Sub

        End If
        'Now we should have the tasks loaded we need to run it though a form that gets the extra data associated with the custom solution 

        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()

        ' The entry form may have changed the values, so they are copied back onto the loaded
        ' solution here.
        If mySolutions IsNot Nothing AndAlso mySolutions.Count > 0 Then
            myCS = mySolutions(0)

            ' Assign the values to the CustomSolution object

            myCS.ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName
            myCS.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
            myCS.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost
            myCS.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
            myCS.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
            myCS.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime
            myCS.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
            myCS.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
            myCS.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        Else
            MessageBox.Show("Template Is Not loaded properly.")
            Exit Sub
        End If
        ' Lets Now add these same tasks to the database for an update or even an insert if new

        If myCS IsNot Nothing Then

            ' The solution is written back as soon as it is loaded, before the user edits it.
            ' SaveTemplate writes the edited version later.
            NewCS = New CustomSolution With {
                            .ComponentName = myCS.ComponentName,
                            .ComponentDescription = myCS.ComponentDescription,
                            .CS_ComponentID = Add_dev_item.MYID,
                            .ComponentOption = myCS.ComponentOption,
                            .ComponentType = myCS.ComponentType,
                            .ComponentCost = myCS.ComponentCost,
                            .ModelID = myCS.ModelID,
                            .OptionGroupName = myCS.OptionGroupName,
                            .PartNumber = myCS.PartNumber,
                            .LeadTime = myCS.LeadTime
                        }
            If myprojectsolution.Tasks.Count > 0 Then
                If NewCS.CSTasks Is Nothing Then
                    NewCS.CSTasks = New List(Of CustomTask)()
                End If
                ' Add a task to the custom solutions task

                For Each atask As Task In myprojectsolution.Tasks
                    ' Task IDs are read from the project in order, so stored IDs again run 1
                    ' upward and match how the tasks are added on the next load.
                    Dim newCSTask As New CustomTask() With {
                                               .TaskID = atask.ID,
                                               .TaskName = atask.Name,
                                               .TaskDescription = atask.Notes,
                                               .TaskWork = atask.Work,
                                               .TaskDuration = atask.Duration,
                                               .TaskResource = atask.ResourceNames,
                                               .TaskPredessors = atask.Predecessors,
                                               .TaskSuccessors = atask.Successors,
                                               .TaskNotes = atask.Notes,
                                               .OutlineLevel = atask.OutlineLevel
                                           }

                    If TaskHasEnterpriseFields = True Then
                        Dim workTypeField1 As Microsoft.Office.Interop.MSProject.PjField = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
                        newCSTask.WorkType = atask.GetField(workTypeField1).ToString()
                    Else
                        newCSTask.WorkType = atask.Text1
                    End If

                    NewCS.CSTasks.Add(newCSTask)

                Next
                myCSMIS.UpdateCustomSolution(NewCS)
                myprojectsolution.ProjectSummaryTask.Name = NewCS.ComponentName

            End If
            ' Display a message box to inform the user
            myprojectsolution.DisplayProjectSummaryTask = True
            MessageBox.Show("Please update the tasks accordingly And Then save the template")
        End If
        If myCS Is Nothing Then
            'Clear LastMethod variable. 
            LastMethod = ""
            ' Close without saving the project
            myprojectsolution.Application.FileCloseEx(PjSaveType.pjDoNotSave)

        End If

    End Sub  'will always just add the material procurement resource and use the standard project solutions (we will customize it to the local DB)
    Public Function CheckAndAddWorkTypes() As Boolean
        Dim answer As String
        Dim currentProject As Microsoft.Office.Interop.MSProject.Project
        Dim WorkTypesFilePath As String
        Dim WorkTypes As List(Of WorkType)
        Dim xmlNamespace As String
        Dim doc As XDocument
        Dim myTasks As Microsoft.Office.Interop.MSProject.Task
        Dim WorkTypeField As Microsoft.Office.Interop.MSProject.PjField
        currentProject = Add_dev_item.msProjectApp.ActiveProject

        WorkTypesFilePath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")
        WorkTypes = New List(Of WorkType)
        xmlNamespace = "http://www.example.com/WorkTypes.xsd" ' Define the namespace
        doc = Nothing
        ' Read WorkTypes from the file
        If File.Exists(WorkTypesFilePath) Then
            ' Each WorkType entry must carry all four child elements. A missing one throws before
            ' any task is checked.
            doc = XDocument.Load(WorkTypesFilePath)
            For Each workTypeElement In doc.Descendants(XName.Get("WorkType", xmlNamespace))
                Dim workTypeID As Integer = Integer.Parse(workTypeElement.Element(XName.Get("WorkTypeID", xmlNamespace)).Value)
                Dim workTypeName As String = workTypeElement.Element(XName.Get("WorkTypeName", xmlNamespace)).Value
                Dim workTypeTaskPrefix As String = workTypeElement.Element(XName.Get("WorkTypeTaskPrefix", xmlNamespace)).Value
                Dim workTypeDescription As String = workTypeElement.Element(XName.Get("WorkTypeDescription", xmlNamespace)).Value

                Dim myWorkType As New WorkType With {.WorkTypeID = workTypeID, .WorkTypeName = workTypeName, .WorkTypeTaskPrefix = workTypeTaskPrefix, .WorkTypeDescription = workTypeDescription}
                WorkTypes.Add(myWorkType)
            Next
        End If

        ' Loop through all tasks and check if there worktype exists in WorkTypes
        ' If not, update the user
        If doc Is Nothing Then
            MessageBox.Show("WorkTypes.xml file not found")
            CheckAndAddWorkTypes = False
        Else
            ' When the WorkType field is missing, a task with an empty Text1 stops the save.
            For Each myTasks In currentProject.Tasks
                If EnterpriseFieldsExist() = False Then
                    If myTasks.Text1 = "" Then
                        MessageBox.Show("All tasks must have a work type assigned before saving the template")
                        CheckAndAddWorkTypes = False
                        Exit Function
                    End If
                Else
                    WorkTypeField = Add_dev_item.MyProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
                    If myTasks.GetField(WorkTypeField).ToString() = "" Then
                        MessageBox.Show("All tasks must have a work type assigned before saving the template")
                        CheckAndAddWorkTypes = False
                        Exit Function
                    End If
                End If

                Dim existingType As WorkType
                If EnterpriseFieldsExist() = False Then
                    ' Work types are matched by exact name, so a difference in case or spacing
                    ' counts as a new type.
                    existingType = WorkTypes.FirstOrDefault(Function(wt) wt.WorkTypeName = myTasks.Text1)
                Else
                    existingType = WorkTypes.FirstOrDefault(Function(wt) wt.WorkTypeName = myTasks.GetField(WorkTypeField).ToString())
                End If
                'If the work type does not exist in the workTypes lets add it to the list
                If existingType Is Nothing Then
                    Dim newTypeName As String = If(EnterpriseFieldsExist() = False, myTasks.Text1, myTasks.GetField(WorkTypeField).ToString())
                    ' An empty answer, which is also what Cancel returns, repeats the prompt. The
                    ' loop ends only once a description is given.
                    Do
                        answer = InputBox("Enter a description for the New work type " & newTypeName, "New Work Type", "")
                        If answer <> "" Then
                            ' Add the New_Work_Type To the output list
                            Dim NewworkTypeID As Integer
                            ' IDs start at 1 and otherwise follow the highest existing ID. With
                            ' IDs 1, 2 and 5 the next is 6.
                            If WorkTypes.Count <= 0 Then
                                NewworkTypeID = 1
                            Else
                                NewworkTypeID = WorkTypes.Max(Function(wt) wt.WorkTypeID) + 1
                            End If
                            ' The task prefix is the first letter of the name in upper case, so
                            ' "build" gives "B".
                            Dim NewWorkType As New WorkType With {.WorkTypeID = NewworkTypeID, .WorkTypeName = newTypeName, .WorkTypeDescription = answer, .WorkTypeTaskPrefix = newTypeName.Substring(0, 1).ToUpper()}
                            WorkTypes.Add(NewWorkType)

                            Dim newWorkTypeElement As New XElement(
                                            XName.Get("WorkType", xmlNamespace),
                                            New XElement(XName.Get("WorkTypeID", xmlNamespace), NewWorkType.WorkTypeID),
                                            New XElement(XName.Get("WorkTypeName", xmlNamespace), NewWorkType.WorkTypeName),
                                            New XElement(XName.Get("WorkTypeTaskPrefix", xmlNamespace), NewWorkType.WorkTypeTaskPrefix),
                                            New XElement(XName.Get("WorkTypeDescription", xmlNamespace), NewWorkType.WorkTypeDescription)
                                        )

                            ' Add New_Work_Type_element to the XML file
                            doc = Nothing
                            ' The file is loaded again before each append so that types added
                            ' earlier in this same loop are kept.
                            If File.Exists(WorkTypesFilePath) Then
                                doc = XDocument.Load(WorkTypesFilePath)
                                doc.Root.Add(newWorkTypeElement)
                            Else
                                ' With no file, a new WorkTypes root is created holding only this
                                ' entry.
                                doc = New XDocument(New XElement(XName.Get("WorkTypes", xmlNamespace), newWorkTypeElement))
                            End If

                            ' Save the updated XML file
                            doc.Save(WorkTypesFilePath)
                            Exit Do
                        Else
                            MessageBox.Show("Description for the New work type Is required.")
                        End If
                    Loop
                End If

            Next
            CheckAndAddWorkTypes = True
        End If
    End Function
    Public Sub SaveTemplate()  'Saves the template to the custom solution format (name, cost, etc) user editable fields)
        Dim currentProject As Microsoft.Office.Interop.MSProject.Project
        Dim myCSMIS As New CustomSolutionsManager()
        Dim ThisTask As Microsoft.Office.Interop.MSProject.Task
        'A template ID is needed to save the template
        If Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID < 0 Then
            'shouldn't happen as there is no template ID selected.
            MessageBox.Show("No template was selected so we cannot continue! Please try editing or creating again.")
            Exit Sub
        End If
        ' The template file is checked out before the checks below run. An early exit after this
        ' point leaves it checked out.
        TemplateFileManager.CheckOutFile()

        currentProject = Add_dev_item.msProjectApp.ActiveProject
        ' The template project's summary task is named after the component when it is created or
        ' edited. A different name means another project is active, so nothing is saved.
        If currentProject.ProjectSummaryTask.Name <> Globals.ThisAddIn.CustomSolutionValues.ComponentName Then
            MessageBox.Show("The project name does not match the component name. Did you switch to another project?")
            LastMethod = ""
            Exit Sub
        End If

        currentProject.Application.OutlineShowAllTasks()
        ' Set the task type to fixed work and automatic scheduling
        currentProject.Application.OptionsSchedule(, , , , , PjTaskFixedType.pjFixedWork)
        currentProject.Application.SetTaskMode(False)
        'Lets check if the Work Type exists for every task
        If CheckAndAddWorkTypes() = False Then
            Exit Sub
        End If
        ' LastMethod is only cleared once the work type check passes. A failed check keeps the
        ' template session open so the user can fix the tasks and save again.
        LastMethod = ""
        Dim aMaterial As Microsoft.Office.Interop.MSProject.Resource = Nothing
        For Each myresource As Resource In currentProject.Resources
            If myresource.Name = "Material_Procurement" Then
                aMaterial = myresource
                Exit For
            End If
        Next

        ' If the resource does not exist, create it
        If aMaterial Is Nothing Then
            aMaterial = currentProject.Resources.Add("Material_Procurement")
            aMaterial.StandardRate = 1
            aMaterial.Type = PjResourceTypes.pjResourceTypeMaterial
        End If
        ' Project durations are in minutes, so dividing by 480, an 8-hour day, gives days. A
        ' 2400-minute project gives a lead time of 5. ComponentCost is taken from the project's
        ' own cost, not from the stored values.
        Dim CS As New CustomSolution With {
                                               .ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName,
                                               .ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription,
                                               .CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID,
                                               .ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption,
                                               .ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType,
                                               .ComponentCost = currentProject.Cost,
                                               .ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID,
                                               .OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName,
                                               .PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber,
                                               .LeadTime = currentProject.Duration / 480 'Dividing the number of minutes by the number of minutes in a day 
                                           }
        If currentProject.Tasks.Count > 0 Then
            CS.CSTasks = New List(Of CustomTask)()
            Dim TaskHasEnterpriseFields = EnterpriseFieldsExist()
            Dim workTypeField As PjField = Nothing

            If TaskHasEnterpriseFields = True Then
                workTypeField = currentProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
            End If

            For Each ThisTask In currentProject.Tasks
                If ThisTask Is Nothing Then Continue For

                ' Each If(...) falls back to a default when the task field is Nothing, so the
                ' stored record has no null text. A missing name becomes "Task" followed by the
                ' ID.
                Dim newCSTask As New CustomTask With {
                                                           .TaskID = ThisTask.ID,
                                                           .TaskName = If(ThisTask.Name, "Task" & ThisTask.ID),
                                                           .TaskDescription = If(ThisTask.Notes, String.Empty),
                                                           .TaskWork = If(ThisTask.Work, 0),
                                                           .TaskDuration = If(ThisTask.Duration, 0),
                                                           .TaskResource = If(ThisTask.ResourceNames, String.Empty),
                                                           .TaskPredessors = If(ThisTask.Predecessors, String.Empty),
                                                           .TaskSuccessors = If(ThisTask.Successors, String.Empty),
                                                           .TaskNotes = If(ThisTask.Notes, String.Empty),
                                                           .OutlineLevel = ThisTask.OutlineLevel
                                                       }

                If TaskHasEnterpriseFields = True Then
                    newCSTask.WorkType = ThisTask.GetField(workTypeField).ToString()
                Else
                    newCSTask.WorkType = If(ThisTask.Text1, String.Empty) ' Use Text1
                End If

                CS.CSTasks.Add(newCSTask)
            Next


            ' If the update fails the project stays open, so the edits are not lost.
            If Not myCSMIS.UpdateCustomSolution(CS) Then
                MessageBox.Show("Failed to update the custom solution.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If
        ' The tasks now live in the custom solution store, so the project itself is closed without
        ' saving.
        currentProject.Application.FileCloseEx(PjSaveType.pjDoNotSave)
        ' This request must now be checked in! 
        If Globals.ThisAddIn.AdminMode = False Then
            ' Check-in is skipped in admin mode.
            TemplateFileManager.CheckInFile(CS.ComponentName, CS.CS_ComponentID)
        End If

    End Sub
    Sub UpdateTeam()            'Generates emails and sends them to the team members 
        Try
            Dim UpdateTeamStart As DialogResult
            If Add_dev_item.MyProject Is Nothing Then
                MessageBox.Show("There is nothing to send!", "Update Team")
                Exit Sub
            End If

            ' Projects with a server URL notify their team by publishing. Others get email drafts
            ' instead.
            If Add_dev_item.MyProject.ServerURL IsNot Nothing Then
                If Add_dev_item.MyProject.CanCheckIn = False Then
                    MessageBox.Show("The project is not checked out.", "Update Team")
                    Exit Sub
                End If
                UpdateTeamStart = MessageBox.Show("Would you like to publish the schedule so that the team members are notified?", "Update Team", MessageBoxButtons.YesNo)
                If UpdateTeamStart = DialogResult.Yes Then
                    Add_dev_item.MyProject.Application.Publish()
                End If
                Exit Sub
            Else
                ' Without a server URL, assignments go out as email drafts instead of being
                ' published.
                SendTaskAssignments()
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("An error occurred in UpdateTeam: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub 'Generates emails and sends them to the team members 

    ''' <summary>
    ''' Returns False for an empty name or one containing any listed character. "Board A/B" fails
    ''' because of the slash.
    ''' </summary>
    Private Function IsSharePointFriendly(name As String) As Boolean
        ' Define the invalid characters
        Dim invalidChars As Char() = {"~"c, """"c, "#"c, "%"c, "&"c, "*"c, ":"c, "<"c, ">"c, "?"c,
                                      "/"c, "\"c, "{"c, "|"c, "}"c}

        ' Check if the name contains any invalid characters or is empty
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(invalidChars) >= 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub SendTaskAssignments()
        Dim resourceTasks As New Dictionary(Of String, List(Of String))

        ' Gather all tasks and their assignments
        If Add_dev_item.MyProject.Tasks.Count = 0 Then
            MessageBox.Show("There are no tasks in the project.")
            Exit Sub
        End If
        ' Each assignment adds one line under its resource name, so a resource on three tasks gets
        ' three lines.
        For Each projTask As Object In Add_dev_item.MyProject.Tasks
            If projTask Is Nothing Then Continue For
            If projTask.ResourceNames <> "" Then
                For Each assgn As Object In projTask.Assignments
                    Dim resourceName As String = assgn.ResourceName
                    ' Remaining work is in minutes, so 450 minutes shows as 7.5 hours remaining.
                    Dim taskDetail As String = projTask.Name & ": " & assgn.RemainingWork / 60 & " hours remaining"
                    If Not resourceTasks.ContainsKey(resourceName) Then
                        resourceTasks(resourceName) = New List(Of String)()
                    End If
                    resourceTasks(resourceName).Add(taskDetail)
                    ' Flag1 marks tasks with at least one assignment listed. Flag2 marks tasks
                    ' whose assignments were sent.
                    projTask.Flag1 = True
                Next
                ' Mark the task as sent in Flag2
                If projTask.Flag2 = False Then
                    projTask.Flag2 = True
                End If
            End If
        Next

        ' Generate emails to each resource with their task assignments
        For Each teamResource As Microsoft.Office.Interop.MSProject.Resource In Add_dev_item.MyProject.Resources
            ' Lists are keyed by resource name. A resource with no email address gets no draft,
            ' and nothing is reported for it.
            If resourceTasks.ContainsKey(teamResource.Name) AndAlso Not String.IsNullOrEmpty(teamResource.EMailAddress) Then
                Dim subject As String = "Task Assignments"
                Dim body As String = "Here are your task assignments for project: " & Add_dev_item.MyProject.Name & vbCrLf & String.Join(vbCrLf, resourceTasks(teamResource.Name))

                ' Subject and body are escaped so line breaks and symbols survive the mailto link.
                Dim mailTo As String = String.Format("mailto:{0}?subject={1}&body={2}", teamResource.EMailAddress, Uri.EscapeDataString(subject), Uri.EscapeDataString(body))
                ' Each link opens a draft in the default mail program, and the user sends it.
                Process.Start(mailTo)

            End If
        Next
        MessageBox.Show("All team Emails have been generated for you to send.", "Generating Emails")
    End Sub
    Public Sub RenameCustomFields() 'Renames the custom fields so they Match the naming convention and are consistent across projects 
        Dim myCSMIS As New CustomSolutionsManager
        Add_dev_item.MyProject = Add_dev_item.msProjectApp.ActiveProject
        Add_dev_item.MyProject.Activate()

        ' Enterprise fields are managed on the server, so nothing is renamed or rebuilt here.
        If EnterpriseFieldsExist() = True Then
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("This project is connected to a Project Web App (PWA) instance. Custom fields are managed at the server level.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Else
            Add_dev_item.msProjectApp.ViewApply("&Gantt Chart")

            If Not IsFieldInCurrentTable("Text1") Then
                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            End If
            If Not IsFieldInCurrentTable("Work") Then
                Add_dev_item.msProjectApp.TableEditEx(Add_dev_item.msProjectApp.ActiveProject.CurrentTable, True, , , , , "Work", "Work", 10, 2, , False, 255, 1, 5, 1, , , , 8)
                Add_dev_item.msProjectApp.TableApply(Add_dev_item.msProjectApp.ActiveProject.CurrentTable)
            End If
            Add_dev_item.msProjectApp.ColumnBestFit(8)
            Add_dev_item.msProjectApp.SetSplitBar(10)

            ' These renames give the local custom fields fixed names, so the same columns read the
            ' same way across projects.
            RenameCustomField("PartNumber", PjField.pjTaskText2)
            RenameCustomField("ComponentID", PjField.pjTaskNumber1)
            RenameCustomField("QTY", PjField.pjTaskNumber2)
            RenameCustomField("CSComponentID", PjField.pjTaskNumber3)
            RenameCustomField("WorkType", PjField.pjTaskText1)

            'Worktype will be a custom list, this way we can be as consistent with our items as possible. The user will enter a description which 
            'should be for admin purposes only (so we can guide against similar Worktypes)

            Dim WorkTypes As List(Of WorkType) = myCSMIS.GetWorkTypes()
            Try
                Dim resetDefault As Boolean = False
                'first lets see if the custom field still has its default name

                Dim currentCustomFieldName = Add_dev_item.MyProject.Application.CustomFieldGetName(PjCustomField.pjCustomTaskText1)

                ' Check if the current custom field name matches the internal field name
                If currentCustomFieldName <> Add_dev_item.MyProject.Application.FieldConstantToFieldName(PjField.pjTaskText1) Then
                    resetDefault = True ' The custom field is not the default, so set it to reset
                End If
                ' While Text1 still has its default name, the value list is built from the stored
                ' work types only.
                If resetDefault = False Then
                    Add_dev_item.MyProject.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText1, True, "Build", , , , PjListOrder.pjListOrderAscending)

                    Add_dev_item.MyProject.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText1, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)

                    Add_dev_item.MyProject.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText1, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)
                    ' Add new values to the custom field value list
                    For Each myworktype As WorkType In WorkTypes
                        Add_dev_item.MyProject.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, myworktype.WorkTypeName, myworktype.WorkTypeDescription)
                    Next
                Else
                    ' Get unique Worktypes from tasks
                    Dim uniqueWorktypes As New HashSet(Of String)
                    ' When Text1 is already named, values already used in tasks are added to the
                    ' list first, so existing entries stay valid choices. The HashSet adds each
                    ' value once.
                    For Each wtTask As Task In Add_dev_item.MyProject.Tasks
                        If wtTask IsNot Nothing AndAlso Not String.IsNullOrEmpty(wtTask.Text1) Then
                            uniqueWorktypes.Add(wtTask.Text1)
                        End If
                    Next

                    Add_dev_item.MyProject.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText1, True, "Build", , , , PjListOrder.pjListOrderAscending)

                    Add_dev_item.MyProject.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText1, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)

                    Add_dev_item.MyProject.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText1, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)

                    For Each uniqueWorktype In uniqueWorktypes
                        Add_dev_item.MyProject.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, uniqueWorktype, uniqueWorktype)
                    Next


                    ' Stored work types are added after the task values, each with its
                    ' description.
                    For Each listWorktype In WorkTypes
                        Add_dev_item.MyProject.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, listWorktype.WorkTypeName, listWorktype.WorkTypeDescription)
                    Next
                End If

            Catch ex As Exception
                MessageBox.Show("An error occurred while creating the worktype list: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Err.Clear()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' SelectTaskColumn throws when the column is not in the current table. When it succeeds it
    ''' also moves the selection to that column.
    ''' </summary>
    Private Function IsFieldInCurrentTable(ByVal fieldName As String) As Boolean
        Dim currenttable As String = Add_dev_item.msProjectApp.ActiveProject.CurrentTable

        Try
            ' Attempt to select the column
            Add_dev_item.msProjectApp.SelectTaskColumn(fieldName)
        Catch
            ' Column does not exist
            Return False
        End Try

        ' If we reach here, the column exists
        Return True
    End Function
    ''' <summary>
    ''' A failed rename is only reported in debug mode, and the other renames still run.
    ''' </summary>
    Private Sub RenameCustomField(ByVal customFieldName As String, ByVal pjfieldID As Microsoft.Office.Interop.MSProject.PjField) 'Renames the desired custom field and verifies that it does not override another naming custom field 
        Try
            ' Check if the new custom field name is already in use
            If IsCustomFieldNameInUse(customFieldName, pjfieldID) Then
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("The custom field name '" & customFieldName & "' is already in use.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

                Exit Sub
            End If

            ' If the name is not in use, rename the custom field
            Add_dev_item.MyProject.Application.CustomFieldRename(pjfieldID, customFieldName)
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("Error renaming custom field '" & customFieldName & "': " & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End Try
    End Sub
    ''' <summary>
    ''' A field that already has the desired name is not treated as in use, so repeating the rename
    ''' is harmless.
    ''' </summary>
    Private Function IsCustomFieldNameInUse(ByVal customFieldName As String, ByVal pjfieldID As Microsoft.Office.Interop.MSProject.PjField) As Boolean

        ' Get the current name of the custom field from the project
        Dim currentCustomFieldName As String = Add_dev_item.MyProject.Application.CustomFieldGetName(pjfieldID)

        ' Get the internal field name constant for the field
        Dim internalFieldName As String = Add_dev_item.MyProject.Application.FieldConstantToFieldName(pjfieldID)

        ' Check if the current custom field name matches the new name
        If currentCustomFieldName = customFieldName Then
            ' The custom field is already named as desired, return False
            Return False
        End If

        ' A field already renamed to another name is in use
        If currentCustomFieldName <> internalFieldName Then
            Return True
        End If

        ' The custom field name is available, return False
        Return False
    End Function
    ''' <summary>
    ''' Uses fixed sample data only; the active project is neither read nor changed.
    ''' </summary>
    Public Sub OptimizeProjectSchedule()
        ' Example usage
        Dim tasks As New List(Of ACSTask) From {
                    New ACSTask() With {.Name = "Task1", .Duration = 3, .Demand = 2, .Lag = 0},
                    New ACSTask() With {.Name = "Task2", .Duration = 2, .Demand = 1, .Lag = 1},
                    New ACSTask() With {.Name = "Task3", .Duration = 4, .Demand = 3, .Lag = 2}
                }

        Dim resources As New List(Of ACSResource) From {
                    New ACSResource() With {.RID = "Resource1", .Capacity = 3}
                }

        Dim scheduleOptimizer As New ACS(tasks, resources)
        scheduleOptimizer.OptimizeSchedule()
    End Sub

    Sub LevelProject() 'Levels the project (no uncomfortable messages - with resource smoothing) # will need to descide on the resource cap level 
        InitializeProject()
        ' The status date becomes today at midnight, the date used in the leveling options below.
        Add_dev_item.MyProject.StatusDate = Today
        ' The leveling options are passed the status date and the project finish, with week by
        ' week as the period basis.
        Add_dev_item.MyProject.Application.LevelingOptionsEx(False, False, True, PjLevelOrder.pjLevelStandard, False, _
                            Add_dev_item.MyProject.StatusDate, Add_dev_item.MyProject.Finish, _
                            PjLevelPeriodBasis.pjWeekByWeek, False, False, True, False)
        ' True levels the whole project rather than only the selected resources.
        Add_dev_item.MyProject.Application.LevelNow(True)

    End Sub  'Levels the project with the correct setting for your organization 
#End Region 'General Methods
End Module
