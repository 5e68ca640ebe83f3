Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject

Partial Public NotInheritable Class ProjectAppContext

    Friend Sub SaveTemplateCore()

        Dim mpp As Microsoft.Office.Interop.MSProject.Project
        Dim MSProjectTask As Microsoft.Office.Interop.MSProject.Task
        Dim SummaryTask As Microsoft.Office.Interop.MSProject.Task
        Dim ProjectName As String

        Dim CustomSolutionValues As New CustomSolution
        Dim CS As CustomSolution
        Dim cm As New CustomSolutionsManager()
        Dim TheTemplateFileManager As New TemplateFileManager()
        Dim m As Microsoft.Office.Interop.MSProject.Resource

        'check if no template selected
        If Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID < 0 Then
            MessageBox.Show("No template was selected so we cannot continue! Please try editing or creating again.")
            Exit Sub
        End If

        TheTemplateFileManager.CheckOutFile()


        'Saving the project template - first do a check to make sure its the current templated opened
        '=============================================================================================
        mpp = App.ActiveProject
        SummaryTask = GetProjectSummaryTaskSafe(mpp)
        ' The summary task name is compared when one exists, and the file name only as a fallback.
        ProjectName = If(SummaryTask IsNot Nothing, SummaryTask.Name, mpp.Name)

        ' Use ProjectName in your comparison instead of mpp.Name
        If ProjectName <> Globals.ThisAddIn.CustomSolutionValues.ComponentName Then
            MessageBox.Show("The project name does not match the component name. Did you switch to another project?")
            LastMethod = ""
            Exit Sub
        End If

        'Expand tasks in project file
        mpp.Application.OutlineShowAllTasks()

        'Set options for effort-driven scheduling
        mpp.Application.OptionsSchedule(, , , , , PjTaskFixedType.pjFixedWork) 'set effort-driven scheduling (affects only current file, not all schedules

        mpp.Application.SetTaskMode(False)   'use auto-scheduling


        If Not CheckAndAddWorkTypes() Then
            Exit Sub
        End If

        'Apply recommended SkillSet defaults without overwriting existing assignments
        Dim appliedSkills As Integer = ApplyRecommendedSkillSetsForEmptyTasks(mpp)
        If appliedSkills > 0 Then
            Dim proceed = MessageBox.Show($"{appliedSkills} task(s) were assigned a recommended SkillSet based on WorkType." & vbCrLf & _
                "You can override any suggested SkillSet in the SkillSet column." & vbCrLf & _
                "Do you want to continue saving now?", _
                "Recommended SkillSets Applied", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
            ' Answering No stops before SkillSets are checked and before anything is saved.
            If proceed = DialogResult.No Then
                Exit Sub
            End If
        End If

        If Not CheckAndAddSkillSets() Then
            Exit Sub
        End If

        LastMethod = ""

        For Each r As Microsoft.Office.Interop.MSProject.Resource In mpp.Resources
            If r.Name = "Material_Procurement" Then
                m = r
                Exit For
            End If
        Next

        EnsureMaterialProcurementResource(mpp)

        Dim csx As CustomSolution = New CustomSolution()
        csx.ComponentName = Globals.ThisAddIn.CustomSolutionValues.ComponentName
        csx.ComponentDescription = Globals.ThisAddIn.CustomSolutionValues.ComponentDescription
        csx.CS_ComponentID = Globals.ThisAddIn.CustomSolutionValues.CS_ComponentID
        csx.ComponentOption = Globals.ThisAddIn.CustomSolutionValues.ComponentOption
        csx.ComponentType = Globals.ThisAddIn.CustomSolutionValues.ComponentType
        csx.ComponentCost = mpp.Cost
        csx.ModelID = Globals.ThisAddIn.CustomSolutionValues.ModelID
        csx.OptionGroupName = Globals.ThisAddIn.CustomSolutionValues.OptionGroupName
        csx.PartNumber = Globals.ThisAddIn.CustomSolutionValues.PartNumber
        ' Project stores duration in minutes, so dividing by 480 (one 8-hour day) gives lead time
        ' in days; for example, 2400 minutes becomes 5.
        csx.LeadTime = mpp.Duration / 480 ' this may have been changed if we are using the saved project again.

        CS = csx
        ' With no tasks, UpdateCustomSolution is never called, yet the file is still closed and
        ' checked in below.
        If mpp.Tasks.Count > 0 Then
            CS.CSTasks = New List(Of CustomTask)()

            ' Determine availability of Enterprise fields like WorkType/SkillSet
            Dim enterpriseFieldsAvailable As Boolean = EnterpriseFieldsExist()
            Dim pjWorkTypeField As PjField = Nothing
            If enterpriseFieldsAvailable Then
                pjWorkTypeField = App.FieldNameToFieldConstant("WorkType", PjFieldType.pjTask)
            End If

            For Each MSProjectTask In mpp.Tasks
                ' Blank rows in a schedule come back as Nothing in the Tasks collection and must
                ' be skipped.
                If MSProjectTask Is Nothing Then Continue For

                ' Work and duration are kept in Project's raw minutes, unlike LeadTime, which is
                ' stored in days.
                Dim ct As New CustomTask With {
                .TaskID = MSProjectTask.ID,
                .TaskName = If(MSProjectTask.Name, "Task" & MSProjectTask.ID),
                .TaskDescription = If(MSProjectTask.Notes, String.Empty),
                .TaskWork = If(MSProjectTask.Work, 0),
                .TaskDuration = If(MSProjectTask.Duration, 0),
                .TaskResource = If(MSProjectTask.ResourceNames, String.Empty),
                .TaskPredessors = If(MSProjectTask.Predecessors, String.Empty),
                .TaskSuccessors = If(MSProjectTask.Successors, String.Empty),
                .TaskNotes = If(MSProjectTask.Notes, String.Empty),
                .OutlineLevel = MSProjectTask.OutlineLevel
                    }

                ' Assign WorkType/SkillSet depending on Enterprise availability
                If enterpriseFieldsAvailable Then
                    ct.WorkType = MSProjectTask.GetField(pjWorkTypeField).ToString()
                    Try
                        ' A failure to resolve or read SkillSet leaves the task with an empty
                        ' SkillSet rather than stopping the save.
                        Dim pjSkillSetField As PjField = App.FieldNameToFieldConstant("SkillSet", PjFieldType.pjTask)
                        ct.SkillSet = MSProjectTask.GetField(pjSkillSetField).ToString()
                    Catch
                        ' If SkillSet field can't be resolved for any reason, default to empty to prevent templating issues
                        ct.SkillSet = String.Empty
                    End Try
                Else
                    ' Non-Enterprise: persist custom fields Text1 (WorkType) and Text3 (SkillSet)
                    ct.WorkType = If(MSProjectTask.Text1, String.Empty)
                    ct.SkillSet = If(MSProjectTask.Text3, String.Empty)
                End If

                CS.CSTasks.Add(ct)
            Next
            If Not cm.UpdateCustomSolution(CS) Then
                MessageBox.Show("Failed to update the custom solution.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        'close the project file
        mpp.Application.FileCloseEx(PjSaveType.pjDoNotSave)


        '  lets try unlocking the project file - by checking it back in!
        '==========================================================================
        If Globals.ThisAddIn.AdminMode = False Then
            ' In admin mode the file is not checked back in here.
            TheTemplateFileManager.CheckInFile(CS.ComponentName, CS.CS_ComponentID)
        End If

    End Sub



    Public Sub UpdateTeam()
        Try

            If Project Is Nothing Then
                MessageBox.Show("There is nothing to send!", "Update Team")
                Exit Sub
            End If

            ' Detect legacy local PWA publish rather than Project Online
            If Project.ServerURL IsNot Nothing Then
                ' Any project with a server URL is never e-mailed, whichever message is shown.
                If Not Project.CanCheckIn Then
                    MessageBox.Show("The project is not checked out.", "Update Team")
                Else
                    MessageBox.Show("Project Online publish is no longer used. Use 'Push to Provider' from the ribbon to sync updates.", "Update Team", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            End If

            ' No local server: proceed to send task assignments via email
            SendTaskAssignments()

        Catch ex As Exception
            ' Outside debug mode any error is swallowed without a message.
            If Globals.ThisAddIn.Gdebug Then MessageBox.Show("An error occurred in UpdateTeam: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    'MS Project functionality
    '=========================
    Private Function IsSharePointFriendly(name As String) As Boolean
        ' SharePoint prohibited characters
        ' ~ " # % & * : < > ? / \ { | }
        Dim invalidChars() As Char = {"~"c, """"c, "#"c, "%"c, "&"c, "*"c, ":"c, "<"c, ">"c, "?"c, "/"c, "\"c, "{"c, "|"c, "}"c}

        ' Return false if the name is null, empty, or contains any prohibited characters
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(invalidChars) >= 0 Then
            ' For example, "Plan A&B" fails because of the "&", and an empty name always fails.
            Return False
        End If

        ' The name is valid
        Return True
    End Function

    Public Sub SendTaskAssignments()
        Dim userAssignments As New Dictionary(Of String, List(Of String))()

        ' Loop through all the tasks in the project and store assignments by user
        If Project.Tasks.Count = 0 Then
            MessageBox.Show("There are no tasks in the project.")
        Else
            For Each MSProjectTask In Project.Tasks
                If MSProjectTask Is Nothing Then Continue For
                ' Tasks with no resource names are skipped, so their flags stay unchanged.
                If MSProjectTask.ResourceNames <> "" Then
                    For Each assignment In MSProjectTask.Assignments
                        Dim resourceName As String = assignment.ResourceName
                        ' RemainingWork is in minutes, so dividing by 60 gives hours; for example,
                        ' 90 minutes shows as 1.5 hours remaining.
                        Dim taskDetails As String = MSProjectTask.Name & ": " & assignment.RemainingWork / 60 & " hours remaining" 'was days now hrs

                        ' If the resource is already in the dictionary, add the task to the existing list, otherwise create a new list
                        If Not userAssignments.ContainsKey(resourceName) Then
                            userAssignments(resourceName) = New List(Of String)()
                        End If
                        userAssignments(resourceName).Add(taskDetails)

                        ' Set the IsNotified flag to true
                        MSProjectTask.Flag1 = True
                    Next
                    ' Set Flag2 if it is false. This is to avoid re-notifying of new tasks
                    If MSProjectTask.Flag2 = False Then
                        MSProjectTask.Flag2 = True
                    End If
                End If
            Next

            ' Send email to each user with the tasks they are assigned
            For Each Resource As Microsoft.Office.Interop.MSProject.Resource In Project.Resources
                ' Assignments are keyed by resource name, so a resource without an e-mail address
                ' gets no draft even when it has tasks.
                If userAssignments.ContainsKey(Resource.Name) AndAlso Not String.IsNullOrEmpty(Resource.EMailAddress) Then
                    Dim subject = "Task Assignments"
                    Dim body = "Here are your task assignments for project: " + Project.Name + vbCrLf & String.Join(vbCrLf, userAssignments(Resource.Name))
                    ' Subject and body are escaped so that spaces, line breaks and "&" in task
                    ' names cannot split the mailto query into extra parameters.
                    Dim mailToLink As String = String.Format("mailto:{0}?subject={1}&body={2}", Resource.EMailAddress, Uri.EscapeDataString(subject), Uri.EscapeDataString(body))

                    ' This only opens a draft in the default mail client, one per resource, and
                    ' nothing is sent automatically.
                    System.Diagnostics.Process.Start(mailToLink)
                End If
            Next
            MessageBox.Show("All team Emails have been generated for you to send.", "Generating Emails")
        End If
    End Sub
    Public Sub RenameCustomFields()
        _customFieldService.RenameCustomFields()
    End Sub

End Class
