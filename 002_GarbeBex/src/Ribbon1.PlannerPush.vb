' Adds the ribbon's push-to-provider flow to the partial Ribbon1 class. It resolves the connection
' profile for the active project and picks an enabled planning provider. It then hands off to that
' provider's push routine. The Planner routine gets a bearer token, stored or typed in by the
' user, and builds Graph clients from it. It loads local project resources and tasks plus the
' remote plan into one SyncContext, then runs the task push followed by the ordering sync over
' that shared context.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.Graph
Imports Microsoft.Office.Tools.Ribbon
Imports GarbeBex.Core
Imports GarbeBex.Core.Connections

Partial Public Class Ribbon1
    Inherits RibbonBase

    ''' <summary>
    ''' Stops with a warning when either the connection manager or the resolved profile is missing;
    ''' both cases show the same message.
    ''' </summary>
    Private Async Function PushToPrimaryProviderAsync() As Task
        Dim manager = Globals.ThisAddIn.PlatformConnectionManager

        If manager Is Nothing Then
            MessageBox.Show("No active connection profile was found.",
                            "Push to Provider",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If

        Dim profile = manager.ResolveProfile(GetActiveProjectIdentity())

        If profile Is Nothing Then
            MessageBox.Show("No active connection profile was found.",
                            "Push to Provider",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If

        ' The first enabled provider flagged primary wins; otherwise the first enabled one is
        ' used. For example, with [X disabled+primary, Y enabled, Z enabled+primary] the pick is
        ' Z, and without Z it is Y.
        Dim primaryProvider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled AndAlso p.IsPrimary)

        If primaryProvider Is Nothing Then
            primaryProvider = profile.PlanningProviders.FirstOrDefault(Function(p) p.IsEnabled)
        End If

        If primaryProvider Is Nothing Then
            MessageBox.Show("No enabled planning provider is configured in the active profile.",
                            "Push to Provider",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return
        End If

        ' Only the profile and manager are passed on, so each provider routine reads its own
        ' settings; the IBPM push is called without awaiting.
        Select Case primaryProvider.ProviderType
            Case PlanningProviderType.Planner
                Await PushToPlannerAsync(profile, manager)

            Case PlanningProviderType.AzureDevOps
                Await PushToAzureDevOpsAsync(profile, manager)

            Case PlanningProviderType.IBPM
                PushToIBPM(profile, manager)

            Case PlanningProviderType.Jira
                Await PushToJiraAsync(profile, manager)

            Case Else
                MessageBox.Show("Primary provider push is not available for this provider type yet.",
                                "Push to Provider",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
        End Select
    End Function

    ''' <summary>
    ''' Any exception from settings lookup, token handling, client setup, loading or pushing is
    ''' caught at the end and shown as an error dialog.
    ''' </summary>
    Private Async Function PushToPlannerAsync(profile As ConnectionProfile, manager As ConnectionManager) As Task
        Try
            Dim groupId = manager.GetProviderSetting(profile, PlanningProviderType.Planner, "GroupId")

            If String.IsNullOrWhiteSpace(groupId) Then
                MessageBox.Show("Planner Group ID is missing in the active profile.",
                                "Push to Provider",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
                Return
            End If

            Dim accessToken = manager.GetSecretForProfile(profile)
            Dim tokenExpired = IsPlannerTokenExpired(profile, manager, accessToken)

            ' A blank token and an expired token lead to the same prompt; only the first line of
            ' the message differs.
            If String.IsNullOrWhiteSpace(accessToken) OrElse tokenExpired Then
                Dim tenantId = manager.GetProviderSetting(profile, PlanningProviderType.Planner, "TenantId")
                Dim message =
                    If(tokenExpired,
                       "The stored Planner access token appears to be expired." & vbCrLf,
                       "No Planner access token is stored for the active profile." & vbCrLf) &
                    "Open Microsoft sign-in in your browser now?"

                Dim response = MessageBox.Show(message,
                                               "Push to Provider",
                                               MessageBoxButtons.YesNo,
                                               MessageBoxIcon.Question)

                ' The sign-in page only opens on Yes. The token input box that follows appears
                ' either way.
                If response = DialogResult.Yes Then
                    Dim authUrl = "https://portal.office.com"
                    ' A non-blank tenant id is escaped and added as a domain hint; otherwise the
                    ' bare portal address is opened.
                    If Not String.IsNullOrWhiteSpace(tenantId) Then
                        authUrl = $"{authUrl}/?domain_hint={Uri.EscapeDataString(tenantId)}"
                    End If
                    OpenWebAuthUrl(authUrl, PlanningProviderType.Planner)
                End If

                accessToken = InputBox(
                    "Enter your Planner/Microsoft Graph bearer token for this profile.",
                    "Planner Access Token")

                ' Cancelling the input box returns an empty string, which ends the push here.
                If String.IsNullOrWhiteSpace(accessToken) Then
                    MessageBox.Show("A Planner access token is required.",
                                    "Push to Provider",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                    Return
                End If

                ' The new token is saved before its expiry is parsed. If the token is not a
                ' readable JWT, no expiry setting is written.
                manager.SaveSecretForProfile(profile, "planner-token", accessToken)

                Dim expiresUtc As Date
                ' The "o" format stores the expiry as a round-trip ISO 8601 timestamp.
                If TryGetJwtExpiryUtc(accessToken, expiresUtc) Then
                    SaveProviderSetting(manager, profile.ProfileId, PlanningProviderType.Planner,
                                        "AccessTokenExpiresUtc", expiresUtc.ToString("o"))
                End If
            End If

            ' The same token serves twice: through the token provider for the Graph client, and as
            ' the bearer header on the raw HttpClient below.
            Dim tokenProvider = New PlannerTokenProvider(accessToken)
            Dim plannerGraphClient = New GraphClient(tokenProvider)

            Dim graphHttpClient = New HttpClient With {
                .BaseAddress = New Uri(My.Settings.GraphBaseUrl)
            }

            graphHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)

            Dim plannerClient As New PlannerApiClient(graphHttpClient, plannerGraphClient)
            Dim repository As New ProjectResourceRepository()
            Dim taskRepository As New ProjectTaskRepository(repository)

            ' Local resources and tasks go into the context first; the remote plan data for the
            ' group is added after.
            Dim pushContext As New SyncContext() With {
                .ProjectResources = repository.LoadAll(),
                .ProjectTasks = taskRepository.LoadAll()
            }

            pushContext.PlannerData = Await plannerClient.LoadPlanContext(groupId)

            Dim pushService As New ProjectPushService(taskRepository, repository, plannerClient)
            Dim orderingService As New OrderingSyncService(taskRepository, plannerClient)

            ' The push and then the ordering sync both work on the same filled context and task
            ' repository; neither call is awaited.
            pushService.PushProjectToPlanner(pushContext)

            orderingService.SyncOrdering(pushContext)

            ' Shown once both sync steps return without an exception.
            MessageBox.Show("Push to Planner requested for the active profile.",
                            "Push to Provider",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("An error occurred pushing to Planner: " & ex.Message,
                            "Push to Provider",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Function


End Class
