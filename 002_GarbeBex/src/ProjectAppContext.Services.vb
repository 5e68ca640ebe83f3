' Supports saving a Microsoft Project template. It turns work type definitions into recommended
' skill sets and fills blank task skill sets from them. It checks that every task has a work type
' and a skill set, and appends unknown names to WorkTypes.xml or Skills.xml in the add-in working
' folder after asking for a description. It also passes custom-field operations to the owning
' context and builds a dialog for choosing tasks to transfer. Task values come from the enterprise
' WorkType and SkillSet fields when the context reports enterprise fields, and otherwise from
' Text1 (work type) and Text3 (skill set).
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject

Partial Public NotInheritable Class ProjectAppContext

    Partial Public Class TemplateService

        ''' <summary>
        ''' Builds a dictionary mapping WorkTypeName to recommended skill sets
        ''' from the work type definitions.
        ''' </summary>
        Public Function BuildRecommendedSkillSetMap() As Dictionary(Of String, List(Of String))
            ' Keys ignore case, so a task whose work type is "design" finds the definition named
            ' "Design" in ApplyRecommendedSkillSetsForEmptyTasks.
            Dim map As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

            ' The map is rebuilt from CustomSolutionsManager.GetWorkTypes on every call; nothing
            ' is cached between calls.
            Dim mgr As New CustomSolutionsManager()
            Dim workTypes As List(Of WorkType) = mgr.GetWorkTypes()

            For Each wt As WorkType In workTypes
                ' A work type with blank recommendation text gets no key, so a lookup for it
                ' misses instead of returning an empty list.
                If String.IsNullOrWhiteSpace(wt.WorkTypeRecommendedSkillSets) Then Continue For

                Dim parts = wt.WorkTypeRecommendedSkillSets.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Example: "Dev, ,QA;dev" splits into "Dev", " ", "QA" and "dev"; trimming and the
                ' blank filter leave Dev, QA, dev; Distinct ignoring case keeps [Dev, QA] in
                ' first-seen order.
                Dim skillSets = parts.Select(Function(s) s.Trim()).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()

                ' Text made only of separators, such as ";,", leaves an empty list and adds no
                ' key, so every stored list has at least one entry.
                If skillSets.Count > 0 Then
                    ' Assigning through the indexer means a later definition whose name differs
                    ' only by case replaces the earlier list instead of throwing.
                    map(wt.WorkTypeName) = skillSets
                End If
            Next

            Return map
        End Function

        ''' <summary>
        ''' Applies recommended skill sets to tasks that have a work type assigned
        ''' but no skill set. Uses the first recommended skill set for each work type.
        ''' Returns the number of tasks updated.
        ''' </summary>
        Public Function ApplyRecommendedSkillSetsForEmptyTasks(myTemplateProject As Project) As Integer
            ' When enterprise fields are absent, both field constants stay 0 and the loop reads
            ' and writes Text1 and Text3 instead.
            Dim hasEnterprise As Boolean = _context.HasEnterpriseFields()
            Dim workTypeField As PjField = 0
            Dim skillSetField As PjField = 0

            If hasEnterprise Then
                workTypeField = myTemplateProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
                ' A failed SkillSet lookup is swallowed and leaves skillSetField at 0, which below
                ' means "use Text3" for both reading and writing the skill set.
                Try
                    skillSetField = myTemplateProject.Application.FieldNameToFieldConstant("SkillSet", PjFieldType.pjTask)
                Catch
                End Try
            End If

            ' The map is built once, before the loop, so every task is checked against the same
            ' definitions.
            Dim recommendedMap As Dictionary(Of String, List(Of String)) = BuildRecommendedSkillSetMap()
            Dim updatedCount As Integer = 0

            For Each tsk As Task In myTemplateProject.Tasks
                If tsk Is Nothing Then Continue For
                Dim taskWorkType As String = String.Empty
                Dim taskSkillSet As String = String.Empty
                If hasEnterprise Then
                    taskWorkType = tsk.GetField(workTypeField).ToString()
                    If skillSetField <> 0 Then
                        taskSkillSet = tsk.GetField(skillSetField).ToString()
                    Else
                        taskSkillSet = If(tsk.Text3, String.Empty)
                    End If
                Else
                    taskWorkType = If(tsk.Text1, String.Empty)
                    taskSkillSet = If(tsk.Text3, String.Empty)
                End If

                ' Only tasks that have a work type and a blank skill set are candidates; a skill
                ' set that is already filled is never overwritten.
                If String.IsNullOrWhiteSpace(taskWorkType) OrElse Not String.IsNullOrWhiteSpace(taskSkillSet) Then Continue For
                If Not recommendedMap.ContainsKey(taskWorkType) Then Continue For

                Dim recommendations = recommendedMap(taskWorkType)
                ' Example: work type "Design" with recommendations "UX; Research" maps to [UX,
                ' Research], so "UX" is written to the task.
                Dim firstRecommendation = recommendations.FirstOrDefault()
                If String.IsNullOrWhiteSpace(firstRecommendation) Then Continue For

                ' The value is written to the same place it was read from: the enterprise SkillSet
                ' field when it resolved, otherwise Text3.
                If hasEnterprise AndAlso skillSetField <> 0 Then
                    tsk.SetField(skillSetField, firstRecommendation)
                Else
                    tsk.Text3 = firstRecommendation
                End If
                ' The count includes only tasks that were actually written; skipped tasks do not
                ' add to it.
                updatedCount += 1
            Next

            Return updatedCount
        End Function


        ''' <summary>
        ''' Loads WorkTypes.xml, then walks every task of the active project and prompts for a
        ''' description for each unknown work type, saving it to the file at once. Returns False if
        ''' the file is missing or a task has no work type, and True once every task passes.
        ''' </summary>
        Public Function CheckAndAddWorkTypes() As Boolean
            Dim myProject As Project = _context.App.ActiveProject ' Get a reference to the active project
            Dim workTypesFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")
            Dim workTypes As New List(Of WorkType)

            ' Elements are looked up by name in this namespace, so elements stored under any other
            ' namespace are not found.
            Dim xmlNamespace As String = "http://www.example.com/WorkTypes.xsd"
            Dim workTypesDoc As XDocument = Nothing
            If File.Exists(workTypesFilePath) Then
                workTypesDoc = XDocument.Load(workTypesFilePath)
                ' Each WorkType element needs WorkTypeID, WorkTypeName, WorkTypeTaskPrefix and
                ' WorkTypeDescription children; WorkTypeRecommendedSkillSets is optional and is
                ' read as an empty string when it is absent.
                For Each element As XElement In workTypesDoc.Descendants(XName.Get("WorkType", xmlNamespace))
                    ' Integer.Parse throws on an ID that is not a number, and the exception leaves
                    ' this method.
                    Dim workTypeID As Integer = Integer.Parse(element.Element(XName.Get("WorkTypeID", xmlNamespace)).Value)
                    Dim workTypeName As String = element.Element(XName.Get("WorkTypeName", xmlNamespace)).Value
                    Dim workTypeTaskPrefix As String = element.Element(XName.Get("WorkTypeTaskPrefix", xmlNamespace)).Value
                    Dim workTypeDescription As String = element.Element(XName.Get("WorkTypeDescription", xmlNamespace)).Value
                    Dim recommendedElement As XElement = element.Element(XName.Get("WorkTypeRecommendedSkillSets", xmlNamespace))
                    Dim loadedWorkType As New WorkType With {
                        .WorkTypeID = workTypeID,
                        .WorkTypeName = workTypeName,
                        .WorkTypeTaskPrefix = workTypeTaskPrefix,
                        .WorkTypeDescription = workTypeDescription,
                        .WorkTypeRecommendedSkillSets = If(recommendedElement IsNot Nothing, recommendedElement.Value, String.Empty)
                    }
                    workTypes.Add(loadedWorkType)
                Next
            End If

            ' The document is still Nothing only when the file did not exist at load time.
            If workTypesDoc Is Nothing Then
                MessageBox.Show("WorkTypes.xml file not found")
                CheckAndAddWorkTypes = False
            Else
                Dim hasEnterprise As Boolean = _context.HasEnterpriseFields()
                Dim workTypeField As PjField = 0
                If hasEnterprise Then workTypeField = myProject.Application.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)

                For Each tsk As Task In myProject.Tasks
                    If tsk Is Nothing Then Continue For
                    ' Text1 is read first and is replaced by the enterprise WorkType value when
                    ' enterprise fields exist.
                    Dim taskWorkType As String = If(tsk.Text1, String.Empty)
                    If hasEnterprise Then taskWorkType = tsk.GetField(workTypeField).ToString()

                    ' The first task with an empty work type stops the check and returns False. Work
                    ' types added before that point stay saved.
                    If taskWorkType = "" Then
                        MessageBox.Show("All tasks must have a work type assigned before saving the template")
                        Return False
                    End If

                    ' The VB = operator is used here, so case sensitivity follows the project's
                    ' Option Compare setting, unlike the case-insensitive map above.
                    Dim existingWorkType As WorkType = workTypes.FirstOrDefault(Function(wt) wt.WorkTypeName = taskWorkType)
                    If existingWorkType Is Nothing Then
                        ' InputBox returns an empty string for Cancel as well as for blank input,
                        ' so the prompt repeats until some text is entered.
                        While True
                            Dim description As String = InputBox("Enter a description for the New work type " & taskWorkType, "New Work Type", "")
                            If description <> "" Then
                                ' Example: existing IDs 1, 2 and 5 give 6; an empty list starts at
                                ' 1.
                                Dim newID As Integer = If(workTypes.Count > 0, workTypes.Max(Function(wt) wt.WorkTypeID) + 1, 1)
                                Dim newWorkType As New WorkType With {
                                    .WorkTypeID = newID,
                                    .WorkTypeName = taskWorkType,
                                    .WorkTypeDescription = description,
                                    .WorkTypeTaskPrefix = taskWorkType.Substring(0, 1).ToUpper()
                                }
                                ' Adding to the in-memory list lets later tasks with the same name
                                ' match without another prompt, and makes the next Max include
                                ' this ID.
                                workTypes.Add(newWorkType)

                                ' New entries are saved with an empty recommended skill set, so
                                ' BuildRecommendedSkillSetMap adds no key for them until the text
                                ' is filled in.
                                Dim newElement As New XElement(XName.Get("WorkType", xmlNamespace),
                                    New XElement(XName.Get("WorkTypeID", xmlNamespace), newWorkType.WorkTypeID),
                                    New XElement(XName.Get("WorkTypeName", xmlNamespace), newWorkType.WorkTypeName),
                                    New XElement(XName.Get("WorkTypeTaskPrefix", xmlNamespace), newWorkType.WorkTypeTaskPrefix),
                                    New XElement(XName.Get("WorkTypeRecommendedSkillSets", xmlNamespace), String.Empty),
                                    New XElement(XName.Get("WorkTypeDescription", xmlNamespace), newWorkType.WorkTypeDescription))

                                ' The file is reloaded from disk instead of reusing the document
                                ' parsed at the start, so each save holds what the file contains
                                ' now plus this one element.
                                workTypesDoc = Nothing
                                If File.Exists(workTypesFilePath) Then
                                    workTypesDoc = XDocument.Load(workTypesFilePath)
                                    workTypesDoc.Root.Add(newElement)
                                Else
                                    ' If the file has disappeared since it was loaded, a new
                                    ' document with a WorkTypes root holding only this element is
                                    ' created.
                                    workTypesDoc = New XDocument(New XElement(XName.Get("WorkTypes", xmlNamespace), newElement))
                                End If
                                ' Each new work type is saved as soon as it is entered, not in one
                                ' batch at the end.
                                workTypesDoc.Save(workTypesFilePath)
                                Exit While
                            Else
                                MessageBox.Show("Description for the New work type Is required.")
                            End If
                        End While
                    End If
                Next

                ' Assigning to the function name sets the return value, which is True only when
                ' every task had a non-empty work type.
                CheckAndAddWorkTypes = True
            End If
        End Function

        ''' <summary>
        ''' Follows the same steps as CheckAndAddWorkTypes for Skills.xml and each task's skill set,
        ''' and returns False if the file is missing or a skill set is empty.
        ''' </summary>
        Public Function CheckAndAddSkillSets() As Boolean
            Dim myProject As Project = _context.App.ActiveProject ' Get a reference to the active project
            Dim skillsFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "Skills.xml")
            Dim skillSets As New List(Of SkillSet)

            Dim xmlNamespace As String = "http://www.example.com/Skills.xsd"
            Dim skillsDoc As XDocument = Nothing
            If File.Exists(skillsFilePath) Then
                skillsDoc = XDocument.Load(skillsFilePath)
                ' Each Skill element needs SkillID, SkillName and SkillDescription children; a
                ' non-numeric SkillID makes Integer.Parse throw.
                For Each element As XElement In skillsDoc.Descendants(XName.Get("Skill", xmlNamespace))
                    Dim skillID As Integer = Integer.Parse(element.Element(XName.Get("SkillID", xmlNamespace)).Value)
                    Dim skillName As String = element.Element(XName.Get("SkillName", xmlNamespace)).Value
                    Dim skillDescription As String = element.Element(XName.Get("SkillDescription", xmlNamespace)).Value
                    Dim loadedSkillSet As New SkillSet With {
                        .SkillID = skillID,
                        .SkillName = skillName,
                        .SkillDescription = skillDescription
                    }
                    skillSets.Add(loadedSkillSet)
                Next
            End If

            If skillsDoc Is Nothing Then
                MessageBox.Show("Skills.xml file not found")
                CheckAndAddSkillSets = False
            Else
                Dim hasEnterprise As Boolean = _context.HasEnterpriseFields()
                Dim skillSetField As PjField = 0
                If hasEnterprise Then
                    ' A failed lookup leaves skillSetField at 0, so the loop keeps the Text3 value
                    ' even when the project has enterprise fields.
                    Try
                        skillSetField = myProject.Application.FieldNameToFieldConstant("SkillSet", PjFieldType.pjTask)
                    Catch
                    End Try
                End If

                For Each tsk As Task In myProject.Tasks
                    If tsk Is Nothing Then Continue For
                    Dim taskSkillSet As String = If(tsk.Text3, String.Empty)
                    If hasEnterprise AndAlso skillSetField <> 0 Then taskSkillSet = tsk.GetField(skillSetField).ToString()

                    ' Only an exactly empty value stops the check; a value made of spaces is
                    ' treated as a skill set name.
                    If taskSkillSet = "" Then
                        MessageBox.Show("All tasks must have a skill set assigned before saving the template")
                        Return False
                    End If

                    ' Matching uses the VB = operator, so case sensitivity follows Option Compare,
                    ' as it does for work types.
                    Dim existingSkillSet As SkillSet = skillSets.FirstOrDefault(Function(s) s.SkillName = taskSkillSet)
                    If existingSkillSet Is Nothing Then
                        ' Cancel returns an empty string, so the prompt repeats until a
                        ' description is typed.
                        While True
                            Dim description As String = InputBox("Enter a description for the new skill set " & taskSkillSet, "New Skill Set", "")
                            If description <> "" Then
                                ' IDs continue from the current maximum, for example 3 and 7 give
                                ' 8.
                                Dim newID As Integer = If(skillSets.Count > 0, skillSets.Max(Function(s) s.SkillID) + 1, 1)
                                Dim newSkillSet As New SkillSet With {
                                    .SkillID = newID,
                                    .SkillName = taskSkillSet,
                                    .SkillDescription = description
                                }
                                skillSets.Add(newSkillSet)

                                Dim newElement As New XElement(XName.Get("Skill", xmlNamespace),
                                    New XElement(XName.Get("SkillID", xmlNamespace), newSkillSet.SkillID),
                                    New XElement(XName.Get("SkillName", xmlNamespace), newSkillSet.SkillName),
                                    New XElement(XName.Get("SkillDescription", xmlNamespace), newSkillSet.SkillDescription))

                                ' The file is reloaded before appending so that the saved file
                                ' keeps every earlier addition made in this loop.
                                skillsDoc = Nothing
                                If File.Exists(skillsFilePath) Then
                                    skillsDoc = XDocument.Load(skillsFilePath)
                                    skillsDoc.Root.Add(newElement)
                                Else
                                    skillsDoc = New XDocument(New XElement(XName.Get("Skills", xmlNamespace), newElement))
                                End If
                                skillsDoc.Save(skillsFilePath)
                                Exit While
                            Else
                                MessageBox.Show("Description for the new skill set is required.")
                            End If
                        End While
                    End If
                Next

                CheckAndAddSkillSets = True
            End If
        End Function

    End Class

    ''' <summary>
    ''' Each member passes its arguments unchanged to the matching Core method of the context given
    ''' to the constructor, and adds no logic of its own.
    ''' </summary>
    Public Class CustomFieldService
        Private ReadOnly _context As ProjectAppContext

        Public Sub New(context As ProjectAppContext)
            _context = context
        End Sub

        Public Sub RenameCustomFields()
            _context.RenameCustomFieldsCore()
        End Sub

        Public Function IsFieldInCurrentTable(fieldName As String) As Boolean
            Return _context.IsFieldInCurrentTableCore(fieldName)
        End Function

        Public Sub RenameCustomField(customFieldName As String, pjfieldID As PjField)
            _context.RenameCustomFieldCore(customFieldName, pjfieldID)
        End Sub

        Public Function IsCustomFieldNameInUse(customFieldName As String, pjfieldID As PjField) As Boolean
            Return _context.IsCustomFieldNameInUseCore(customFieldName, pjfieldID)
        End Function
    End Class

    Partial Private Class TransferTaskDialog
        Inherits Form

        Private ReadOnly _sourceCombo As ComboBox
        Private ReadOnly _targetCombo As ComboBox
        Private ReadOnly _taskList As CheckedListBox
        Private ReadOnly _selectAllButton As Button
        Private ReadOnly _clearSelectionButton As Button
        ''' <summary>
        ''' Holds each source project's task list, keyed by project name without regard to case; it
        ''' is filled once in the constructor, and changing the source selection only reads from it.
        ''' </summary>
        Private ReadOnly _sourceTasksByProject As Dictionary(Of String, List(Of TransferTaskItem))

        Public Property SelectedSourceProjectName As String
        Public Property SelectedTaskUniqueIds As List(Of Integer)

        ''' <summary>
        ''' Builds the task lists first, then the layout, then fills the combos, so the task lists
        ''' already exist when the first source selection fires OnSourceChanged.
        ''' </summary>
        Public Sub New(sourceProjects As List(Of Project), targetProject As Project)
            Me.Text = "Transfer Task"
            Me.Width = 640
            Me.Height = 480
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False

            _sourceTasksByProject = New Dictionary(Of String, List(Of TransferTaskItem))(StringComparer.OrdinalIgnoreCase)

            For Each sourceProject As Project In sourceProjects
                Dim items As New List(Of TransferTaskItem)()
                For Each tsk As Task In sourceProject.Tasks
                    ' Summary tasks and empty task rows are left out, so only non-summary tasks
                    ' can be chosen.
                    If tsk Is Nothing OrElse tsk.Summary Then Continue For
                    items.Add(New TransferTaskItem With {
                        .UniqueId = tsk.UniqueID,
                        .DisplayText = tsk.ID.ToString() & " - " & tsk.Name
                    })
                Next
                ' Sorting compares the text, so "10 - Build" comes before "2 - Plan". A second
                ' source project with the same name, ignoring case, replaces the earlier list.
                _sourceTasksByProject(sourceProject.Name) = items.OrderBy(Function(t) t.DisplayText).ToList()
            Next

            ' The grid has two columns and six rows; row 3 takes the remaining height for the task
            ' list, and the last row is fixed at 52 pixels for the buttons.
            Dim layout As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 6,
                .Padding = New Padding(12)
            }
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140.0F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))

            layout.Controls.Add(New Label With {.Text = "From Project", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
            _sourceCombo = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            layout.Controls.Add(_sourceCombo, 1, 0)

            layout.Controls.Add(New Label With {.Text = "To Project", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
            ' The target combo holds only the single target project and is disabled, so it shows
            ' the destination but cannot be changed.
            _targetCombo = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .Enabled = False}
            layout.Controls.Add(_targetCombo, 1, 1)

            layout.Controls.Add(New Label With {.Text = "Tasks", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 2)
            Dim hintLabel As New Label With {.Text = "Select one or more tasks to transfer", .AutoSize = True, .Anchor = AnchorStyles.Left}
            layout.Controls.Add(hintLabel, 1, 2)

            _taskList = New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
            layout.Controls.Add(_taskList, 1, 3)

            Dim selectionPanel As New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.LeftToRight,
                .Dock = DockStyle.Fill,
                .Padding = New Padding(0),
                .Margin = New Padding(0)
            }
            _selectAllButton = New Button With {.Text = "Select All", .Width = 90}
            AddHandler _selectAllButton.Click, AddressOf OnSelectAllClicked
            _clearSelectionButton = New Button With {.Text = "Clear", .Width = 90}
            AddHandler _clearSelectionButton.Click, AddressOf OnClearClicked
            selectionPanel.Controls.Add(_selectAllButton)
            selectionPanel.Controls.Add(_clearSelectionButton)
            layout.Controls.Add(selectionPanel, 1, 4)

            Dim buttonPanel As New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.RightToLeft,
                .Dock = DockStyle.Fill,
                .Padding = New Padding(0),
                .Margin = New Padding(0)
            }
            Dim transferButton As New Button With {.Text = "Transfer", .Width = 90}
            AddHandler transferButton.Click, AddressOf OnTransferClicked
            Dim cancelBtn As New Button With {.Text = "Cancel", .Width = 90}
            AddHandler cancelBtn.Click, AddressOf CancelDialog
            buttonPanel.Controls.Add(cancelBtn)
            buttonPanel.Controls.Add(transferButton)
            layout.Controls.Add(buttonPanel, 0, 5)
            layout.SetColumnSpan(buttonPanel, 2)

            Me.Controls.Add(layout)

            ' Names are added in sorted order, and OnSourceChanged looks up the selected name in
            ' the dictionary.
            For Each proj As Project In sourceProjects.OrderBy(Function(p) p.Name)
                _sourceCombo.Items.Add(proj.Name)
            Next

            _targetCombo.Items.Add(targetProject.Name)
            _targetCombo.SelectedIndex = 0

            ' The handler is attached after the items are added, so setting SelectedIndex to 0 on
            ' the next line fires it and fills the list for the first project. With no source
            ' projects, the list stays empty.
            AddHandler _sourceCombo.SelectedIndexChanged, AddressOf OnSourceChanged
            If _sourceCombo.Items.Count > 0 Then _sourceCombo.SelectedIndex = 0

            ' Enter activates Transfer and Esc activates Cancel.
            AcceptButton = transferButton
            CancelButton = cancelBtn
        End Sub

        Private Sub OnSourceChanged(sender As Object, e As EventArgs)
            ' The list is cleared first, so tasks and check marks from the previously selected
            ' project never remain.
            _taskList.Items.Clear()
            Dim projectName As String = TryCast(_sourceCombo.SelectedItem, String)
            If String.IsNullOrWhiteSpace(projectName) Then Return
            ' A name with no stored list leaves the task list empty instead of throwing.
            If Not _sourceTasksByProject.ContainsKey(projectName) Then Return

            For Each item As TransferTaskItem In _sourceTasksByProject(projectName)
                _taskList.Items.Add(item)
            Next
        End Sub

        Private Sub OnSelectAllClicked(sender As Object, e As EventArgs)
            ' On an empty list the loop runs zero times, so the button does nothing.
            For i As Integer = 0 To _taskList.Items.Count - 1
                _taskList.SetItemChecked(i, True)
            Next
        End Sub

        Private Sub OnClearClicked(sender As Object, e As EventArgs)
            For i As Integer = 0 To _taskList.Items.Count - 1
                _taskList.SetItemChecked(i, False)
            Next
        End Sub
    End Class

End Class
