''' <summary>
''' Shared state and the add-item flow. The dialogs hand their choice on through MYID, MY_QTY,
''' MY_COMP_NAME, MY_MODEL_ID and OptionType. Each added item is a deliverable (CLIN): a top-level
''' summary task carrying ComponentID (Number1) or CSComponentID (Number3), with its tasks below it.
''' </summary>
Public Module Add_dev_item
    ''' <summary>
    ''' The chosen component or template ID. -1 means a dialog was cancelled, 0 means nothing chosen.
    ''' </summary>
    Public MYID As Integer
    ''' <summary>
    ''' The CLIN position at which the next deliverable is built. My.Settings.LastCLIN holds the
    ''' last one built.
    ''' </summary>
    Public MYINDEX As Integer
    Public MY_QTY As Integer
    Public MY_COMP_NAME As String = String.Empty
    ''' <summary>
    ''' ModelID of the last custom solution item added; its options are offered in the option tab.
    ''' </summary>
    Public MY_MODEL_ID As String = String.Empty
    ''' <summary>
    ''' True when ItemAddForm shows only the option tab (a Custom Solution Option is being added).
    ''' </summary>
    Public NoTopLevel As Boolean
    ''' <summary>
    ''' Set by the ItemType dialog: 1 third party (catalog) component, 2 custom solution component,
    ''' 3 custom solution option.
    ''' </summary>
    Public OptionType As Integer
    ''' <summary>
    ''' The Data Source and Extended Properties part of the ACE connection string to the component list
    ''' workbook that GetID reads.
    ''' </summary>
    Public myDataSource As String = String.Empty

    ''' <summary>
    ''' Task hour columns of the component catalog. Material_Costs is left out: it is a cost and goes
    ''' onto the Procurement task as Material_Procurement units.
    ''' </summary>
    Private ReadOnly CatalogTaskNames() As String = {
        "Architecture_Design",
        "Software_Implementation",
        "Code_Review",
        "Documentation",
        "HW_Design",
        "Procurement",
        "Build",
        "Testing",
        "Engineering_Release",
        "Integration"
    }

    Public Property msProjectApp As Microsoft.Office.Interop.MSProject.Application
        Get
            Return ProjectAppContext.Instance.App
        End Get
        Set(value As Microsoft.Office.Interop.MSProject.Application)
            ProjectAppContext.Instance.App = value
        End Set
    End Property

    Public Property MyProject As Microsoft.Office.Interop.MSProject.Project
        Get
            Return ProjectAppContext.Instance.Project
        End Get
        Set(value As Microsoft.Office.Interop.MSProject.Project)
            ProjectAppContext.Instance.Project = value
        End Set
    End Property

    Public Sub Sleep(milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to DebugLog.txt in the working folder. A failed write is ignored,
    ''' so logging from an error handler never raises a second error.
    ''' </summary>
    Public Sub AppendLog(message As String)
        Try
            Dim logPath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "DebugLog.txt")
            IO.File.AppendAllText(logPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the item type (unless "Don't ask me again" was ticked), then for a catalog component
    ''' or a custom solution item/option, and builds the chosen deliverable at the next CLIN. With
    ''' "Don't ask me again" the item dialog comes back for the next item until it is cancelled.
    ''' </summary>
    Public Sub Add_item()
        Dim ctx = ProjectAppContext.Instance
        ctx.InitializeProject()
        ctx.RenameCustomFields()
        MoveClin()

        Do
            If Not Globals.ThisAddIn.DontAsk Then
                ThisAddIn.MyForms.ItemTypeI.ShowDialog()
                If MYID = -1 Then Exit Do
            End If

            Dim created As Boolean
            If OptionType = 1 Then
                ' AddItem's Cancel leaves MYID at 0 and only closes the form, so MYID tells a cancel
                ' from a choice even where a re-shown form keeps its earlier DialogResult.
                If ThisAddIn.MyForms.AddItemI.ShowDialog() <> DialogResult.OK OrElse MYID <= 0 Then Exit Do
                created = Create_item()
            Else
                NoTopLevel = (OptionType = 3)
                If ThisAddIn.MyForms.ItemAddFormI.ShowDialog() <> DialogResult.OK Then Exit Do
                created = GetCSTasks(MYID)
            End If

            If created Then
                My.Settings.LastCLIN = MYINDEX
                MYINDEX += 1
            Else
                MessageBox.Show(MY_COMP_NAME & " (ID " & MYID & ") was not found in the catalog.", "Add Deliverable")
            End If
        Loop While Globals.ThisAddIn.DontAsk

        MoveClin()
    End Sub

    ''' <summary>
    ''' Adds a requirement task at the end of the project: Text1 "Requirement" marks it for the
    ''' requirement listing, which also reads its name, priority, links and finish. False when no
    ''' requirement was entered.
    ''' </summary>
    Public Function AddReq() As Boolean
        ProjectAppContext.Instance.InitializeProject()
        Dim requirement As String = InputBox("Please enter the requirement", "Add Requirement")
        If String.IsNullOrWhiteSpace(requirement) Then Return False

        Dim reqTask As Microsoft.Office.Interop.MSProject.Task = MyProject.Tasks.Add(requirement.Trim())
        reqTask.Manual = False
        reqTask.OutlineLevel = 1
        reqTask.Text1 = "Requirement"
        Return True
    End Function

    ''' <summary>
    ''' Builds catalog component MYID as a deliverable named MY_COMP_NAME at CLIN MYINDEX: a summary
    ''' task with part number, description and quantity, and one task for each catalog task with
    ''' hours. Returns False when the component is not in the catalog.
    ''' </summary>
    Public Function Create_item() As Boolean
        Dim catalog As New ComponentCatalogService()
        Dim partNumber As String = String.Empty
        If Not catalog.TryGetComponentField(MYID, "Part_Number", partNumber) Then Return False
        Dim description As String = String.Empty
        catalog.TryGetComponentField(MYID, "Description", description)

        Dim proj As Microsoft.Office.Interop.MSProject.Project = MyProject
        Dim position As Integer = GetClinPosition(proj, MYINDEX)
        Dim summary As Microsoft.Office.Interop.MSProject.Task = AddDeliverableTask(proj, position, MY_COMP_NAME, 1)
        summary.Text2 = partNumber
        summary.Notes = description
        summary.Number1 = MYID
        summary.Number2 = MY_QTY

        Dim materialCost As Integer
        catalog.TryGetTaskValue(MYID, "Material_Costs", materialCost)

        For Each taskName As String In CatalogTaskNames
            Dim hours As Integer
            catalog.TryGetTaskValue(MYID, taskName, hours)
            Dim isProcurement As Boolean = (taskName = "Procurement")
            If hours <= 0 AndAlso Not (isProcurement AndAlso materialCost > 0) Then Continue For

            position += 1
            Dim displayName As String = taskName.Replace("_", " ")
            Dim itemTask As Microsoft.Office.Interop.MSProject.Task = AddDeliverableTask(proj, position, displayName, 2)
            itemTask.Text1 = displayName
            itemTask.Number1 = MYID
            itemTask.Number2 = MY_QTY
            ' Project keeps work in minutes; the catalog gives hours.
            If hours > 0 Then itemTask.Work = hours * 60
            If isProcurement AndAlso materialCost > 0 Then
                itemTask.ResourceNames = "Material_Procurement[" & materialCost & "]"
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds custom solution componentId as a deliverable at CLIN MYINDEX: a summary task named
    ''' MY_COMP_NAME (or the solution's name) and the solution's tasks below it, keeping their outline,
    ''' work, duration, resources and links. Returns False when the solution is not found.
    ''' </summary>
    Public Function GetCSTasks(componentId As Integer) As Boolean
        Dim solutions As List(Of CustomSolution) = New CustomSolutionsManager().LoadCustomSolutions(componentId, False, False, "")
        If solutions Is Nothing OrElse solutions.Count = 0 Then Return False
        Dim solution As CustomSolution = solutions(0)

        Dim proj As Microsoft.Office.Interop.MSProject.Project = MyProject
        Dim position As Integer = GetClinPosition(proj, MYINDEX)
        Dim itemName As String = If(String.IsNullOrWhiteSpace(MY_COMP_NAME), solution.ComponentName, MY_COMP_NAME)
        Dim summary As Microsoft.Office.Interop.MSProject.Task = AddDeliverableTask(proj, position, itemName, 1)
        summary.Text2 = solution.PartNumber
        summary.Notes = solution.ComponentDescription
        summary.Number3 = componentId
        summary.Number2 = MY_QTY

        If solution.CSTasks Is Nothing Then Return True

        ' Template tasks are numbered 1, 2, 3 in list order, so template task N lands at the
        ' summary's ID + N and its links move by the summary's ID.
        Dim offset As Integer = summary.ID
        Dim added As New List(Of Microsoft.Office.Interop.MSProject.Task)
        For Each csTask As CustomTask In solution.CSTasks
            position += 1
            Dim itemTask As Microsoft.Office.Interop.MSProject.Task = AddDeliverableTask(proj, position, csTask.TaskName, Math.Max(1, csTask.OutlineLevel) + 1)
            If csTask.TaskDescription IsNot Nothing Then itemTask.Notes = csTask.TaskDescription
            If csTask.WorkType IsNot Nothing Then itemTask.Text1 = csTask.WorkType
            If csTask.SkillSet IsNot Nothing Then itemTask.Text3 = csTask.SkillSet
            itemTask.Number3 = componentId
            itemTask.Number2 = MY_QTY
            If Not String.IsNullOrWhiteSpace(csTask.TaskResource) Then itemTask.ResourceNames = csTask.TaskResource
            If csTask.TaskDuration <> 0 Then itemTask.Duration = csTask.TaskDuration
            If csTask.TaskWork > 0 Then itemTask.Work = csTask.TaskWork
            added.Add(itemTask)
        Next

        ' Links are set once every task exists, as a predecessor may come later in the list.
        For i As Integer = 0 To added.Count - 1
            Dim links As String = OffsetTaskLinks(solution.CSTasks(i).TaskPredessors, offset)
            If links <> "" Then added(i).Predecessors = links
        Next

        Return True
    End Function

    ''' <summary>
    ''' Brings the CLIN counter in step with the active project: LastCLIN becomes the number of
    ''' deliverables, MYINDEX the next CLIN, and the view moves to the last deliverable.
    ''' </summary>
    Public Sub MoveClin()
        Dim proj As Microsoft.Office.Interop.MSProject.Project = MyProject
        Dim deliverables As List(Of Microsoft.Office.Interop.MSProject.Task) = GetDeliverables(proj)
        My.Settings.LastCLIN = deliverables.Count
        MYINDEX = deliverables.Count + 1
        If deliverables.Count > 0 Then proj.Application.EditGoTo(deliverables(deliverables.Count - 1).ID)
    End Sub

    ''' <summary>
    ''' Returns "" when the component or the field is not in the catalog.
    ''' </summary>
    Public Function GetCompString(componentId As Integer, fieldName As String) As String
        Dim catalog As New ComponentCatalogService()
        Dim value As String = String.Empty
        catalog.TryGetComponentField(componentId, fieldName, value)
        Return value
    End Function

    ''' <summary>
    ''' The catalog's Component_Type, e.g. "HW" or "SW"; "" when unknown.
    ''' </summary>
    Public Function GetTaskType(componentId As Integer) As String
        Return GetCompString(componentId, "Component_Type")
    End Function

    Public Function GetCompDesc(componentId As Integer) As String
        Return GetCompString(componentId, "Description")
    End Function

    Private Function AddDeliverableTask(proj As Microsoft.Office.Interop.MSProject.Project, position As Integer, name As String, outlineLevel As Integer) As Microsoft.Office.Interop.MSProject.Task
        Dim newTask As Microsoft.Office.Interop.MSProject.Task = proj.Tasks.Add(name, position)
        newTask.Manual = False
        newTask.OutlineLevel = outlineLevel
        Return newTask
    End Function

    Private Function GetDeliverables(proj As Microsoft.Office.Interop.MSProject.Project) As List(Of Microsoft.Office.Interop.MSProject.Task)
        Dim deliverables As New List(Of Microsoft.Office.Interop.MSProject.Task)
        For Each projTask As Microsoft.Office.Interop.MSProject.Task In proj.Tasks
            If projTask Is Nothing Then Continue For
            If projTask.OutlineLevel = 1 AndAlso (projTask.Number1 <> 0 OrElse projTask.Number3 <> 0) Then
                deliverables.Add(projTask)
            End If
        Next
        Return deliverables
    End Function

    ''' <summary>
    ''' The task ID at which CLIN clin is built: the row of the deliverable now holding that CLIN, so
    ''' the new one goes in before it; otherwise the row after the last deliverable's tasks, or the end
    ''' of the project when it has no deliverables.
    ''' </summary>
    Private Function GetClinPosition(proj As Microsoft.Office.Interop.MSProject.Project, clin As Integer) As Integer
        Dim deliverables As List(Of Microsoft.Office.Interop.MSProject.Task) = GetDeliverables(proj)
        If clin >= 1 AndAlso clin <= deliverables.Count Then Return deliverables(clin - 1).ID
        If deliverables.Count > 0 Then
            Dim lastId As Integer = deliverables(deliverables.Count - 1).ID
            For Each projTask As Microsoft.Office.Interop.MSProject.Task In proj.Tasks
                If projTask IsNot Nothing AndAlso projTask.ID > lastId AndAlso projTask.OutlineLevel = 1 Then Return projTask.ID
            Next
        End If
        Return proj.Tasks.Count + 1
    End Function

    ''' <summary>
    ''' Adds offset to each task number in a link list, e.g. "2,3FS+1d" with 10 gives "12,13FS+1d".
    ''' </summary>
    Private Function OffsetTaskLinks(links As String, offset As Integer) As String
        If String.IsNullOrWhiteSpace(links) Then Return String.Empty
        Dim parts As String() = links.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i).Trim()
            Dim digits As Integer = 0
            While digits < part.Length AndAlso Char.IsDigit(part(digits))
                digits += 1
            End While
            If digits > 0 Then parts(i) = (CInt(part.Substring(0, digits)) + offset).ToString() & part.Substring(digits)
        Next
        Return String.Join(",", parts)
    End Function
End Module
