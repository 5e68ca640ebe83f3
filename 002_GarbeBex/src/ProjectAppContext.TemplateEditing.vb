' Turns a saved component template into an editable Microsoft Project plan, then saves the user's
' edits back as a custom solution. EditTemplateCore first clears any unfinished operation, then
' opens a blank project and prepares the Gantt table with WorkType, SkillSet and Work columns. It
' loads the solution chosen on the template selection form and rebuilds its tasks, resource
' assignments and links. Component details pass to and from the entry form through the shared
' Globals.ThisAddIn.CustomSolutionValues. The edited tasks are then read back into a new
' CustomSolution, stored, and checked in. The remaining members forward directly to
' _templateService.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject
Imports GarbeBex.TimesheetSync.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports MSProject = Microsoft.Office.Interop.MSProject

Partial Public NotInheritable Class ProjectAppContext

    ''' <summary>
    ''' Runs in a fixed order: confirm, set up the project and view, reset the shared values, select
    ''' a template, rebuild it, edit its details, then save. Rebuilding must finish before the entry
    ''' form opens, because the form's cost comes from assignments made during the rebuild.
    ''' </summary>
    Friend Sub EditTemplateCore()

        Dim myTemplateProject As MSProject.Project
        Dim customSolutionsMgr As New CustomSolutionsManager
        Dim fileMgr As New TemplateFileManager

        Dim id As Integer
        ' Adds up the assignment units of Material_Procurement across all tasks. It is declared
        ' Integer, so each sum is converted back to a whole number. For example, two tasks with
        ' "[$1200]" and "[$300]" give 1500.
        Dim componentCostBeforeAdjustment As Integer = 0
        Dim mySol As List(Of CustomSolution)
        Dim mySolution As CustomSolution
        Dim myCustomSol As CustomSolution
        Dim myNewTaskResource As MSProject.Resource

        ' A non-empty LastMethod means an earlier operation left its project open. Answering Yes
        ' closes the active project without saving before the new one is created. Answering No
        ' leaves everything as it was.
        If LastMethod <> "" Then
            Dim result As DialogResult
            result = MessageBox.Show("Are you sure you want to cancel the " & LastMethod & "?", "Cancel: " & LastMethod, MessageBoxButtons.YesNo)
            If result = DialogResult.No Then
                Exit Sub
            End If
            Project = App.ActiveProject
            ' pjDoNotSave discards any unsaved changes in the project being abandoned.
            CType(Project.Application, MSProject._MSProject).FileCloseEx(PjSaveType.pjDoNotSave)
            LastMethod = "EditTemplate"
        End If
        LastMethod = "EditTemplate"
        'Create a new project in MSP
        myTemplateProject = App.Projects.Add()

        myTemplateProject.Application.OutlineShowAllTasks()
        ' Sets fixed work as the default task type, so new tasks keep their work value when their
        ' duration or units change later.
        CType(myTemplateProject.Application, MSProject._MSProject).OptionsSchedule(, , , , , PjTaskFixedType.pjFixedWork)

        ' Makes durations typed without a unit count as days in this project.
        myTemplateProject.DefaultDurationUnits = PjUnit.pjDay

        'precheck of generic fields. if they are not present, then add them.

        RenameCustomFields()
        fileMgr.ManageCustomSolutionsFile()
        ' Applies the Gantt Chart view first, so the column edits below act on its task table.
        CType(App, MSProject._MSProject).ViewApply("&Gantt Chart")
        ' Check if enterprise fields Text1 and Text3 exist cond - worktype and Skillset available for older sites.
        If Not EnterpriseFieldsExist() Then
            ' Add WorkType to Text1
            If Not IsFieldInCurrentTable("Text1") Then
                ' Adds the local Text1 field to the current table under the title WorkType.
                ' Reapplying the table makes the new column show up.
                CType(App, MSProject._MSProject).TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Text1", "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)
                CType(App, MSProject._MSProject).TableApply(Name:=App.ActiveProject.CurrentTable)
            End If
        Else
            ' Handle the enterprise fields WorkType and SkillSet
            Try
                ' Gdebug turns on diagnostic message boxes at each step.
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show(" Trying to put enterprise worktype in the view")
                End If

                ' Convert WorkType to internal format and add it to the view
                Dim fieldConstant As MSProject.PjField = CType(App, MSProject._MSProject).FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask)
                ' Converts the enterprise field's constant back to its internal field name,
                ' because TableEditEx takes a field name and not the display name WorkType.
                Dim internalFieldName As String = App.FieldConstantToFieldName(fieldConstant)

                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Resolved internal field name: " & internalFieldName)
                End If

                CType(App, MSProject._MSProject).TableEditEx(App.ActiveProject.CurrentTable, True, , , , , internalFieldName, "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)

                CType(App, MSProject._MSProject).TableApply(Name:=App.ActiveProject.CurrentTable)
            Catch ex As Exception
                ' A failure to resolve or add the column is swallowed, and only debug mode shows
                ' it; the view then has no WorkType column.
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show("Error resolving WorkType: " & ex.Message)
                End If
            End Try
        End If


        ' Check if enterprise fields Text1 and Text3 exist cond - worktype and Skillset available for older sites.

        If Not EnterpriseFieldsExist() Then
            ' Add SkillSet to Text3
            If Not IsFieldInCurrentTable("Text3") Then
                ' Same as the Text1 step above, using Text3 as the local SkillSet column.
                CType(App, MSProject._MSProject).TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Text3", "SkillSet", 10, 2, , False, 255, 1, , 1, , , , 8)
                CType(App, MSProject._MSProject).TableApply(Name:=App.ActiveProject.CurrentTable)
            End If
        Else
            'WorkType and skillset dealt here
            Try
                ' If SkillSet cannot be resolved, the empty Catch leaves the view without that
                ' column and gives no message.
                Dim fieldConstant As MSProject.PjField = CType(App, MSProject._MSProject).FieldNameToFieldConstant("SkillSet", MSProject.PjFieldType.pjTask)
                Dim internalFieldName As String = App.FieldConstantToFieldName(fieldConstant)
                CType(App, MSProject._MSProject).TableEditEx(App.ActiveProject.CurrentTable, True, , , , , internalFieldName, "SkillSet", 10, 2, , False, 255, 1, , 1, , , , 8)
                CType(App, MSProject._MSProject).TableApply(Name:=App.ActiveProject.CurrentTable)
            Catch ex As Exception
            End Try
        End If
        ' Adds a Work column only when the table does not already have one, so repeated runs do
        ' not add a second copy.
        If Not IsFieldInCurrentTable("Work") Then
            CType(App, MSProject._MSProject).TableEditEx(App.ActiveProject.CurrentTable, True, , , , , "Work", "Work", 10, 2, , False, 255, 1, 5, 1, , , , 8)
            CType(App, MSProject._MSProject).TableApply(Name:=App.ActiveProject.CurrentTable)
        End If

        ' Call the ColumnBestFit function
        CType(App, MSProject._MSProject).ColumnBestFit(8)
        ' Moves the split bar so the table part of the view shows 10 columns.
        CType(App, MSProject._MSProject).SetSplitBar(10)

        Dim objResource As MSProject.Resource
        For Each objResource In myTemplateProject.Resources
            If objResource.Name = "Material_Procurement" Then
                myNewTaskResource = objResource
                Exit For
            End If
        Next

        EnsureMaterialProcurementResource(myTemplateProject)

        ' Reset custom solution values
        Globals.ThisAddIn.CustomSolutionValues.ComponentName = ""
        ' Clears the shared component values so the entry form cannot show the component from an
        ' earlier run. ComponentType falls back to "Hardware" and ModelID to the string "0".
        Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = ""
        Globals.ThisAddIn.CustomSolutionValues.ComponentCost = 0
        Globals.ThisAddIn.CustomSolutionValues.ComponentOption = False
        Globals.ThisAddIn.CustomSolutionValues.ComponentType = "Hardware"
        Globals.ThisAddIn.CustomSolutionValues.LeadTime = 0
        Globals.ThisAddIn.CustomSolutionValues.ModelID = "0"
        Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = ""
        Globals.ThisAddIn.CustomSolutionValues.PartNumber = ""

        'Check if the file is updated and download if necessary
        If fileMgr.IsFileUpdated() Then

            ' Fetches a newer template file before the selection form opens, so the form lists
            ' current templates.
            fileMgr.DownloadFile()
        End If
        'show the template selection form
        ThisAddIn.MyForms.TemplateSelectionFormI.ShowDialog()
        ' Read once here, then used both when writing task fields and when reading them back, so
        ' both directions use the same field scheme.
        Dim hasEnterprise As Boolean = EnterpriseFieldsExist()

        ' Maps each work type to its recommended skill sets. The first entry is used when a saved
        ' task has a work type but no skill set.
        Dim skillSetMap = _templateService.BuildRecommendedSkillSetMap()
        ' A value of 0 means unresolved. Only the SkillSet lookup sits inside Try, so a site
        ' without it keeps 0, and SkillSet writes are skipped below.
        Dim workTypeFieldId As MSProject.PjField = 0
        Dim skillSetFieldId As MSProject.PjField = 0
        If hasEnterprise Then
            workTypeFieldId = CType(myTemplateProject.Application, MSProject._MSProject).FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask)
            Try
                skillSetFieldId = CType(myTemplateProject.Application, MSProject._MSProject).FieldNameToFieldConstant("SkillSet", MSProject.PjFieldType.pjTask)
            Catch
            End Try
        End If

        ' MYID is checked after the selection form closes; 0 means no template was chosen.
        If Add_dev_item.MYID <> 0 Then
            id = Add_dev_item.MYID
            ' Only the first element of the returned list is used as the template.
            mySol = customSolutionsMgr.LoadCustomSolutions(id, False, False, "")
            If mySol Is Nothing OrElse mySol.Count = 0 Then
                MessageBox.Show("Template loaded having no tasks for the given ID.")
            Else

                mySolution = mySol(0)

                ' Set the name for the new template
                myTemplateProject.Name = mySolution.ComponentName

                ' Restore tasks based on the saved solution
                For Each myTask As CustomTask In mySolution.CSTasks
                    Dim effectiveSkillSet As String = myTask.SkillSet
                    ' For example, a task with WorkType "Install" and an empty SkillSet gets the
                    ' first skill set listed under "Install". With no map entry, or an empty list,
                    ' it stays blank or becomes Nothing.
                    If String.IsNullOrWhiteSpace(effectiveSkillSet) AndAlso Not String.IsNullOrWhiteSpace(myTask.WorkType) Then

                        ' Check if the WorkType exists in the map
                        If skillSetMap.ContainsKey(myTask.WorkType) Then
                            effectiveSkillSet = skillSetMap(myTask.WorkType).FirstOrDefault()
                        End If
                    End If

                    ' Tasks.Add appends to the end. The new task is then found by count here but
                    ' by myTask.TaskID below, so the saved TaskIDs must run 1 to n in list order.
                    ' Otherwise fields land on the wrong task.
                    myTemplateProject.Tasks.Add(myTask.TaskName)

                    myTemplateProject.Tasks(myTemplateProject.Tasks.Count).Manual = False
                    myTemplateProject.Tasks(myTask.TaskID).Notes = myTask.TaskDescription
                    If hasEnterprise Then
                        Try
                            ' A failure on one task is reported, and the loop goes on with the
                            ' next field and task.
                            myTemplateProject.Tasks(myTask.TaskID).SetField(workTypeFieldId, myTask.WorkType)
                        Catch ex As Exception
                            MessageBox.Show("Error setting WorkType to: " & myTask.WorkType & " for task " & myTask.TaskID & ": " & ex.Message)
                        End Try
                        If skillSetFieldId <> 0 Then
                            Try
                                myTemplateProject.Tasks(myTask.TaskID).SetField(skillSetFieldId, effectiveSkillSet)
                            Catch ex As Exception
                                MessageBox.Show("Error setting SkillSet to: " & effectiveSkillSet & " for task " & myTask.TaskID & ": " & ex.Message)
                            End Try
                        End If
                    Else
                        ' Without enterprise fields, the values go into local Text1 and Text3, the
                        ' columns added to the view earlier.
                        myTemplateProject.Tasks(myTask.TaskID).Text1 = myTask.WorkType
                        myTemplateProject.Tasks(myTask.TaskID).Text3 = effectiveSkillSet
                    End If


                    ' Handle resources and allocations
                    Dim resourceUnits As Dictionary(Of String, Double) = New Dictionary(Of String, Double)()
                    Dim resourcesList As List(Of String) = New List(Of String)()

                    ' Splits TaskResource at commas that are outside square brackets. For example,
                    ' "Engineer [50%], Material_Procurement [$1,200]" gives "Engineer [50%]" and
                    ' "Material_Procurement [$1200]". An empty string gives no assignments.
                    Dim currentResource As New System.Text.StringBuilder()
                    Dim insideBrackets As Boolean = False

                    For Each c As Char In myTask.TaskResource
                        If c = "["c Then
                            insideBrackets = True
                        ElseIf c = "]"c Then
                            insideBrackets = False
                        End If

                        If c = ","c AndAlso insideBrackets = False Then
                            resourcesList.Add(currentResource.ToString().Trim())
                            currentResource.Clear()
                        ElseIf c = ","c AndAlso insideBrackets = True Then
                            ' Ignore commas inside square brackets
                            If Globals.ThisAddIn.Gdebug = True Then MessageBox.Show("inside brackets and found ,")
                            ' Dropping the comma here removes thousands separators inside a
                            ' bracket without splitting the item.
                            Continue For ' Skip adding this comma to currentResource
                        Else
                            currentResource.Append(c)
                        End If
                    Next

                    ' Add any remaining resource
                    If currentResource.Length > 0 Then
                        ' The last item has no comma after it, so it is added here.
                        resourcesList.Add(currentResource.ToString().Trim())
                    End If

                    ' Now assign resources and units to the task
                    For Each resource As String In resourcesList
                        resource = resource.Trim()

                        ' Assuming resource is in the format "RESOURCENAME [UNITS]"
                        Dim resSplit() As String = resource.Split("["c)
                        ' The resource name is the text before the first "[". Text after a later
                        ' "[" is ignored.
                        Dim resName As String = resSplit(0).Trim()

                        ' Default units
                        Dim resUnits As Double = 1.0
                        ' An item with no bracket is assigned at 1.0 units.
                        If resSplit.Length > 1 Then
                            ' Symbols are stripped before parsing, so "[50%]" gives 0.5 and
                            ' "[$1200]" gives 1200. Any other text, such as a unit label, makes
                            ' Double.Parse throw, and nothing here catches it.
                            Dim rstr As String = resSplit(1).Replace("]", "").Replace("$", "").Replace(",", "").Replace("%", "").Trim()
                            resUnits = Double.Parse(rstr)
                            If resSplit(1).Contains("%") Then resUnits = resUnits / 100
                        End If

                        ' Find or add resource
                        Dim resID As Integer = -1
                        ' Searches for an exact name match, so an existing resource is reused
                        ' rather than added a second time.
                        For Each resItem As Microsoft.Office.Interop.MSProject.Resource In myTemplateProject.Resources
                            If resItem.Name = resName Then
                                resID = resItem.ID
                                Exit For
                            End If
                        Next
                        ' A new resource gets a standard rate of 1. Material_Procurement is made a
                        ' material resource, so its units read directly as cost. Any other name
                        ' becomes a work resource.
                        If resID = -1 Then
                            Dim newres As Microsoft.Office.Interop.MSProject.Resource
                            newres = myTemplateProject.Resources.Add(resName)
                            newres.StandardRate = 1
                            If resName = "Material_Procurement" Then
                                newres.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeMaterial
                            Else
                                newres.Type = Microsoft.Office.Interop.MSProject.PjResourceTypes.pjResourceTypeWork
                            End If

                            resID = newres.ID
                        End If

                        ' Assign resource to task
                        If resUnits = 0 Then resUnits = 1
                        ' Arguments are task ID, resource ID and units. A units value of 0 was
                        ' raised to 1 just before this.
                        myTemplateProject.Tasks(myTask.TaskID).Assignments.Add(myTask.TaskID, resID, resUnits)

                        ' Update units in assignment
                        For Each assign As MSProject.Assignment In myTemplateProject.Tasks(myTask.TaskID).Assignments
                            ' Sets Units again on the matching assignment and adds
                            ' Material_Procurement units to the component cost. For example,
                            ' "[$1200]" at rate 1 adds 1200.
                            If assign.ResourceID = resID Then
                                assign.Units = resUnits
                                If assign.ResourceName = "Material_Procurement" Then
                                    componentCostBeforeAdjustment += assign.Units

                                End If

                            End If
                        Next

                        Dim rnames3 As String
                        rnames3 = myTemplateProject.Tasks(myTask.TaskID).ResourceNames

                    Next

                    ' Outline level is applied in list order, so a task is indented under
                    ' whichever task comes before it.
                    myTemplateProject.Tasks(myTask.TaskID).OutlineLevel = CType(myTask.OutlineLevel, Short)
                    myTemplateProject.Tasks(myTask.TaskID).Duration = myTask.TaskDuration

                    myTemplateProject.Tasks(myTask.TaskID).Manual = False
                    ' Work is written only when the saved value is non-zero; otherwise Project
                    ' works it out from duration and units.
                    If myTask.TaskWork <> 0 Then myTemplateProject.Tasks(myTask.TaskID).Work = myTask.TaskWork

                Next

                ' Restore precedence and successor relationships
                For Each myTask As CustomTask In mySolution.CSTasks
                    ' Links are set in a second pass, once every task exists, so predecessor and
                    ' successor strings do not point to tasks not yet added. EditGoTo scrolls the
                    ' view to each task in turn.
                    CType(myTemplateProject.Application, MSProject._MSProject).EditGoTo(myTask.TaskID)
                    myTemplateProject.Tasks(myTask.TaskID).Predecessors = myTask.TaskPredessors
                    myTemplateProject.Tasks(myTask.TaskID).Successors = myTask.TaskSuccessors
                Next

                MessageBox.Show("Please update the tasks For " & mySolution.ComponentName & " item And link them accordingly")
                ' Fills the shared values for the entry form. ComponentCost comes from the summed
                ' material units, not from the saved cost.
                Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID = id
                Globals.ThisAddIn.CustomSolutionValues.ComponentName = mySol(0).ComponentName
                Globals.ThisAddIn.CustomSolutionValues.ComponentDescription = mySol(0).ComponentDescription
                Globals.ThisAddIn.CustomSolutionValues.ComponentCost = componentCostBeforeAdjustment
                Globals.ThisAddIn.CustomSolutionValues.ComponentOption = mySol(0).ComponentOption
                Globals.ThisAddIn.CustomSolutionValues.ComponentType = mySol(0).ComponentType
                Globals.ThisAddIn.CustomSolutionValues.LeadTime = mySol(0).LeadTime
                Globals.ThisAddIn.CustomSolutionValues.ModelID = mySol(0).ModelID
                Globals.ThisAddIn.CustomSolutionValues.OptionGroupName = mySol(0).OptionGroupName
                Globals.ThisAddIn.CustomSolutionValues.PartNumber = mySol(0).PartNumber
            End If

        Else
            ' The blank project stays open and LastMethod stays "EditTemplate", so the next call
            ' asks before closing it.
            MessageBox.Show("No template was selected")
            Exit Sub

        End If
        ' The modal form edits the shared values, which are copied back into the solution below.
        ThisAddIn.MyForms.CustomSolutionEntryFormI.ShowDialog()

        ' When no solution was loaded, the method stops here and the project stays open.
        If Not (mySol Is Nothing) AndAlso mySol.Count > 0 Then
            mySolution = mySol.Item(0)
            mySolution.ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName
            mySolution.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
            mySolution.ComponentCost = Globals.ThisAddIn.CustomSolutionValues.ComponentCost
            mySolution.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
            mySolution.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
            mySolution.LeadTime = Globals.ThisAddIn.CustomSolutionValues.LeadTime
            mySolution.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
            mySolution.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
            mySolution.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        Else
            MessageBox.Show("Template Is Not loaded properly.")

            Exit Sub
        End If


        ' Builds a new object, not the loaded one, so the saved task list contains only what is in
        ' the project now. Its ID is taken from MYID.
        If Not (mySolution Is Nothing) Then
            ' Create a new custom solution object
            myCustomSol = New CustomSolution With {
                .ComponentName = mySolution.ComponentName,
                .ComponentDescription = mySolution.ComponentDescription,
                .CS_ComponentID = Add_dev_item.MYID,
                .ComponentOption = mySolution.ComponentOption,
                .ComponentType = mySolution.ComponentType,
                .ComponentCost = mySolution.ComponentCost,
                .ModelID = mySolution.ModelID,
                .OptionGroupName = mySolution.OptionGroupName,
                .PartNumber = mySolution.PartNumber,
                .LeadTime = mySolution.LeadTime
            }

            ' Only add tasks if they exist
            If myTemplateProject.Tasks.Count > 0 Then
                ' Only iterate over the tasks if CSTasks is not Nothing
                If myCustomSol.CSTasks Is Nothing Then
                    ' The new object may come with no task list, so one is created before tasks
                    ' are added.
                    myCustomSol.CSTasks = New List(Of CustomTask)()
                End If

                ' Reads every task back from the project, user edits included. TaskResource comes
                ' from ResourceNames, whose bracketed units the parser above reads on the next
                ' load.
                For Each myTask As MSProject.Task In myTemplateProject.Tasks
                    Dim newTask As New CustomTask With {
                        .TaskID = myTask.ID,
                        .TaskName = myTask.Name,
                        .TaskDescription = myTask.Notes,
                        .TaskWork = myTask.Work,
                        .TaskDuration = myTask.Duration,
                        .TaskResource = myTask.ResourceNames,
                        .TaskPredessors = myTask.Predecessors,
                        .TaskSuccessors = myTask.Successors,
                        .TaskNotes = myTask.Notes,
                        .OutlineLevel = myTask.OutlineLevel
                    }
                    If hasEnterprise Then
                        ' Field constants are resolved again for each task through the application
                        ' that owns the projects. Only the SkillSet read sits in Try; a failure
                        ' there falls back to an empty string.
                        Dim taskWorkTypeFieldId As MSProject.PjField = CType(Project.Application, MSProject._MSProject).FieldNameToFieldConstant("WorkType", MSProject.PjFieldType.pjTask)
                        newTask.WorkType = myTask.GetField(taskWorkTypeFieldId).ToString()
                        Try
                            Dim taskSkillSetFieldId As MSProject.PjField = CType(Project.Application, MSProject._MSProject).FieldNameToFieldConstant("SkillSet", MSProject.PjFieldType.pjTask)
                            newTask.SkillSet = myTask.GetField(taskSkillSetFieldId).ToString()
                        Catch
                            newTask.SkillSet = String.Empty
                        End Try
                    Else
                        ' Without enterprise fields, the values are read from the same local Text1
                        ' and Text3 fields written during the rebuild.
                        newTask.WorkType = myTask.Text1
                        newTask.SkillSet = myTask.Text3
                    End If

                    myCustomSol.CSTasks.Add(newTask)
                Next
                ' Update the custom solution with the tasks
                If Not customSolutionsMgr.UpdateCustomSolution(myCustomSol) Then
                    ' Returning here skips both the close and the check-in, so the project stays
                    ' open for another try.
                    MessageBox.Show("Failed to update the custom solution.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
            End If

            ' Close the project after saving
            CType(myTemplateProject.Application, MSProject._MSProject).FileCloseEx(PjSaveType.pjDoNotSave)
            ' Admin mode keeps the file checked out; otherwise it is checked in under the
            ' component's name and ID after the project closes.
            If Not Globals.ThisAddIn.AdminMode Then
                fileMgr.CheckInFile(myCustomSol.ComponentName, myCustomSol.CS_ComponentID)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes straight through to _templateService and returns its result unchanged.
    ''' </summary>
    Public Function CheckAndAddWorkTypes() As Boolean
        Return _templateService.CheckAndAddWorkTypes()
    End Function

    ''' <summary>
    ''' Passes straight through to _templateService and returns its result unchanged.
    ''' </summary>
    Public Function CheckAndAddSkillSets() As Boolean
        Return _templateService.CheckAndAddSkillSets()
    End Function

    ''' <summary>
    ''' Passes the given project to _templateService and returns the integer it reports.
    ''' </summary>
    Private Function ApplyRecommendedSkillSetsForEmptyTasks(myTemplateProject As MSProject.Project) As Integer
        Return _templateService.ApplyRecommendedSkillSetsForEmptyTasks(myTemplateProject)
    End Function

    ''' <summary>
    ''' Saving is done entirely by _templateService.
    ''' </summary>
    Public Sub SaveTemplate()
        _templateService.SaveTemplate()
    End Sub


End Class
