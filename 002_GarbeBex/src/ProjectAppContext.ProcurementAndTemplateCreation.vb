' Updates procurement tasks in the active Microsoft Project plan and builds a new template project
' for a component. UpdateProc finds started tasks whose work type and resource names both contain
' "Proc", then asks the user whether overdue parts have arrived and records progress. It finishes
' by collapsing summary tasks that are inactive or complete. CreateTemplateCore uses the shared
' LastMethod value to cancel an operation already in progress, then prepares a blank project, asks
' for a component name and passes values through Globals.ThisAddIn.CustomSolutionValues and
' Add_dev_item.MYID to the entry and template-selection dialogs. It can copy a stored template's
' tasks and links into the new project, while CreateTemplate and EditTemplate hand their work to
' _templateService.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports Microsoft.Graph
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools

Imports GarbeBex.Control
Imports GarbeBex.TimesheetSync.Core
Imports System.Reflection

Partial Public NotInheritable Class ProjectAppContext


#Region "Proc"

    ''' <summary>
    ''' Walks every task twice: the first pass updates qualifying procurement tasks, and the second
    ''' pass collapses finished or inactive summaries. An error on one task is reported with that
    ''' task's name, and the loop continues with the next task.
    ''' </summary>
    Public Sub UpdateProc()
        Dim objTask As MSProject.Task
        Dim Cnt As Integer
        Dim workTypeField As MSProject.PjField
        Dim intResource As Integer

        Dim dblPercentComplete As Integer
        Dim dtFinish As Date

        Try
            InitializeProject()

            ' Only informs the user that the projects differ; Project is reassigned to the active
            ' project on the next line either way.
            If Not Project.Name = App.ActiveProject.Name Then
                MsgBox("We have switched To this project", vbOKOnly)
            End If

            Project = App.ActiveProject

            Try
                ' Expanding every outline level lets EditGoTo and SelectRow reach nested task
                ' rows; if expanding fails, the error is shown and processing still continues.
                Project.Application.OutlineShowAllTasks()
            Catch ex As Exception
                MessageBox.Show("An Error occurred While showing all tasks " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            'Get Statusdate
            Project.StatusDate = Now()
            ' The status date set just above is the date passed to UpdateProject below. The work
            ' type comes from the enterprise "WorkType" field when it exists, otherwise from local
            ' Text1, which CreateTemplateCore shows under the title WorkType.
            If EnterpriseFieldsExist() Then
                workTypeField = Project.Application.FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask) ' Get enterprise field name
            Else
                workTypeField = Project.Application.FieldNameToFieldConstant("Text1", MSProject.PjFieldType.pjTask) ' Get local field name


            End If

            'Loop through the tasks
            For Each objTask In Project.Tasks
                Try
                    ' vbBinaryCompare makes the match case-sensitive, so a work type such as
                    ' "Procurement" qualifies and "procurement" does not; the Nothing check runs
                    ' before GetField is called.
                    If Not objTask Is Nothing AndAlso InStr(objTask.GetField(workTypeField), "Proc", vbBinaryCompare) > 0 Then

                        Project.Application.EditGoTo(objTask.ID)
                        Project.Application.SelectRow()

                        If objTask.Active Then
                            ' Second filter: the resource names must also contain "Proc", as
                            ' "Material_Procurement" does.
                            If InStr(1, objTask.ResourceNames, "Proc") > 0 Then

                                ' Only tasks already started are handled, which the closing
                                ' message also tells the user.
                                If objTask.PercentComplete > 0 Then

                                    If Globals.ThisAddIn.Gdebug Then
                                        MsgBox("Procurement Task " + objTask.Name + " is in progress at:" & objTask.PercentComplete)

                                    End If

                                    ' The loop exits on a summary task, on a finish date not yet
                                    ' passed, or when the user answers Yes. Example: finish was
                                    ' yesterday and the user answers No, so the task drops to 80%
                                    ' and finish moves to tomorrow; the next pass then sees a
                                    ' future finish and exits.
                                    Do While objTask.PercentComplete < 100
                                        dblPercentComplete = objTask.PercentComplete
                                        dtFinish = objTask.Finish
                                        ' Double negative: this exits for summary tasks, so only
                                        ' detail tasks are updated.
                                        If Not objTask.Summary = False Then
                                            Exit Do
                                        End If

                                        ' For a published task, the constraint is reset to As Soon
                                        ' As Possible and progress is updated to the status date
                                        ' using the 0-or-100-percent rule.
                                        If objTask.IsPublished Then
                                            Project.Activate()
                                            objTask.OutlineShowAllTasks()
                                            Project.Application.EditGoTo(objTask.ID)
                                            objTask.ConstraintType = MSProject.PjConstraint.pjASAP
                                            intResource = Project.Application.UpdateProject(False, Project.StatusDate, MSProject.PjProjectUpdate.pj0to100Percent)

                                            Cnt = Cnt + 1
                                        End If
                                        ' Compares the finish date captured at the start of this
                                        ' pass, not any value UpdateProject may have changed.
                                        If dtFinish < Now() Then
                                            Dim result As DialogResult = MessageBox.Show("Has the product come In " _
                                             + objTask.Name + " arrived?", "Part Arrived", MessageBoxButtons.YesNo)
                                            If result = DialogResult.Yes Then
                                                objTask.PercentComplete = 100
                                                Exit Do
                                            Else
                                                objTask.PercentComplete = 80
                                                objTask.Finish = Now.AddDays(1)
                                            End If
                                        Else
                                            Exit Do
                                        End If
                                    Loop

                                End If
                            End If
                        End If
                    End If
                Catch objError As Exception
                    ' Per-task failure: the message names the task and the outer loop moves on.
                    MessageBox.Show("An Error occurred While processing task " _
                     + objTask.Name + " " + objError.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try


            Next
            ' Summary tasks that are inactive or 100% complete are collapsed, leaving open work
            ' visible.
            For Each objTask In Project.Tasks
                If Not objTask Is Nothing Then

                    If objTask.Summary Then

                        If Not objTask.Active OrElse objTask.PercentComplete = 100 Then

                            objTask.OutlineHideSubTasks()
                        End If
                    End If
                End If
            Next


            MsgBox("Procurement Tasks have been updated" + vbCr + "Note only the tasks that have been started are available To update!")


        Catch objError As Exception
            ' Outer failures are silent unless the add-in's debug flag is set.
            If Globals.ThisAddIn.Gdebug Then MessageBox.Show("An Error occurred updating Proc " + objError.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try
    End Sub
#End Region

#Region "Template Creation Routines"
    ''' <summary>
    ''' The template service object does the work.
    ''' </summary>
    Public Sub CreateTemplate()
        _templateService.CreateTemplate()
    End Sub

    ''' <summary>
    ''' Builds a new template project step by step: it cancels any pending operation, configures the
    ''' schedule and columns, gets a name, shows the entry dialog, optionally copies a template's
    ''' tasks, merges the entered values and renames the summary task. The method returns early,
    ''' leaving the new project open, when the name is empty or the entry dialog sets MYID to -1.
    ''' </summary>
    Friend Sub CreateTemplateCore()
        Dim projNew As MSProject.Project
        Dim ComponentName As String
        Dim customCollection As List(Of CustomSolution)
        Dim cusCustomSolution As CustomSolution
        Dim csManager As New CustomSolutionsManager
        Dim TFManager As New TemplateFileManager
        Dim Resource As MSProject.Resource

        Dim ValidComponentName As Boolean
        Dim newCustomSolution As CustomSolution

        Dim result2 As DialogResult
        ' A non-empty LastMethod means another operation is pending. Answering No aborts;
        ' answering Yes closes the active project without saving.
        If Not LastMethod = "" Then
            result2 = MessageBox.Show("Are you sure you want To cancel the" + LastMethod + "?",
                                 "Cancel: " + LastMethod, MessageBoxButtons.YesNo)
            If result2 = DialogResult.No Then Exit Sub

            Project = App.ActiveProject
            Project.Application.FileCloseEx(MSProject.PjSaveType.pjDoNotSave)


            LastMethod = "CreateTemplate"
        End If

        ' Marks this routine as the pending operation, so the next call sees it.
        LastMethod = "CreateTemplate"
        ' New tasks use fixed work, are auto-scheduled because SetTaskMode(False) turns manual
        ' mode off, and default to durations in days.
        projNew = App.Projects.Add

        projNew.Application.OutlineShowAllTasks()

        projNew.Application.OptionsSchedule(, , , , , MSProject.PjTaskFixedType.pjFixedWork)

        projNew.Application.SetTaskMode(False)
        projNew.DefaultDurationUnits = MSProject.PjUnit.pjDay


        RenameCustomFields()
        TFManager.ManageCustomSolutionsFile()

        App.ViewApply("&Gantt Chart")

        ' In the local case, Text1 is added under the title WorkType only if it is missing. In the
        ' enterprise case, the field's internal name is resolved first, because TableEditEx needs
        ' that name, and failures appear only in debug mode.
        If Not EnterpriseFieldsExist() Then
            If Not IsFieldInCurrentTable("Text1") Then
                App.TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType")
                App.TableApply(App.ActiveProject.CurrentTable)
            End If
        Else
            ' Try to add the resolved enterprise field safely
            Try
                If Globals.ThisAddIn.Gdebug Then System.Windows.Forms.MessageBox.Show(" Trying to put enterprise worktype in the view")
                Dim wtFieldConst As MSProject.PjField = App.FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask)
                Dim wtFieldName As String = App.FieldConstantToFieldName(wtFieldConst)

                If Globals.ThisAddIn.Gdebug Then System.Windows.Forms.MessageBox.Show("Resolved internal field name: " & wtFieldName)

                ' Now use the actual internal name when editing the table
                App.TableEditEx(App.ActiveProject.CurrentTable, True, , , , , wtFieldName, "WorkType")
                App.TableApply(App.ActiveProject.CurrentTable)

            Catch ex As Exception
                If Globals.ThisAddIn.Gdebug Then System.Windows.Forms.MessageBox.Show("Error resolving WorkType: " & ex.Message)
                ' fallback or ignore
            End Try
        End If

        ' --- SkillSet
        If Not EnterpriseFieldsExist() Then
            ' The same column logic applies to SkillSet through Text3; enterprise errors here are
            ' dropped without any message.
            If Not IsFieldInCurrentTable("Text3") Then
                App.TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Text3", "SkillSet")
                App.TableApply(App.ActiveProject.CurrentTable)
            End If
        Else
            Try

                Dim vskillSetFieldConst As MSProject.PjField = App.FieldNameToFieldConstant("SkillSet", MSProject.PjFieldType.pjTask)
                Dim skillSetFieldName As String = App.FieldConstantToFieldName(vskillSetFieldConst)

                App.TableEditEx(App.ActiveProject.CurrentTable, True, , , , , skillSetFieldName, "SkillSet")
                App.TableApply(App.ActiveProject.CurrentTable)

            Catch

                ' fallback or ignore
            End Try
        End If

        ' --- Work
        If Not IsFieldInCurrentTable("Work") Then
            ' Adds the Work column when it is missing, then fits column 8 and moves the split bar
            ' so ten columns show.
            App.TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Work", "Work", , , , , , , 5)

            App.TableApply(App.ActiveProject.CurrentTable)
        End If
        App.ColumnBestFit(8)
        App.SetSplitBar(10)

        For Each objResource As MSProject.Resource In projNew.Resources
            ' The name searched for contains "Proc", so tasks assigned to it pass UpdateProc's
            ' resource filter.
            If objResource.Name = "Material_Procurement" Then
                'Set resource to the found one
                Resource = objResource
                'exit loop after the first one found
                Exit For
            End If
        Next
        EnsureMaterialProcurementResource(projNew)

        ' Prompt for the component name.
        ValidComponentName = False
        ' Repeats until IsSharePointFriendly accepts the name. An empty entry, which InputBox also
        ' returns on Cancel, ends the routine at once.
        Do  ' Do loop
            ComponentName = InputBox("Please enter the component name", , "Component Name")
            ' if the component name is empty skip.
            If ComponentName = "" Then
                Return
            Else
                ' Check if the component name is SharePoint friendly
                If IsSharePointFriendly(ComponentName) Then
                    ValidComponentName = True  ' If the component name is SharePoint friendly
                Else
                    MessageBox.Show("The component name contains invalid characters. Please enter a valid name.", _
                                    "Invalid Name", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                ' If the component name is not SharePoint friendly, prompt the user to enter it again.
                ' until validation is successful.
            End If
        Loop Until ValidComponentName

        'Create a custom solution object where we can store the component name and all other values as they are entered in the Custom Solution Entry Form II.
        If TFManager.IsFileUpdated Then
            ' A newer solutions file is downloaded before any template is loaded from it.
            TFManager.DownloadFile()
        End If
        ' The default list holds one solution carrying only the entered name; it is replaced below
        ' if a template is chosen.
        customCollection = New List(Of CustomSolution)

        newCustomSolution = New CustomSolution With {
            .ComponentName = ComponentName,
            .ComponentDescription = "",
            .ComponentCost = 0,
            .ComponentOption = False,
            .ComponentType = "Hardware",
            .LeadTime = 0,
            .ModelID = 0,
            .OptionGroupName = "",
            .PartNumber = ""
        }


        customCollection.Add(newCustomSolution) ' Add the new item to the collection
        ' These shared values are read back after the entry dialog closes, so they are reset here
        ' to known defaults first.
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = ComponentName
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = 0
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""


        ' MYID is set to 0 before the dialog opens; a value of -1 after it closes cancels the rest
        ' of the creation.
        Add_dev_item.MYID = 0
        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()
        If Add_dev_item.MYID = -1 Then
            Exit Sub
        End If

        ' We need to see if the user has a template available
        Dim result As DialogResult = MessageBox.Show("Would you Like to copy a  templates tasks?",
                                 "Load Template", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            ' MYID is reused here: a non-zero value after the selection dialog is the template to
            ' load, while 0 keeps the single default entry.
            Add_dev_item.MYID = 0
            ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()
            If Not Add_dev_item.MYID = 0 Then

                customCollection = csManager.LoadCustomSolutions(Add_dev_item.MYID, False, False, "")
            End If
        End If
        ' Uses the first loaded solution, or a blank one if the load returned nothing.
        If Not customCollection.Count = 0 Then
            cusCustomSolution = customCollection.First
        Else
            cusCustomSolution = New CustomSolution
        End If


        ' Merge rule: entered values override the template only when set. For numeric fields, "=
        ' Nothing" means 0, so an entered cost of 0 keeps a template cost of 500. ComponentOption
        ' is always copied.
        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentDescription Is Nothing Then
            cusCustomSolution.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
        End If


        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentCost = Nothing Then
            cusCustomSolution.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost
        End If
        cusCustomSolution.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
        If Not Globals.ThisAddIn.CustomSolutionValues.ComponentType Is Nothing Then
            cusCustomSolution.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
        End If
        If Not Globals.ThisAddIn.CustomSolutionValues.LeadTime = Nothing Then
            cusCustomSolution.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime
        End If

        If Not Globals.ThisAddIn.CustomSolutionValues.ModelID = 0 Then
            cusCustomSolution.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
        End If
        If Not Globals.ThisAddIn.CustomSolutionValues.OptionGroupName Is Nothing Then
            cusCustomSolution.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
        End If

        If Not Globals.ThisAddIn.CustomSolutionValues.PartNumber Is Nothing Then
            cusCustomSolution.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        End If


        ' A fresh ID from csManager is stored in both the shared values and the solution object.
        Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = csManager.GetNextID

        Globals.ThisAddIn.CustomSolutionValues.ComponentName = ComponentName

        cusCustomSolution.CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID

        ' Tasks are copied only when a template was picked and it actually has tasks.
        If Not Add_dev_item.MYID = 0 Then
            If Not cusCustomSolution.CSTasks Is Nothing Then
                ' Build recommended SkillSet map once for normalization
                Dim recommendedMap As Dictionary(Of String, List(Of String))
                ' The map is built once and reused for every task in the loop.
                recommendedMap = _templateService.BuildRecommendedSkillSetMap()
                ' Loop through the tasks and add them to the template file
                For Each csTask As CustomTask In cusCustomSolution.CSTasks
                    ' Normalize SkillSet: if missing, try recommended SkillSet by WorkType
                    Dim normalizedSkill As String = csTask.SkillSet
                    ' Fallback: a blank SkillSet takes the first recommended skill for the task's
                    ' WorkType; if the WorkType is not in the map, the skill stays blank.
                    If String.IsNullOrWhiteSpace(normalizedSkill) AndAlso Not String.IsNullOrWhiteSpace(csTask.WorkType) Then
                        If recommendedMap.ContainsKey(csTask.WorkType) Then
                            normalizedSkill = recommendedMap(csTask.WorkType).FirstOrDefault()
                        End If
                    End If
                    ' Tasks are appended in list order, and the writes below address them by
                    ' csTask.TaskID. They reach the task just added only when template IDs run 1,
                    ' 2, 3 and so on in that same order.
                    projNew.Tasks.Add(csTask.TaskName)  'Add new task to the project
                    projNew.Tasks(projNew.Tasks.Count).Manual = False

                    'Add the task details to the template file
                    If Not ComponentName Is Nothing Then
                        If Not csTask.TaskDescription Is Nothing Then
                            ' Notes are prefixed with the component name so the source component
                            ' is recognisable.
                            projNew.Tasks(csTask.TaskID).Notes = ComponentName & " Task Note " & vbCr & csTask.TaskDescription
                        End If
                    End If
                    If Not csTask.WorkType Is Nothing Then
                        ' Values are written to local Text1 and Text3, the fields shown as
                        ' WorkType and SkillSet in the non-enterprise case.
                        projNew.Tasks(csTask.TaskID).Text1 = csTask.WorkType
                    End If
                    If Not normalizedSkill Is Nothing Then
                        projNew.Tasks(csTask.TaskID).Text3 = normalizedSkill
                    End If
                    If Not csTask.TaskResource Is Nothing Then
                        projNew.Tasks(csTask.TaskID).ResourceNames = csTask.TaskResource
                    End If
                    ' Outline level is applied only when it is 1 or more; lower values leave the
                    ' default level.
                    If Not csTask.OutlineLevel < 1 Then
                        projNew.Tasks(csTask.TaskID).OutlineLevel = csTask.OutlineLevel
                    End If
                    ' A zero duration or non-positive work is skipped, leaving Project's own
                    ' defaults.
                    If Not csTask.TaskDuration = 0 Then
                        projNew.Tasks(csTask.TaskID).Duration = csTask.TaskDuration
                    End If
                    If csTask.TaskWork > 0 Then
                        projNew.Tasks(csTask.TaskID).Work = csTask.TaskWork
                    End If
                    projNew.Tasks(csTask.TaskID).Manual = False

                Next csTask

                ' Links are set in a second pass, because a predecessor or successor may refer to
                ' a task that appears later in the list and would not exist yet during the first
                ' pass.
                For Each csTask As CustomTask In cusCustomSolution.CSTasks
                    projNew.Activate()
                    projNew.Application.EditGoTo(csTask.TaskID)
                    projNew.Tasks(csTask.TaskID).Predecessors = csTask.TaskPredessors
                    projNew.Tasks(csTask.TaskID).Successors = csTask.TaskSuccessors
                Next csTask
            End If
        End If
        ' The summary task is shown and renamed to the component name; GetProjectSummaryTaskSafe
        ' can return Nothing, in which case the rename is skipped.
        projNew.DisplayProjectSummaryTask = True
        Dim objProjectSummaryTask As MSProject.Task = GetProjectSummaryTaskSafe(projNew)
        If Not objProjectSummaryTask Is Nothing Then
            objProjectSummaryTask.Name = ComponentName
        End If


        ' Nothing is stored yet; the user must press Save Template to add the template to the
        ' database.
        MessageBox.Show("Please update the tasks for " & ComponentName & " item And link them accordingly" & vbCr &
                        "You will need to press the Save Template button to add this to you database!")
        projNew.DisplayProjectSummaryTask = True

    End Sub

    ''' <summary>
    ''' Editing is handled entirely by the template service object.
    ''' </summary>
    Public Sub EditTemplate()
        _templateService.EditTemplate()
    End Sub

#End Region
End Class
