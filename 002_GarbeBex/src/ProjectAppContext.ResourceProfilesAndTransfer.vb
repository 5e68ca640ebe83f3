' Keeps a skill set (Text2) and a 1–3 performance rating (Number1) on each work resource, syncs
' them with an XML profile file shared across projects, and copies tasks between open projects.
' LoadGlobalResourceProfiles reads the file into a case-insensitive dictionary keyed by trimmed
' name. The apply step only fills blanks from it, while the save step merges current resources
' over the loaded entries and rewrites the whole file. EnsureResourceProfile prompts for missing
' values, and CountSkillMismatchesForSwap checks a replacement resource's skills against tasks the
' current resource still has work on. TransferTask shows a dialog and copies each selected task,
' with its custom fields and assignments, into the active project.
Imports Microsoft.Office.Interop.MSProject

Partial Public NotInheritable Class ProjectAppContext

#Region "Global Resource Profiles"

    ''' <summary>
    ''' Only fills gaps: a non-blank Text2 or a valid rating already on the resource is never
    ''' overwritten by the profile. The lookup uses the trimmed name, and the dictionary ignores
    ''' case, so a resource named "Alpha " matches a stored "alpha".
    ''' </summary>
    Private Sub ApplyGlobalResourceProfilesToProjectResources()
        Dim profiles As Dictionary(Of String, GlobalResourceProfile) = LoadGlobalResourceProfiles()
        ' The dictionary is empty when the file is missing, cannot be created or holds no valid
        ' entries.
        If profiles.Count = 0 Then Return

        For Each resource In GetWorkResources()
            Dim resourceName As String = resource.Name.Trim()
            If Not profiles.ContainsKey(resourceName) Then Continue For

            Dim profile As GlobalResourceProfile = profiles(resourceName)
            If String.IsNullOrWhiteSpace(If(resource.Text2, String.Empty)) Then
                resource.Text2 = profile.SkillSets
            End If

            ' A stored rating outside 1–3, such as 0 or 5, counts as unset and is replaced by the
            ' profile's rating.
            If GetResourcePerformanceRating(resource) = 0 Then
                resource.Number1 = profile.PerformanceRating
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts from every loaded profile, so entries for resources absent from this project survive,
    ''' and then overwrites them with this project's resources. A resource is written only when it
    ''' has both a valid rating and non-blank skills, so a partially filled resource never blanks
    ''' its stored entry.
    ''' </summary>
    Private Sub SaveGlobalResourceProfilesFromProjectResources()
        Dim profilesByName As New Dictionary(Of String, GlobalResourceProfile)(StringComparer.OrdinalIgnoreCase)
        For Each entry In LoadGlobalResourceProfiles()
            profilesByName(entry.Key) = entry.Value
        Next

        For Each resource In GetWorkResources()
            Dim resourceName As String = If(resource.Name, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(resourceName) Then Continue For

            Dim performanceRating As Integer = GetResourcePerformanceRating(resource)
            If performanceRating = 0 Then Continue For
            Dim skillSets As String = If(resource.Text2, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(skillSets) Then Continue For

            ' The key is the trimmed name, so "Alpha" in the file and "ALPHA" in the project share
            ' one entry, and the stored name takes this project's casing.
            profilesByName(resourceName) = New GlobalResourceProfile() With {
                .ResourceName = resourceName,
                .SkillSets = skillSets,
                .PerformanceRating = performanceRating
            }
        Next

        ' Must match the namespace that LoadGlobalResourceProfiles looks for first, so saved files
        ' are read through the namespaced path.
        Dim ns As XNamespace = "http://www.example.com/ResourceProfiles.xsd"

        ' Profiles are sorted by name, ignoring case, so the file order stays stable between
        ' saves.
        Dim xml = New XDocument(
            New XElement(
                ns + "ResourceProfiles",
                profilesByName.Values.OrderBy(Function(p) p.ResourceName, StringComparer.OrdinalIgnoreCase).
                               Select(Function(p)
                                          Return New XElement(ns + "ResourceProfile",
                                                                  New XElement(ns + "ResourceName", p.ResourceName),
                                                                  New XElement(ns + "SkillSets", p.SkillSets),
                                                                  New XElement(ns + "PerformanceRating", p.PerformanceRating))
                                      End Function)))
        ' Replaces the whole file, which is why the merge above has to keep every loaded entry.
        xml.Save(GetResourceProfilesFilePath())
    End Sub

    ''' <summary>
    ''' Returns entries keyed by trimmed name, ignoring case. A later element with the same name
    ''' replaces an earlier one.
    ''' </summary>
    Private Function LoadGlobalResourceProfiles() As Dictionary(Of String, GlobalResourceProfile)
        Dim profiles As New Dictionary(Of String, GlobalResourceProfile)(StringComparer.OrdinalIgnoreCase)
        Dim profilesPath As String = GetResourceProfilesFilePath()
        ' When no file is at the path, tries the add-in's CopyResource for the profile file. Any
        ' failure there is swallowed, and the existence check below decides whether to continue.
        If Not IO.File.Exists(profilesPath) Then
            Try
                Globals.ThisAddIn.CopyResource("ResourceProfiles.xml")
            Catch
            End Try
        End If
        If Not IO.File.Exists(profilesPath) Then Return profiles

        Try
            Dim xml As XDocument = XDocument.Load(profilesPath)
            Dim ns As XNamespace = "http://www.example.com/ResourceProfiles.xsd"

            ' Namespaced elements are tried first. If there are none, unqualified names are used,
            ' so files written without the namespace still load. Each child element falls back the
            ' same way.
            Dim resourceProfileElements As IEnumerable(Of XElement) = xml.Descendants(ns + "ResourceProfile")

            If Not resourceProfileElements.Any() Then
                resourceProfileElements = xml.Descendants("ResourceProfile")
            End If

            For Each profileElement As XElement In resourceProfileElements
                Dim resourceName As String = profileElement.Element(ns + "ResourceName")?.Value
                If resourceName Is Nothing Then
                    resourceName = profileElement.Element("ResourceName")?.Value
                End If
                Dim skillSets As String = profileElement.Element(ns + "SkillSets")?.Value
                If skillSets Is Nothing Then
                    skillSets = profileElement.Element("SkillSets")?.Value
                End If
                Dim performanceRating As String = profileElement.Element(ns + "PerformanceRating")?.Value
                If performanceRating Is Nothing Then
                    performanceRating = profileElement.Element("PerformanceRating")?.Value
                End If
                ' Entries without a name are skipped.
                If String.IsNullOrWhiteSpace(resourceName) Then Continue For

                Dim ratingValue As Integer
                ' The rating must parse and lie in 1..3. "2" is accepted, but "0", "4", "abc" or a
                ' missing element drops the whole entry, skills included.
                If Not Integer.TryParse(performanceRating, ratingValue) OrElse ratingValue < 1 OrElse ratingValue > 3 Then
                    Continue For
                End If

                ' A missing SkillSets element is stored as an empty string.
                profiles(resourceName.Trim()) = New GlobalResourceProfile() With {
                    .ResourceName = resourceName.Trim(),
                    .SkillSets = If(skillSets, String.Empty).Trim(),
                    .PerformanceRating = ratingValue
                }
            Next
        Catch
            ' Load and parse errors reach the caller unchanged.
            Throw
        End Try

        Return profiles
    End Function

#End Region

#Region "Resource Metadata Fields"

    ''' <summary>
    ''' Gives Text2 and Number1 their display names. Errors are swallowed, and a failure in the
    ''' first rename also skips the second.
    ''' </summary>
    Private Sub EnsureResourceMetadataFields()
        Try
            RenameCustomField("ResourceSkillSets", PjField.pjResourceText2)
            RenameCustomField("PerformanceRating", PjField.pjResourceNumber1)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the resource ends with non-blank skills and a rating of 1–3,
    ''' prompting for whichever is missing. Text2 is written before the rating prompt, so a rejected
    ''' rating still leaves the entered skills on the resource while False is returned.
    ''' </summary>
    Private Function EnsureResourceProfile(res As Resource) As Boolean
        If res Is Nothing Then Return False

        Dim skillSets As String = If(res.Text2, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(skillSets) Then
            ' InputBox returns an empty string on Cancel, which is handled the same as a blank
            ' entry.
            skillSets = InputBox("Enter skill sets for resource '" & res.Name & "' (comma-separated):", "Resource Skill Sets", "")
            If String.IsNullOrWhiteSpace(skillSets) Then
                MessageBox.Show("Skill sets are required for resource '" & res.Name & "'.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            res.Text2 = skillSets.Trim()
        End If

        Dim performanceRating As Integer = GetResourcePerformanceRating(res)
        If performanceRating = 0 Then
            ' The prompt is prefilled with "2". Only 1, 2 or 3 is accepted.
            Dim ratingInput As String = InputBox("Enter performance rating for resource '" & res.Name & "' (1=Expert, 2=Senior, 3=Junior):", "Resource Performance", "2")
            Dim parsedRating As Integer
            If Not Integer.TryParse(ratingInput, parsedRating) OrElse parsedRating < 1 OrElse parsedRating > 3 Then
                MessageBox.Show("A valid rating (1, 2, or 3) is required for resource '" & res.Name & "'.", "Change Resource", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            res.Number1 = parsedRating
        End If

        Return True
    End Function

    ''' <summary>
    ''' CInt rounds Number1, so 2.6 becomes 3. Anything outside 1–3 returns 0, which callers treat
    ''' as "no rating".
    ''' </summary>
    Private Function GetResourcePerformanceRating(res As Resource) As Integer
        If res Is Nothing Then Return 0
        Dim rating As Integer = CInt(res.Number1)
        If rating < 1 OrElse rating > 3 Then Return 0
        Return rating
    End Function

    ''' <summary>
    ''' Counts tasks where oldResource still has remaining work and the task needs a skill that
    ''' newResource lacks. Returns 0 when either resource is Nothing or newResource has no skills,
    ''' so a resource without skills never reports mismatches.
    ''' </summary>
    Private Function CountSkillMismatchesForSwap(oldResource As Resource, newResource As Resource) As Integer
        If oldResource Is Nothing OrElse newResource Is Nothing Then Return 0

        Dim newSkills As HashSet(Of String) = ParseSkillSetList(newResource.Text2)
        If newSkills.Count = 0 Then Return 0

        ' Uses the enterprise "SkillSet" task field when it exists and resolves. Otherwise it
        ' falls back to Text3.
        Dim hasSkillSetField As Boolean = EnterpriseFieldsExist()
        Dim skillSetField As PjField = Nothing

        If hasSkillSetField Then
            Try
                skillSetField = CType(Project.Application, _MSProject).FieldNameToFieldConstant("SkillSet", PjFieldType.pjTask)
            Catch
                hasSkillSetField = False
            End Try
        End If

        Dim mismatches As Integer = 0

        For Each task As Task In Project.Tasks
            If task Is Nothing OrElse task.Assignments Is Nothing OrElse task.Assignments.Count = 0 Then Continue For

            Dim assignedToOldResource As Boolean = False
            For Each assignment As Assignment In task.Assignments
                If assignment Is Nothing Then Continue For

                ' Assignments are matched by resource ID, and only those with remaining work
                ' count, so finished assignments never cause a mismatch.
                If assignment.ResourceID = oldResource.ID AndAlso assignment.RemainingWork > 0 Then
                    assignedToOldResource = True
                    Exit For
                End If
            Next

            If Not assignedToOldResource Then Continue For

            Dim taskSkillSets As String = String.Empty
            If hasSkillSetField Then
                taskSkillSets = task.GetField(skillSetField).ToString()
            Else
                taskSkillSets = If(task.Text3, String.Empty)
            End If

            If String.IsNullOrWhiteSpace(taskSkillSets) Then Continue For

            Dim taskSkills As HashSet(Of String) = ParseSkillSetList(taskSkillSets)
            If taskSkills.Count = 0 Then Continue For

            ' Example: a task needing "SQL; .NET" against new skills "sql,Java" is missing .NET,
            ' so it counts as one mismatch. Case is ignored.
            Dim hasAllSkills As Boolean = taskSkills.All(Function(s As String) newSkills.Contains(s))
            If Not hasAllSkills Then mismatches += 1
        Next

        Return mismatches
    End Function

    ''' <summary>
    ''' Splits on commas and semicolons, trims each part and drops blanks. The set ignores case, so
    ''' "SQL, sql" gives one entry, and null or blank input gives an empty set.
    ''' </summary>
    Private Function ParseSkillSetList(raw As String) As HashSet(Of String)
        If String.IsNullOrWhiteSpace(raw) Then Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim entries As IEnumerable(Of String) = raw.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).
                                                    Select(Function(s As String) s.Trim()).
                                                    Where(Function(s As String) Not String.IsNullOrWhiteSpace(s))

        Return New HashSet(Of String)(entries, StringComparer.OrdinalIgnoreCase)
    End Function

#End Region


    ''' <summary>
    ''' The active project is always the target. The user picks one other open project and the tasks
    ''' to copy, and each task is copied independently.
    ''' </summary>
    Public Sub TransferTask()
        Try
            InitializeProject()

            Dim targetProject As Project = App.ActiveProject
            If targetProject Is Nothing Then
                MessageBox.Show("No active project is available.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim availableProjects As New List(Of Project)()
            For Each openProject As Project In App.Projects
                If openProject IsNot Nothing Then availableProjects.Add(openProject)
            Next

            If availableProjects.Count < 2 Then
                MessageBox.Show("Open at least two projects before transferring a task.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Sources are the open projects whose name differs from the active one, ignoring case.
            Dim sourceProjects As List(Of Project) = availableProjects.Where(Function(p) Not p.Name.Equals(targetProject.Name, StringComparison.OrdinalIgnoreCase)).ToList()
            If sourceProjects.Count = 0 Then
                MessageBox.Show("No source project is available. Open another project to transfer from.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Using dialog As New TransferTaskDialog(sourceProjects, targetProject)
                If dialog.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If

                ' The dialog returns only a name, which is resolved back to the project object
                ' from the same list shown to the user.
                Dim selectedSourceProject As Project = sourceProjects.FirstOrDefault(Function(p) p.Name.Equals(dialog.SelectedSourceProjectName, StringComparison.OrdinalIgnoreCase))
                If selectedSourceProject Is Nothing Then
                    MessageBox.Show("Unable to locate the selected source project.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                If dialog.SelectedTaskUniqueIds Is Nothing OrElse dialog.SelectedTaskUniqueIds.Count = 0 Then
                    MessageBox.Show("Select at least one task to transfer.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                Dim transferredCount As Integer = 0
                ' Unique IDs no longer found in the source are skipped, and only copies that
                ' return a task are counted.
                For Each uniqueId As Integer In dialog.SelectedTaskUniqueIds
                    Dim sourceTask As Task = GetTaskByUniqueId(selectedSourceProject, uniqueId)
                    If sourceTask Is Nothing Then Continue For

                    Dim transferredTask As Task = CopyTaskToProject(sourceTask, selectedSourceProject, targetProject)
                    If transferredTask IsNot Nothing Then
                        transferredCount += 1
                    End If
                Next

                If transferredCount = 0 Then
                    MessageBox.Show("No tasks were transferred.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' The target is activated only when at least one task was copied.
                    targetProject.Activate()
                    MessageBox.Show(transferredCount.ToString & " task(s) were transferred to '" & targetProject.Name & "'.", "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        Catch ex As Exception
            ' An exception stops the remaining copies, but tasks already added to the target stay
            ' there.
            MessageBox.Show("An error occurred transferring the task: " & ex.Message, "Transfer Task", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Linear scan over the project's tasks. Returns Nothing when no task has the ID.
    ''' </summary>
    Private Function GetTaskByUniqueId(proj As Project, uniqueId As Integer) As Task
        For Each task As Task In proj.Tasks
            If task Is Nothing Then Continue For
            If task.UniqueID = uniqueId Then Return task
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a new task by name to the target, then copies Duration, work values and percent
    ''' complete in that order. Notes are copied only when non-blank.
    ''' </summary>
    Private Function CopyTaskToProject(sourceTask As Task, sourceProject As Project, targetProject As Project) As Task
        Dim newTask As Task = targetProject.Tasks.Add(sourceTask.Name)
        If newTask Is Nothing Then Return Nothing

        newTask.Duration = sourceTask.Duration
        newTask.Work = sourceTask.Work
        newTask.ActualWork = sourceTask.ActualWork
        newTask.RemainingWork = sourceTask.RemainingWork
        newTask.PercentComplete = sourceTask.PercentComplete

        If Not String.IsNullOrWhiteSpace(sourceTask.Notes) Then newTask.Notes = sourceTask.Notes

        ' Each field is copied only when its name resolves in both projects and the source value
        ' is non-blank.
        CopyTaskCustomFieldIfPresent(sourceProject, sourceTask, targetProject, newTask, "WorkType")
        CopyTaskCustomFieldIfPresent(sourceProject, sourceTask, targetProject, newTask, "SkillSet")
        CopyTaskCustomFieldIfPresent(sourceProject, sourceTask, targetProject, newTask, "ComponentID")
        CopyTaskCustomFieldIfPresent(sourceProject, sourceTask, targetProject, newTask, "CSComponentID")

        For Each assignment As Assignment In sourceTask.Assignments
            If assignment Is Nothing Then Continue For

            Dim sourceResource As Resource
            Try
                sourceResource = assignment.Resource
            Catch
                sourceResource = Nothing
            End Try

            If sourceResource Is Nothing OrElse String.IsNullOrWhiteSpace(sourceResource.Name) Then Continue For

            Dim targetResource As Resource = Nothing
            ' Target resources are matched by name, ignoring case, and the first match wins.
            For Each candidateTargetResource As Resource In targetProject.Resources
                If candidateTargetResource Is Nothing Then Continue For
                If String.Equals(candidateTargetResource.Name, sourceResource.Name, StringComparison.OrdinalIgnoreCase) Then
                    targetResource = candidateTargetResource
                    Exit For
                End If
            Next

            ' A missing resource is created with the same name and type only.
            If targetResource Is Nothing Then
                targetResource = targetProject.Resources.Add(sourceResource.Name)
                targetResource.Type = sourceResource.Type
            End If

            ' The assignment is created from the new task's ID and the target resource's ID, and
            ' then gets the source assignment's units and work values.
            Dim newAssignment As Assignment = newTask.Assignments.Add(newTask.ID, targetResource.ID)
            newAssignment.Units = assignment.Units
            newAssignment.Work = assignment.Work
            newAssignment.ActualWork = assignment.ActualWork
            newAssignment.RemainingWork = assignment.RemainingWork
        Next

        Return newTask
    End Function

    ''' <summary>
    ''' A read failure counts as blank, and write errors are ignored so one bad field does not stop
    ''' the task copy.
    ''' </summary>
    Private Sub CopyTaskCustomFieldIfPresent(sourceProject As Project, sourceTask As Task, targetProject As Project, targetTask As Task, fieldName As String)
        Dim sourceFieldId As PjField
        If Not TryResolveTaskFieldConstant(sourceProject, fieldName, sourceFieldId) Then Exit Sub

        Dim targetFieldId As PjField
        If Not TryResolveTaskFieldConstant(targetProject, fieldName, targetFieldId) Then Exit Sub

        Dim fieldValue As String
        Try
            fieldValue = sourceTask.GetField(sourceFieldId)
        Catch
            fieldValue = String.Empty
        End Try

        If String.IsNullOrWhiteSpace(fieldValue) Then Exit Sub

        Try
            targetTask.SetField(targetFieldId, fieldValue)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the name cannot be resolved for the project's application, and
    ''' fieldConstant is then left unchanged.
    ''' </summary>
    Private Function TryResolveTaskFieldConstant(proj As Project, fieldName As String, ByRef fieldConstant As PjField) As Boolean
        Try
            fieldConstant = CType(proj.Application, _MSProject).FieldNameToFieldConstant(fieldName, PjFieldType.pjTask)
            Return True
        Catch
        End Try

        Try
            fieldConstant = CType(proj.Application, _MSProject).FieldNameToFieldConstant(fieldName, PjFieldType.pjTask)
            Return True
        Catch
        End Try

        Return False
    End Function

    Public Sub ChangeManager()
        InitializeProject()
        ' Only shows a message; the loop below still works on the context's Project.
        If Project.Name <> App.ActiveProject.Name Then
            MsgBox("We have switched To this project")
        End If
        Dim tsk As Task
        Dim newManager = App.UserName
        ' Expands all outline levels before the loop.
        Project.Application.OutlineShowAllTasks()
        For Each tsk In Project.Tasks
            If Not (tsk Is Nothing) Then
                ' An empty status manager on any task is taken as "no server connection" and ends
                ' the loop. Tasks processed before it keep the new manager.
                If tsk.StatusManagerName = "" Then
                    MsgBox("You need To be connected To a project server To run this command")
                    Exit For
                Else
                    tsk.StatusManagerName = newManager
                End If
            End If
        Next
        ' This confirmation appears even after the loop ends early.
        MessageBox.Show("Changing Of the manager Is complete. Please update team.", "Change Manager", MessageBoxButtons.OK)
    End Sub

End Class
