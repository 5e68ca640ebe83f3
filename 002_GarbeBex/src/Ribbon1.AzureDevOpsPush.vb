' Pushes the names of MS Project tasks to Azure DevOps as work items, through the connection
' profile passed in by the caller. The organization URL, project name and PAT are read from the
' profile, or the user is asked for them and they are saved back to it. The PAT is checked with
' one read-only request, and on a 401 or 403 the user gets one chance to enter a new one. Each
' named task then either updates the work item whose id it already carries or creates a new one,
' and the new id is written back into the task. SendAzureDevOpsPatchAsync sends every write
' through the same authenticated HttpClient.
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSProject

Imports System.Threading.Tasks
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports GarbeBex.Core.Connections

Partial Public Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' Every early exit shows a message and returns, and the Catch at the end turns any exception
    ''' into a message, so nothing is thrown back to the ribbon caller.
    ''' </summary>
    Private Async Function PushToAzureDevOpsAsync(profile As ConnectionProfile, manager As ConnectionManager) As System.Threading.Tasks.Task
        If _mspProvider Is Nothing Then
            MessageBox.Show("MS Project provider is not available.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' InputBox returns an empty string on Cancel, so cancelling stops the push. A value
            ' the user enters is saved to the profile so later pushes do not ask again.
            Dim organizationUrl As String = manager.GetProviderSetting(profile, PlanningProviderType.AzureDevOps, "OrganizationUrl")
            If String.IsNullOrWhiteSpace(organizationUrl) Then
                organizationUrl = InputBox(
                    "Enter your Azure DevOps organization URL (for example: https://dev.azure.com/your-org)",
                    "Azure DevOps Organization URL")
                If String.IsNullOrWhiteSpace(organizationUrl) Then
                    MessageBox.Show("Azure DevOps organization URL is required.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.AzureDevOps, "OrganizationUrl", organizationUrl)
            End If

            Dim projectName As String = manager.GetProviderSetting(profile, PlanningProviderType.AzureDevOps, "ProjectName")
            If String.IsNullOrWhiteSpace(projectName) Then
                projectName = InputBox(
                    "Enter your Azure DevOps project name.",
                    "Azure DevOps Project")
                If String.IsNullOrWhiteSpace(projectName) Then
                    MessageBox.Show("Azure DevOps project name is required.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.AzureDevOps, "ProjectName", projectName)
            End If

            ' The work item type falls back to "Task" but is not saved, so a blank setting stays
            ' blank in the profile.
            Dim workItemType As String = manager.GetProviderSetting(profile, PlanningProviderType.AzureDevOps, "WorkItemType")
            If String.IsNullOrWhiteSpace(workItemType) Then
                workItemType = "Task"
            End If

            ' The PAT is kept as the profile's secret, stored under the key "pat".
            Dim pat As String = manager.GetSecretForProfile(profile)
            If String.IsNullOrWhiteSpace(pat) Then
                Dim openPatLink As DialogResult = MessageBox.Show(
                    "No Azure DevOps PAT is stored for this profile." & vbCrLf &
                    "Open the PAT page in your browser now?",
                    "Azure DevOps PAT",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)

                If openPatLink = DialogResult.Yes Then
                    Dim orgUrlForPat As String = organizationUrl.TrimEnd("/"c)
                    OpenWebAuthUrl(orgUrlForPat & "/_usersSettings/tokens", PlanningProviderType.AzureDevOps)
                End If

                pat = InputBox(
                    "Enter your Azure DevOps PAT (Personal Access Token).",
                    "Azure DevOps PAT")
                If String.IsNullOrWhiteSpace(pat) Then
                    MessageBox.Show("Azure DevOps PAT is required.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                manager.SaveSecretForProfile(profile, "pat", pat)
            End If

            Dim baseUrl As String = organizationUrl.TrimEnd("/"c)
            ' Basic auth with an empty user name and the PAT as password: the PAT "abc" gives
            ' ":abc", which encodes to "OmFiYw==".
            Dim authValue As String = Convert.ToBase64String(Encoding.ASCII.GetBytes(":" & pat))

            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", authValue)

                ' Listing projects only reads data, so bad credentials are found before any work
                ' item is written.
                Dim authResponse As HttpResponseMessage = Await client.GetAsync(baseUrl & "/_apis/projects?api-version=7.0")
                If Not authResponse.IsSuccessStatusCode Then
                    ' Only 401 and 403 offer a new PAT. Other failures, such as a 404 from a wrong
                    ' organization URL, go straight to the error at the next check.
                    Dim authFailed As Boolean = authResponse.StatusCode = HttpStatusCode.Unauthorized OrElse
                                                authResponse.StatusCode = HttpStatusCode.Forbidden
                    If authFailed Then
                        Dim reauthenticate As DialogResult = MessageBox.Show(
                            "Azure DevOps authentication failed (" & CInt(authResponse.StatusCode) & ")." & vbCrLf & "Would you like to provide a new PAT now?",
                            "Push to Provider",
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Warning)
                        If reauthenticate = DialogResult.Yes Then
                            Dim openPatLink As DialogResult = MessageBox.Show(
                                "Open the Azure DevOps PAT page in your browser now?",
                                "Azure DevOps PAT",
                                MessageBoxButtons.YesNo,
                                MessageBoxIcon.Question)
                            If openPatLink = DialogResult.Yes Then
                                OpenWebAuthUrl(baseUrl & "/_usersSettings/tokens", PlanningProviderType.AzureDevOps)
                            End If

                            Dim newPat As String = InputBox(
                                "Enter your Azure DevOps PAT (Personal Access Token).",
                                "Azure DevOps PAT")
                            If String.IsNullOrWhiteSpace(newPat) Then
                                MessageBox.Show("Azure DevOps PAT is required.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return
                            End If
                            manager.SaveSecretForProfile(profile, "pat", newPat)
                            pat = newPat
                            ' The header is replaced on the same client, so the retry and every
                            ' later request use the new PAT.
                            authValue = Convert.ToBase64String(Encoding.ASCII.GetBytes(":" & pat))
                            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", authValue)
                            ' There is only one retry. If it also fails, the check below reports
                            ' the failure and returns.
                            authResponse = Await client.GetAsync(baseUrl & "/_apis/projects?api-version=7.0")
                        End If
                    End If
                End If
                ' This check is reached after a non-auth failure, after the user declines to
                ' re-enter the PAT, or after the retry fails.
                If Not authResponse.IsSuccessStatusCode Then
                    MessageBox.Show(
                        "Azure DevOps authentication/connection failed (" & CInt(authResponse.StatusCode) & ").",
                        "Push to Provider",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                    Return
                End If

                ' Tasks with blank names, such as empty rows, are skipped and never reach Azure
                ' DevOps.
                Dim tasks As List(Of ProjectTask) = _mspProvider.GetTasks(Nothing).Where(Function(t) Not String.IsNullOrWhiteSpace(t.Name)).ToList()
                If tasks.Count = 0 Then
                    MessageBox.Show("No tasks were found to push.", "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Dim createdCount As Integer = 0
                Dim updatedCount As Integer = 0
                Dim failedCount As Integer = 0

                For Each projectTask In tasks
                    Dim existingId As Integer
                    Dim hasExistingId As Boolean = False
                    ' The work item id is stored in the task field "AzureDevOps Work Item Id".
                    ' Text that does not parse as an integer counts as no id, and the task takes
                    ' the create path.
                    If projectTask.Fields IsNot Nothing AndAlso projectTask.Fields.ContainsKey("AzureDevOps Work Item Id") Then
                        hasExistingId = Integer.TryParse(Convert.ToString(projectTask.Fields("AzureDevOps Work Item Id")), existingId)
                    End If

                    ' The body is a JSON Patch document with a single add on System.Title, so only
                    ' the name is pushed. JsonSerializer.Serialize supplies the quotes and
                    ' escaping: "Design" gives
                    ' [{"op":"add","path":"/fields/System.Title","value":"Design"}].
                    Dim patchJson As String = "[{""op"":""add"",""path"":""/fields/System.Title"",""value"":" & JsonSerializer.Serialize(projectTask.Name) & "}]"

                    Dim response As HttpResponseMessage = Nothing
                    If hasExistingId Then
                        ' The project name is escaped so that "My Project" becomes "My%20Project"
                        ' in the path.
                        Dim updateUrl As String = $"{baseUrl}/{Uri.EscapeDataString(projectName)}/_apis/wit/workitems/{existingId}?api-version=7.0"
                        response = Await SendAzureDevOpsPatchAsync(client, updateUrl, patchJson)
                        ' A failed update, for example when the work item no longer exists, is not
                        ' counted as a failure. The loop falls through and creates a new item, and
                        ' the new id then replaces the stored one.
                        If response.IsSuccessStatusCode Then
                            updatedCount += 1
                            Continue For
                        End If
                    End If

                    ' The "$" before the type is literal text, so the path ends in
                    ' "/workitems/$Task". That segment is the Azure DevOps form for creating a
                    ' work item of that type.
                    Dim createUrl As String = $"{baseUrl}/{Uri.EscapeDataString(projectName)}/_apis/wit/workitems/${Uri.EscapeDataString(workItemType)}?api-version=7.0"
                    response = Await SendAzureDevOpsPatchAsync(client, createUrl, patchJson)

                    If response.IsSuccessStatusCode Then
                        Dim responseJson As String = Await response.Content.ReadAsStringAsync()
                        Dim createdId As Integer = 0
                        ' If the body is empty or has no "id", createdId stays 0. The task then
                        ' keeps no id and takes the create path again on a later push.
                        If Not String.IsNullOrWhiteSpace(responseJson) Then
                            Using doc As JsonDocument = JsonDocument.Parse(responseJson)
                                Dim idElement As JsonElement
                                If doc.RootElement.TryGetProperty("id", idElement) Then
                                    createdId = idElement.GetInt32()
                                End If
                            End Using
                        End If

                        If createdId > 0 Then
                            projectTask.Fields("AzureDevOps Work Item Id") = createdId.ToString()
                            ' The new id is written back to MS Project so the next push updates
                            ' this item instead of creating another.
                            _mspProvider.UpdateTask(Nothing, projectTask)
                        End If

                        createdCount += 1
                    Else
                        ' Only failed creates reach here. The response body is not read.
                        failedCount += 1
                    End If
                Next

                ' Each task adds to exactly one counter, so the three counts add up to
                ' tasks.Count.
                MessageBox.Show(
                    "Azure DevOps push complete. " &
                    "Created: " & createdCount & ", Updated: " & updatedCount & ", Failed: " & failedCount & ".",
                    "Push to Provider",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            ' An exception, such as a network error or an unexpected JSON shape, ends the loop.
            ' Items pushed before it stay pushed, but no summary is shown.
            MessageBox.Show("An error occurred while pushing to Azure DevOps: " & ex.Message, "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Both create and update go through PATCH with the content type application/json-patch+json,
    ''' which these work item endpoints expect. The caller owns the returned response and reads its
    ''' content.
    ''' </summary>
    Private Async Function SendAzureDevOpsPatchAsync(client As HttpClient, requestUrl As String, patchContent As String) As Task(Of HttpResponseMessage)
        Using request As New HttpRequestMessage(New HttpMethod("PATCH"), requestUrl)
            request.Content = New StringContent(patchContent, Encoding.UTF8, "application/json-patch+json")
            ' The Await finishes inside the Using block, so the request is disposed only after the
            ' response has arrived.
            Return Await client.SendAsync(request)
        End Using
    End Function

End Class
