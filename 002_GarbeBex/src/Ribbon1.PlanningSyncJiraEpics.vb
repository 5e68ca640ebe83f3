' Gathers Jira credentials for a connection profile, checks them against Jira, and then pushes the
' open Microsoft Project plan to Jira. Stored provider settings and the profile secret are read
' from the ConnectionManager first. Any missing value is asked for through InputBox prompts, and
' the values are written back before any network call. A single GET of the current user validates
' the credentials; a failure on Cloud offers one token renewal and one retry. Only after
' validation and a check for an active project does it build the roadmap, Confluence and sync
' objects and run the sync.
Imports GarbeBex.Core.Connections
Imports GarbeBex.TimesheetSync.Core
Imports GarbeBex.Jira
Imports GarbeBex.Jira.Atlassian
Imports GarbeBex.Jira.Project
Imports GarbeBex.Jira.Sync
Imports System.Runtime.Remoting
Imports System.Windows.Forms

Partial Public Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' Every failure path shows a message box and returns early rather than throwing. Exceptions
    ''' raised by the sync itself still surface through the returned Task.
    ''' </summary>
    Private Async Function PushToJiraAsync(
    profile As ConnectionProfile,
    manager As ConnectionManager) As Task

        ' --- Get provider settings and secret from ConnectionManager ---
        Dim jiraUrl As String = manager.GetProviderSetting(profile, PlanningProviderType.Jira, "ProviderUrl")
        Dim accountId As String = manager.GetProviderSetting(profile, PlanningProviderType.Jira, "AccountId")
        Dim confluenceEmail As String = manager.GetProviderSetting(profile, PlanningProviderType.Jira, "ConfluenceEmail")
        Dim token As String = manager.GetSecretForProfile(profile)

        ' --- If missing, prompt admin ---
        If String.IsNullOrEmpty(jiraUrl) Then
            ' Cancelling an InputBox returns an empty string, so a cancel and a blank entry both
            ' abort here and in every prompt below.
            jiraUrl = InputBox("Enter your Jira provider URL (e.g., https://your-domain.atlassian.net for Cloud or http(s)://your-server for Server/Data Center):", "Jira Provider URL")
            If String.IsNullOrEmpty(jiraUrl) Then
                MessageBox.Show("Jira provider URL is required.", "Jira Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If
        End If

        ' The email check treats whitespace-only input as missing, while the URL and token checks
        ' only reject null or empty strings.
        If String.IsNullOrWhiteSpace(confluenceEmail) Then
            confluenceEmail = InputBox("Enter the Jira/Confluence account email for this profile.", "Jira Account Email")
            If String.IsNullOrWhiteSpace(confluenceEmail) Then
                MessageBox.Show("Jira/Confluence account email is required.", "Jira Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If
        End If

        ' --- Determine Jira type ---
        Dim isCloud As Boolean = jiraUrl.ToLower().Contains(".atlassian.net")

        If isCloud Then
            If String.IsNullOrEmpty(token) Then
                ' Only show instructions if token is missing
                Dim visualInstructions = "Jira Cloud detected." & vbCrLf &
            "To use the API, you need a personal API token." & vbCrLf &
            "Steps to get your API token:" & vbCrLf &
            "1. Go to https://id.atlassian.com/manage-profile/security/api-tokens" & vbCrLf &
            "2. Click 'Create API token' and follow the prompts." & vbCrLf &
            "3. Copy the generated token and paste it below." & vbCrLf &
            "Your token will be stored securely for future use."
                ' The help text and the token page are shown only when no token is stored yet.
                Dim result = MessageBox.Show(visualInstructions & vbCrLf & vbCrLf & "Open token page now?", "Jira Cloud API Token Instructions", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If result = DialogResult.Yes Then
                    OpenWebAuthUrl("https://id.atlassian.com/manage-profile/security/api-tokens", PlanningProviderType.Jira)
                End If
                token = InputBox("Paste your Jira Cloud API token here:", "Jira API Token")
                If String.IsNullOrEmpty(token) Then
                    MessageBox.Show("API token is required for Jira Cloud.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If
            End If
        Else
            ' --- For Server / Data Center ---
            If String.IsNullOrEmpty(accountId) Then
                accountId = InputBox("Enter your Jira account ID (username):", "Jira Account ID")
                If String.IsNullOrEmpty(accountId) Then
                    MessageBox.Show("Account ID is required for Jira Server/Data Center.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If
            End If
            If String.IsNullOrEmpty(token) Then
                token = InputBox("Enter your Jira password or API token:", "Jira Password/API Token")
                If String.IsNullOrEmpty(token) Then
                    MessageBox.Show("Password or API token is required for Jira Server/Data Center.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If
            End If
        End If

        ' --- Save provider settings & secret via ConnectionManager ---
        Try
            ' Settings are saved before validation, so values entered in the prompts persist even
            ' if the later credential check fails.
            SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.Jira, "ProviderUrl", jiraUrl)

            ' On the Cloud path accountId can still be empty, and in that case no AccountId
            ' setting is written.
            If Not String.IsNullOrEmpty(accountId) Then
                SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.Jira, "AccountId", accountId)
            End If
            SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.Jira, "ConfluenceEmail", confluenceEmail)

            ' The secret is stored under the name "jira-token", the same name the renewal path
            ' overwrites further down.
            manager.SaveSecretForProfile(profile, "jira-token", token)
        Catch ex As Exception
            ' Any save error stops the method before a client is created or a request is sent.
            MessageBox.Show("Failed to save Jira credentials: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try

        ' --- Validate credentials ---
        Dim jiraAuthSuccessfull As Boolean = False
        ' This flag becomes True only when the GET returns without throwing. jiraAuthSuccessfull
        ' additionally requires the reply to mention "accountId", and both must hold to continue.
        Dim jiraAuthValidated As Boolean = False

        Dim jira As JiraClient = Nothing

        ' --- Validate credentials ---
        Dim tokenExpired As Boolean = False

        Try
            If isCloud Then
                ' Both branches construct the client identically, from the URL, the account email
                ' and the token.
                jira = New JiraClient(jiraUrl, confluenceEmail, token)
            Else
                jira = New JiraClient(jiraUrl, confluenceEmail, token)
            End If

            ' This is Jira's current-user endpoint. The reply is checked only for the substring
            ' "accountId" and is not otherwise parsed.
            Dim response = Await jira.GetAsync("/rest/api/3/myself")

            jiraAuthValidated = True

            jiraAuthSuccessfull = (Not String.IsNullOrEmpty(response) AndAlso response.Contains("accountId"))
        Catch ex As Exception
            jiraAuthSuccessfull = False
            ' Only a Cloud failure leads to the renewal prompt. A server failure falls straight
            ' through to the authentication error below.
            If isCloud Then tokenExpired = True
        End Try

        If tokenExpired Then
            Dim expiredMsg = "Failed to validate your Jira Cloud API token. It may have expired or been revoked." & vbCrLf &
            "Would you like to generate a new token now?" & vbCrLf &
            "Steps:" & vbCrLf &
            "1. Go to https://id.atlassian.com/manage-profile/security/api-tokens" & vbCrLf &
            "2. Click 'Create API token' and follow the prompts." & vbCrLf &
            "3. Copy the new token and paste it below."
            ' Answering No leaves jiraAuthSuccessfull False, so the generic authentication error
            ' follows.
            Dim renewResult = MessageBox.Show(expiredMsg, "Jira API Token Expired", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If renewResult = DialogResult.Yes Then
                OpenWebAuthUrl("https://id.atlassian.com/manage-profile/security/api-tokens", PlanningProviderType.Jira)
                token = InputBox("Paste your new Jira Cloud API token here:", "Jira API Token")
                If String.IsNullOrEmpty(token) Then
                    MessageBox.Show("API token is required for Jira Cloud.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End If
                ' Save new token via ConnectionManager
                Try
                    ' The new token is persisted before the retry, so it stays stored even if the
                    ' retry fails.
                    manager.SaveSecretForProfile(profile, "jira-token", token)
                Catch ex As Exception
                    MessageBox.Show("Failed to save new API token: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End Try
                ' Try again ONCE
                Try
                    ' There is exactly one retry. Its outcome overwrites both flags, and no
                    ' further renewal is offered.
                    jira = New JiraClient(jiraUrl, confluenceEmail, token)

                    Dim response = Await jira.GetAsync("/rest/api/3/myself")

                    jiraAuthValidated = True

                    jiraAuthSuccessfull = (Not String.IsNullOrEmpty(response) AndAlso response.Contains("accountId"))
                Catch ex As Exception
                    jiraAuthSuccessfull = False
                End Try
            End If
        End If

        ' Reached when the request threw or the reply lacked "accountId".
        If Not jiraAuthSuccessfull OrElse Not jiraAuthValidated Then
            ' This check covers both the first attempt and the single retry.
            MessageBox.Show("Failed to validate Jira credentials. Please check your information and try again.", "Jira Authentication Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        ' --- Ensure Microsoft Project is open ---
        If Globals.ThisAddIn.Application Is Nothing OrElse Globals.ThisAddIn.Application.ActiveProject Is Nothing Then
            ' This check runs after credential validation, so the user may pass through every
            ' prompt before learning that no project is open.
            MessageBox.Show("No active Microsoft Project is open.", "Jira Sync", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End If

        ' --- Perform the sync ---
        If _projectAdapter Is Nothing Then
            ' The adapter is created once and cached in the field across calls.
            _projectAdapter = New MsProjectAdapter(Globals.ThisAddIn.Application)
        End If

        ' The roadmaps object is rebuilt on every call because it wraps the client validated in
        ' this run.
        _roadmaps = New AdvancedRoadmapsApi(jira)

        Dim confluence As ConfluenceClient
        Try
            ' The Confluence client reuses the validated URL, email and token.
            confluence = New ConfluenceClient(jiraUrl, confluenceEmail, token)
        Catch ex As Exception
            MessageBox.Show("Failed to initialize Confluence client: " & ex.Message, "Jira Sync", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try

        Dim jiraSyncEngine As New SyncEngine(_roadmaps, _projectAdapter, jira, confluence)
        Try
            Await jiraSyncEngine.SyncProjectToJiraPlan(0L)
        Finally
            ' Disposal happens in Finally, so the Confluence client is released whether the sync
            ' completes or throws.
            confluence.Dispose()
        End Try


    End Function

End Class
