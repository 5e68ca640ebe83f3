' Prepares the active Microsoft Project file for the add-in's task data. It puts WorkType (Text1)
' and Work columns in the Gantt table, renames task custom fields, and builds pick lists on Text1
' and Text3 from work types and skill sets supplied by CustomSolutionsManager. The private
' wrappers pass work to _customFieldService, while the Core variants act directly on the Project
' application. It also levels resources, finds or creates a material resource, and runs ACS on a
' fixed sample. A nested TemplateService forwards template calls to the context.
Imports Microsoft.Office.Interop.MSProject
Imports GarbeBex.TimesheetSync.Core

Partial Public NotInheritable Class ProjectAppContext

    Friend Sub RenameCustomFieldsCore()

        ' Supplies the stored work types and skill sets used by both value-list blocks below.
        Dim customSolutionsManager As New CustomSolutionsManager()
        ' Rebinding Project to the active project on each call means every later Me.Project call
        ' acts on the document the user is viewing.
        Me.Project = Me.App.ActiveProject
        Me.Project.Activate()

        ' With enterprise fields present the sub leaves before any table, rename or value-list
        ' change; the warning appears only in debug mode.
        If EnterpriseFieldsExist() Then
            If Globals.ThisAddIn.Gdebug Then
                MessageBox.Show("This project is connected to a Project Web App (PWA) instance. Custom fields are managed at the server level.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Exit Sub
        End If

        ' The Gantt Chart view is applied first because the column probes and TableEditEx below
        ' act on the current table of the active view.
        Me.App.ViewApply("&Gantt Chart")

        If Not IsFieldInCurrentTable("Text1") Then

            ' Adds a Text1 column titled WorkType, which matches the name Text1 receives from
            ' RenameCustomField further down.
            Me.App.TableEditEx(Me.App.ActiveProject.CurrentTable, True, , , , ,
                "Text1", "WorkType", 10, 2, , False, 255, 1, , 1, , , , 8)


            ' Re-applying the table makes the edited definition visible.
            Me.App.TableApply(Me.App.ActiveProject.CurrentTable)

        End If

        If Not IsFieldInCurrentTable("Work") Then
            ' Work is added the same way, but only when the probe finds it missing.
            Me.App.TableEditEx(Me.App.ActiveProject.CurrentTable, True, , , , ,
                "Work", "Work", 10, 2, , False, 255, 1, 5, 1, , , , 8)

            Me.App.TableApply(Me.App.ActiveProject.CurrentTable)
        End If


        Me.App.ColumnBestFit(8)
        Me.App.SetSplitBar(10)

        ' Each rename skips a field that already carries some other non-default name, so names a
        ' user chose are kept.
        RenameCustomField("PartNumber", PjField.pjTaskText2)
        RenameCustomField("ComponentID", PjField.pjTaskNumber1)
        RenameCustomField("QTY", PjField.pjTaskNumber2)
        RenameCustomField("CSComponentID", PjField.pjTaskNumber3)
        RenameCustomField("WorkType", PjField.pjTaskText1)
        RenameCustomField("SkillSet", PjField.pjTaskText3)

        ' Both lists are fetched once and reused by the work type and skill set blocks.
        Dim wtypes As List(Of WorkType) = customSolutionsManager.GetWorkTypes()
        Dim skillsets As List(Of SkillSet) = customSolutionsManager.GetSkillSets()

        Try
            ' Worktype
            Dim renamed As Boolean = False

            Dim _Name As String = Me.Project.Application.CustomFieldGetName(PjCustomField.pjCustomTaskText1)
            ' The field counts as renamed when its current name differs from its default name.
            ' After the renames above, this holds whenever the WorkType rename took effect.
            If _Name <> Me.Project.Application.FieldConstantToFieldName(PjField.pjTaskText1) Then
                renamed = True
            End If

            ' Fresh field: it gets a value list with default "Build" in ascending order, is set to
            ' show that list, and is filled only with the stored work types.
            If Not renamed Then

                ' Worktype
                Me.Project.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText1, True, "Build", , , , PjListOrder.pjListOrderAscending)


                Me.Project.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText1, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)


                Me.Project.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText1, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)

                For Each wt In wtypes
                    Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, wt.WorkTypeName, wt.WorkTypeDescription)
                Next

            Else
                ' Collects each distinct non-empty Text1 value already on tasks. The HashSet drops
                ' duplicates, and the Nothing check skips blank task rows in the Tasks collection.
                Dim existingWorktypes As New HashSet(Of String)
                For Each task As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                    If task IsNot Nothing AndAlso Not String.IsNullOrEmpty(task.Text1) Then
                        existingWorktypes.Add(task.Text1)
                    End If
                Next
                ' The list setup repeats the other branch, so both paths leave the field with the
                ' same default, order and value-list attribute.
                Me.Project.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText1, True, "Build", , , , PjListOrder.pjListOrderAscending)


                Me.Project.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText1, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)


                Me.Project.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText1, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)

                ' Values already in tasks that are not stored work types go in first, with the value
                ' doubling as its own description, so they stay valid picks; the stored work types follow.
                For Each wt In existingWorktypes
                    ' Example: tasks hold "Build" and "Rework" and the stored types contain only
                    ' "Build". Only "Rework" is added here, with "Rework" as its description, and
                    ' "Build" arrives with its stored description in the next loop.
                    If Not wtypes.Exists(Function(w) w.WorkTypeName = wt) Then
                        Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, wt, wt)
                    End If
                Next

                For Each wt In wtypes
                    Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText1, wt.WorkTypeName, wt.WorkTypeDescription)
                Next

            End If


        Catch ex As Exception
            ' A failure here is reported and Err is cleared. Because the skill set block has its
            ' own Try, it still runs.
            MessageBox.Show("An error occurred while creating the worktype list: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try


        Try
            ' Skillset
            Dim renamed As Boolean = False

            ' Same renamed test as for work types, applied to Text3.
            Dim _Name As String = Me.Project.Application.CustomFieldGetName(PjCustomField.pjCustomTaskText3)
            If _Name <> Me.Project.Application.FieldConstantToFieldName(PjField.pjTaskText3) Then
                renamed = True
            End If

            ' Same steps as the work type block, but for Text3, with default "General" and
            ' SkillName and SkillDescription as entries.
            If Not renamed Then


                ' Skillset
                Me.Project.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText3, True, "General", , , , PjListOrder.pjListOrderAscending)


                Me.Project.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText3, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)


                Me.Project.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText3, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)
                For Each ss In skillsets
                    Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText3, ss.SkillName, ss.SkillDescription)
                Next ss
            Else

                ' Gathers the distinct non-empty Text3 values already entered on tasks.
                Dim existingSkillSets As New HashSet(Of String)
                'Existing custom skillsets
                For Each task As Microsoft.Office.Interop.MSProject.Task In Project.Tasks
                    If task IsNot Nothing AndAlso Not String.IsNullOrEmpty(task.Text3) Then
                        existingSkillSets.Add(task.Text3)
                    End If
                Next


                ' Skillset
                Me.Project.Application.CustomFieldValueList(PjCustomField.pjCustomTaskText3, True, "General", , , , PjListOrder.pjListOrderAscending)


                Me.Project.Application.CustomOutlineCodeEditEx(PjCustomField.pjCustomTaskText3, , CType(-1, PjCustomOutlineCodeSequence), , , False, , , False, , , False, , 1)


                Me.Project.Application.CustomFieldPropertiesEx(PjCustomField.pjCustomTaskText3, PjCustomFieldAttribute.pjFieldAttributeValueList, PjSummaryCalc.pjCalcNone, False, , False)

                For Each ss In existingSkillSets
                    ' A task value that matches a stored skill name is skipped here, because the
                    ' loop below adds it with its stored description.
                    If Not skillsets.Exists(Function(s) s.SkillName = ss) Then
                        Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText3, ss, ss)
                    End If
                Next

                For Each ss In skillsets
                    Me.Project.Application.CustomFieldValueListAdd(PjCustomField.pjCustomTaskText3, ss.SkillName, ss.SkillDescription)
                Next


            End If

        Catch ex As Exception
            ' Reports the failure without rethrowing, so RenameCustomFieldsCore still returns
            ' normally.
            MessageBox.Show("An error occurred while creating the skill set list: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Err.Clear()
        End Try


    End Sub
    ''' <summary>
    ''' Plain data holder pairing a resource name with a skill set string and a numeric rating.
    ''' </summary>
    Private Class GlobalResourceProfile
        Public Property ResourceName As String
        Public Property SkillSets As String
        Public Property PerformanceRating As Integer
    End Class
    Private Function IsFieldInCurrentTable(fieldName As String) As Boolean
        Return _customFieldService.IsFieldInCurrentTable(fieldName)
    End Function
    ''' <summary>
    ''' Probes by selecting the column: SelectTaskColumn raises an error when the field is not in
    ''' the current table, and that error becomes False. On success the selection moves to that
    ''' column.
    ''' </summary>
    Friend Function IsFieldInCurrentTableCore(fieldName As String) As Boolean
        Dim originalTable As String = Me.App.ActiveProject.CurrentTable
        Try
            Me.App.SelectTaskColumn(fieldName)
        Catch
            Return False
        End Try
        Return True
    End Function
    Private Sub RenameCustomField(customFieldName As String, pjfieldID As PjField)
        _customFieldService.RenameCustomField(customFieldName, pjfieldID)
    End Sub
    ''' <summary>
    ''' The PjField constant is cast to PjCustomField for the rename. Errors are swallowed, and a
    ''' message appears only in debug mode.
    ''' </summary>
    Friend Sub RenameCustomFieldCore(customFieldName As String, pjfieldID As PjField)
        Try
            If IsCustomFieldNameInUse(customFieldName, pjfieldID) Then
                If Globals.ThisAddIn.Gdebug Then
                    MessageBox.Show($"The custom field name '{customFieldName}' is already in use.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Else
                Me.Project.Application.CustomFieldRename(CType(pjfieldID, PjCustomField), customFieldName)
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug Then
                MessageBox.Show($"Error renaming custom field '{customFieldName}': {ex.Message}", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    Private Function IsCustomFieldNameInUse(customFieldName As String, pjfieldID As PjField) As Boolean
        Return _customFieldService.IsCustomFieldNameInUse(customFieldName, pjfieldID)
    End Function
    ''' <summary>
    ''' Example for Text2 with wanted name "PartNumber": a current name of "PartNumber" or the
    ''' default "Text2" gives False, so the rename goes ahead. A current name of "Vendor" gives
    ''' True, so it is skipped.
    ''' </summary>
    Friend Function IsCustomFieldNameInUseCore(customFieldName As String, pjfieldID As PjField) As Boolean
        Dim renamedFieldName = Me.Project.Application.CustomFieldGetName(CType(pjfieldID, PjCustomField))
        Dim fieldName = Me.Project.Application.FieldConstantToFieldName(pjfieldID)

        ' Check if the custom field is correctly renamed
        If renamedFieldName = customFieldName Then
            Return False
        End If

        ' Check if the field is renamed with a different name
        If renamedFieldName <> fieldName AndAlso renamedFieldName <> customFieldName Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Works only on this in-memory sample of three tasks and one resource with capacity 3. Nothing
    ''' from the active project is read or written.
    ''' </summary>
    Public Sub OptimizeProjectSchedule()
        ' Create a sample list of tasks
        Dim tasks As New List(Of ACSTask) From {
            New ACSTask() With {.Name = "Task1", .Duration = 3, .Demand = 2, .Lag = 0},
            New ACSTask() With {.Name = "Task2", .Duration = 2, .Demand = 1, .Lag = 1},
            New ACSTask() With {.Name = "Task3", .Duration = 4, .Demand = 3, .Lag = 2}
        }

        ' Create a sample list of resources
        Dim resources As New List(Of ACSResource) From {
            New ACSResource() With {.RID = "Resource1", .Capacity = 3}
        }

        Dim cpm As New ACS(tasks, resources)


        cpm.OptimizeSchedule()


    End Sub

    ''' <summary>
    ''' InitializeProject runs first so that Me.Project is set before the status date is changed.
    ''' </summary>
    Public Sub LevelProject()
        InitializeProject()
        Me.Project.StatusDate = Today

        ' Leveling is manual and uses standard order on a week-by-week basis. The range runs from
        ' the status date just set to today up to the project finish.
        Me.Project.Application.LevelingOptionsEx(False, False, True, PjLevelOrder.pjLevelStandard, False,
            Me.Project.StatusDate, Me.Project.Finish, PjLevelPeriodBasis.pjWeekByWeek, False, False, True, False)


        ' Passing True levels all resources rather than only the selected ones.
        Me.Project.Application.LevelNow(True)


    End Sub
    ''' <summary>
    ''' Returns the resource named exactly "Material_Procurement" if one exists. Otherwise it adds a
    ''' material resource with standard rate 1, so repeated calls never create duplicates.
    ''' </summary>
    Private Function EnsureMaterialProcurementResource(proj As Microsoft.Office.Interop.MSProject.Project) As Microsoft.Office.Interop.MSProject.Resource
        For Each res As Microsoft.Office.Interop.MSProject.Resource In proj.Resources
            If res.Name = "Material_Procurement" Then
                Return res
            End If
        Next
        Dim newRes = proj.Resources.Add("Material_Procurement")
        newRes.StandardRate = 1
        newRes.Type = PjResourceTypes.pjResourceTypeMaterial
        Return newRes
    End Function


End Class
Partial Public NotInheritable Class ProjectAppContext
    Partial Public Class TemplateService
        ''' <summary>
        ''' Back-reference to the owning context; every template action runs there.
        ''' </summary>
        Private ReadOnly _context As ProjectAppContext

        Public Sub New(context As ProjectAppContext)
            _context = context
        End Sub

        ''' <summary>
        ''' Each public method only forwards to the matching Core method on the context.
        ''' </summary>
        Public Sub CreateTemplate()
            _context.CreateTemplateCore()
        End Sub

        Public Sub EditTemplate()
            _context.EditTemplateCore()
        End Sub

        Public Sub SaveTemplate()
            _context.SaveTemplateCore()
        End Sub
    End Class
End Class
