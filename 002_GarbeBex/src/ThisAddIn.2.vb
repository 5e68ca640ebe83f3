Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Tools
Imports System.Net.Http
Imports System.Text
Imports System.Security.Permissions
Imports Microsoft.Office.Interop
Imports System.CodeDom.Compiler
Imports GarbeBex.Core.Connections

''' <summary>
''' Add-in entry class. The constructor and the Startup handler settle the working folder, EULA
''' acceptance and subscription state, and all per-user settings live under one HKCU registry key.
''' It also tracks the Project Online mode for each project and the push-on-close handshake between
''' the ProjectBeforeClose and ProjectBeforeSave events.
''' </summary>
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase
    ''' <summary>
    ''' Start and end of the current subscription period. Only the end date is persisted, encrypted
    ''' under the "ED" value, so the start date is not kept between sessions.
    ''' </summary>
    Dim subscriptionStartDate As DateTime
    Dim subscriptionEndDate As DateTime
    ''' <summary>
    ''' Cached result of the last subscription check. IsSubscriptionActive, StartSubscription and
    ''' StopSubscription overwrite it, and Startup sets it False when the EULA or a renewal is
    ''' declined.
    ''' </summary>
    Public subscriptionActive As Boolean
    ''' <summary>
    ''' Folder holding CustomSolutions.xml, Component List.xlsx and the connection store. The
    ''' constructor fills it from the "WorkingFolder" registry value or a folder dialog, and
    ''' CopyResource replaces it when the user picks another folder.
    ''' </summary>
    Public WorkingFolder As String
    Public CustomSolutionValues As New CustomSolution

    Public DontAsk As Boolean = False
    Public Gdebug As Boolean = False
    Public AdminMode As Boolean = False
    Public PlatformConnectionManager As ConnectionManager
    ''' <summary>
    ''' Set by ProjectBeforeClose when an unsaved project is closing and consumed by the matching
    ''' ProjectBeforeSave. The identity string ties the pending push to that one project.
    ''' </summary>
    Private _pendingPushOnCloseSave As Boolean = False
    Private _pendingCloseProjectIdentity As String = String.Empty
    ''' <summary>
    ''' Session-only Project Online mode state, scoped to one project identity. A change of active
    ''' project clears the override and the prompted flag, so each project is asked at most once per
    ''' session.
    ''' </summary>
    Private _sessionModeProjectIdentity As String = String.Empty
    ''' <summary>
    ''' Nothing means no session decision yet; True or False is the user's answer to the Project
    ''' Online prompt.
    ''' </summary>
    Private _sessionProjectOnlineOverride As Boolean?
    Private _sessionModePrompted As Boolean = False

    ''' <summary>
    ''' Names and values of the custom document properties that PersistProjectProviderMetadata
    ''' writes into the project file. They are read back when resolving the profile or the migration
    ''' mode.
    ''' </summary>
    Private Const ProviderModePropertyName As String = "IBPMProviderMode"
    Private Const ProviderProfileIdPropertyName As String = "IBPMProfileId"
    Private Const ProviderModeMigrationValue As String = "ProjectOnlineMigration"
    Private Const ProviderModeStandardValue As String = "Standard"

    ''' <summary>
    ''' All per-user values live under this HKCU path: WorkingFolder, the EULA flag, version and
    ''' hash, ED, EM and LastProfileId.
    ''' </summary>
    Private Const registryKeyPath As String = "Software\Ralrirex\IBPM"
    ''' <summary>
    ''' AES key material built from the executing assembly's display name, so it changes whenever
    ''' that name or its version changes. EncryptString and DecryptString pad or cut its UTF-8 bytes
    ''' to the AES key length.
    ''' </summary>
    Private encryptionKey As String = Uri.EscapeDataString(Assembly.GetExecutingAssembly().ToString().Replace(vbNullChar, "IBPM"))
    Private Const paymentGatewayUrl As String = "https://licensing.example/ibpm/test.php"

    ''' <summary>
    ''' Opens a one-month period from now, and only the end date is written to the registry. For
    ''' example, a start on 31 January is clamped by AddMonths to the last day of February.
    ''' </summary>
    Public Sub StartSubscription()
        subscriptionStartDate = Now
        subscriptionEndDate = subscriptionStartDate.AddMonths(1) ' add one month for testing purposes
        subscriptionActive = True
        SaveSubscriptionEndDate(subscriptionEndDate)
    End Sub

    ''' <summary>
    ''' Moves the end date to now so the next IsSubscriptionActive check reports expired, persists
    ''' it and tells the user. AcceptEula calls it on decline, and ProcessPayment calls it on every
    ''' failure path.
    ''' </summary>
    Public Sub StopSubscription()
        subscriptionStartDate = Now.AddDays(-1)
        subscriptionEndDate = Now
        subscriptionActive = False
        SaveSubscriptionEndDate(subscriptionEndDate)
        MessageBox.Show("Subscription stopped")
    End Sub

    ''' <summary>
    ''' Rereads the end date from the registry on each call instead of trusting the cached field. A
    ''' missing key or "ED" value yields DateTime.MinValue, which is always in the past, so the
    ''' subscription stays inactive until a payment succeeds.
    ''' </summary>
    Public Function IsSubscriptionActive() As Boolean
        subscriptionEndDate = GetSubscriptionEndDate()
        ' The comparison uses the local clock, so the subscription stays active until the exact
        ' stored instant, not just the stored day.
        If Now > subscriptionEndDate Then
            subscriptionActive = False

        Else
            subscriptionActive = True
        End If
        Return subscriptionActive
    End Function
    ''' <summary>
    ''' Returns True when the current EULA was already accepted; otherwise it opens the EULA file
    ''' and asks Yes or No. Acceptance is tied to both the publish version and the SHA-256 of
    ''' Resources\EULA.txt, so a new version or an edited EULA text forces a new prompt.
    ''' </summary>
    Private Function AcceptEula() As Boolean
        Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim version As String = VersionHelper.GetPublishVersion()
        Dim addinName As String = executingAssembly.GetName().Name
        Dim userDomain As String = Environment.UserDomainName
        ' The EULA is looked up under the add-in's base directory. If the file is absent,
        ' ComputeFileSha256 returns an empty string, which still takes part in the hash comparison
        ' below.
        Dim eulaPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "EULA.txt")
        Dim currentEulaHash As String = ComputeFileSha256(eulaPath)

        Dim result As DialogResult
        Dim ap As Microsoft.Office.Interop.MSProject.Project = ProjectAppContext.Instance.Project
        Dim app As Microsoft.Office.Interop.MSProject.Application = ProjectAppContext.Instance.App
        Dim lastAcceptedVersion As String = String.Empty
        Dim lastAcceptedEulaHash As String = String.Empty

        Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, True)
            If regKey IsNot Nothing Then
                lastAcceptedVersion = regKey.GetValue("LastAcceptedVersion", String.Empty).ToString()
                lastAcceptedEulaHash = regKey.GetValue("LastAcceptedEulaHash", String.Empty).ToString()
            Else
                lastAcceptedVersion = String.Empty
                lastAcceptedEulaHash = String.Empty
            End If
        End Using

        ' A change in either the version or the file hash records the new pair and clears
        ' EULA_Accepted, so the check below falls through to the prompt. The hash comparison
        ' ignores case, while BitConverter produces uppercase hex.
        If lastAcceptedVersion <> version OrElse Not String.Equals(lastAcceptedEulaHash, currentEulaHash, StringComparison.OrdinalIgnoreCase) Then
            Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                regKey.SetValue("LastAcceptedVersion", version)
                regKey.SetValue("LastAcceptedEulaHash", currentEulaHash)

            End Using
            Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
                regKey.SetValue("EULA_Accepted", False)
            End Using

        End If

        ' Check if the user has already accepted the EULA
        Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
            ' A missing EULA_Accepted value counts as not accepted. SetValue stores a Boolean as
            ' the string "True" or "False", which CBool converts back.
            Dim eulaAcceptedValue As Object = regKey.GetValue("EULA_Accepted", Nothing)
            If eulaAcceptedValue IsNot Nothing AndAlso CBool(eulaAcceptedValue) = True Then Return True
        End Using
        Try
            ' Opens the EULA with the shell's default handler for its file type. A failure only
            ' shows a message, and the Yes/No prompt still follows.
            Process.Start(eulaPath, 2)
        Catch ex As Exception
            MessageBox.Show("An error occurred while opening the EULA document: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If app IsNot Nothing Then

            app.AppMinimize()
            Sleep(2000)
            app.AppRestore()
        End If

        result = MessageBox.Show("You are using IBPM" & vbCr _
                                 & "Version: " & version & vbCr & vbCr & _
                                 "Do you agree to our EULA?" & vbCr & _
                                 "EULA: " & eulaPath _
                                  , "EULA", MessageBoxButtons.YesNo)

        ' Declining records the refusal and ends the subscription. Accepting stores the flag
        ' together with the version and hash that the next call compares against.
        If result = DialogResult.No Then
            Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                regKey.SetValue("EULA_Accepted", False)

            End Using
            StopSubscription()
            Return False
        Else
            Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                regKey.SetValue("EULA_Accepted", True)
                regKey.SetValue("LastAcceptedVersion", version)
                regKey.SetValue("LastAcceptedEulaHash", currentEulaHash)
            End Using
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the file's SHA-256 as 64 uppercase hex characters without separators; for example,
    ''' bytes 0A-1B become "0A1B". A blank path or a missing file returns an empty string instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function ComputeFileSha256(filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return String.Empty
        End If

        Using sha As SHA256 = SHA256.Create()
            Using stream As FileStream = File.OpenRead(filePath)
                Dim hash As Byte() = sha.ComputeHash(stream)
                Return BitConverter.ToString(hash).Replace("-", String.Empty)
            End Using
        End Using
    End Function

    Private Sub SaveSubscriptionEndDate(ByVal endDate As DateTime)
        ' The "o" round-trip format keeps the value culture-independent, so DateTime.TryParse in
        ' GetSubscriptionEndDate can read it back on any locale.
        Dim encryptedEndDate As String = EncryptString(endDate.ToString("o"), encryptionKey)

        Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

            regKey.SetValue("ED", encryptedEndDate)

        End Using
    End Sub

    ''' <summary>
    ''' Has three outcomes. A stored date that decrypts and parses is returned. A value that fails
    ''' to decrypt or parse shows a message and returns today at midnight, which Now has already
    ''' passed. No key or an empty value returns DateTime.MinValue. Either of the last two makes
    ''' IsSubscriptionActive report inactive.
    ''' </summary>
    Private Function GetSubscriptionEndDate() As DateTime

        Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath)

            If regKey IsNot Nothing Then

                Dim encryptedEndDate As String = regKey.GetValue("ED", String.Empty).ToString()

                If Not String.IsNullOrEmpty(encryptedEndDate) Then
                    Dim decryptedEndDate As String = DecryptString(encryptedEndDate, encryptionKey)

                    Dim endDate As DateTime
                    If DateTime.TryParse(decryptedEndDate, endDate) Then
                        Return endDate
                    Else
                        MessageBox.Show("Invalid date format in the registry")
                        Return Date.Today
                    End If
                End If
            End If

        End Using

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' The output is base64 of the random IV (BlockSize\8, 16 bytes for AES) followed by the
    ''' ciphertext, and DecryptString relies on that order. A fresh IV per call means the same date
    ''' encrypts to different text each time.
    ''' </summary>
    Private Function EncryptString(ByVal plainText As String, ByVal key As String) As String
        Using aesAlg As Aes = Aes.Create()
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
            ' Array.Resize pads or truncates to KeySize\8 bytes (32 for a 256-bit key) so the Key
            ' setter accepts the length. EncryptString and DecryptString must stay identical here
            ' for the keys to match.
            Array.Resize(keyBytes, aesAlg.KeySize \ 8)

            aesAlg.Key = keyBytes
            aesAlg.GenerateIV()

            Dim iv As Byte() = aesAlg.IV
            Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, iv)
                Using memStream As New MemoryStream()
                    ' Write the IV to the memory stream
                    memStream.Write(iv, 0, iv.Length)

                    ' The writer and the crypto stream are disposed before memStream.ToArray.
                    ' Disposing them flushes the final padded block, which a read before disposal
                    ' would miss.
                    Using cryptStream As New CryptoStream(memStream, encryptor, CryptoStreamMode.Write)
                        Using writer As New StreamWriter(cryptStream)
                            writer.Write(plainText)
                        End Using
                    End Using

                    Return Convert.ToBase64String(memStream.ToArray())
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptString: the first BlockSize\8 bytes become the IV and the rest is decrypted
    ''' with the same resized key. A CryptographicException, such as bad padding, returns an empty
    ''' string, and any other failure, such as invalid base64, returns a fixed message text. Neither
    ''' result parses as a date.
    ''' </summary>
    Private Function DecryptString(ByVal encryptedText As String, ByVal key As String) As String
        Try
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedText)

            Using aesAlg As Aes = Aes.Create()
                Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
                Array.Resize(keyBytes, aesAlg.KeySize \ 8)

                aesAlg.Key = keyBytes

                ' Sized by the block size, 16 bytes for AES, which matches the IV length
                ' EncryptString writes first.
                Dim iv As Byte() = New Byte(aesAlg.BlockSize \ 8 - 1) {}

                Array.Copy(encryptedBytes, iv, iv.Length)

                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, iv)
                    ' The stream is a view over the bytes after the IV. For example, 48 input
                    ' bytes give 16 IV bytes and a 32-byte ciphertext starting at offset 16.
                    Using memStream As New MemoryStream(encryptedBytes, iv.Length, encryptedBytes.Length - iv.Length)
                        Using cryptStream As New CryptoStream(memStream, decryptor, CryptoStreamMode.Read)
                            Using reader As New StreamReader(cryptStream)
                                Return reader.ReadToEnd()
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return "An error occurred"
        End Try
    End Function
    ''' <summary>
    ''' Returns the 32-character lowercase hex MD5 of the input's UTF-8 bytes, with each byte
    ''' formatted by "x2"; for example, 0x0A becomes "0a".
    ''' </summary>
    Private Function ComputeMD5Hash(ByVal input As String) As String
        Using md5Alg As MD5 = MD5.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = md5Alg.ComputeHash(inputBytes)

            Dim sb As New StringBuilder()
            For Each b As Byte In hashBytes
                sb.Append(b.ToString("x2"))
            Next

            Return sb.ToString()
        End Using
    End Function


    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        ' Quand vous fermez Project, ce bout de code s'exécute avant que Project ne se ferme


    End Sub

    ''' <summary>
    ''' First half of the push-on-close handshake. The pending state is cleared on every close
    ''' attempt. It is set again only when the close is not already cancelled and the project has
    ''' unsaved changes, since a saved project closes without a save step.
    ''' </summary>
    Private Sub Application_ProjectBeforeClose(ByVal pj As Microsoft.Office.Interop.MSProject.Project, ByRef Cancel As Boolean) Handles Application.ProjectBeforeClose
        _pendingPushOnCloseSave = False
        _pendingCloseProjectIdentity = String.Empty

        If Cancel OrElse pj Is Nothing Then
            Return
        End If

        If pj.Saved Then
            Return
        End If

        _pendingPushOnCloseSave = True
        _pendingCloseProjectIdentity = GetProjectIdentity(pj)
    End Sub

    ''' <summary>
    ''' Second half of the handshake. It runs the ribbon's close-save push once, and only for the
    ''' save of the project recorded at close time. Saves of other projects, and ordinary saves with
    ''' no pending close, pass through untouched.
    ''' </summary>
    Private Sub Application_ProjectBeforeSave(ByVal pj As Microsoft.Office.Interop.MSProject.Project, ByVal SaveAsUi As Boolean, ByRef Cancel As Boolean) Handles Application.ProjectBeforeSave
        If Cancel OrElse Not _pendingPushOnCloseSave Then
            Return
        End If

        If pj Is Nothing Then
            Return
        End If

        Dim projectIdentity As String = GetProjectIdentity(pj)
        ' Identities are compared without case, matching how the path was captured in
        ' ProjectBeforeClose.
        If Not String.Equals(projectIdentity, _pendingCloseProjectIdentity, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' The flag is cleared before pushing, so a push failure or another save of the same
        ' project does not trigger a second push.
        _pendingPushOnCloseSave = False
        _pendingCloseProjectIdentity = String.Empty

        ' Push errors are shown but not rethrown, and Cancel is left untouched, so the save itself
        ' still proceeds.
        Try
            Dim ribbon = Globals.Ribbons.GetRibbon(Of Ribbon1)()
            ribbon?.PushToPrimaryProviderFromCloseSave()
        Catch ex As Exception
            MessageBox.Show("An error occurred while pushing provider updates during close/save: " & ex.Message, "Push to Provider", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the key used everywhere to match projects: the full path once the project has been
    ''' saved, otherwise its name. For example, a saved file gives "C:\Plans\Build.mpp" and a new
    ''' project gives "Project1".
    ''' </summary>
    Friend Shared Function GetProjectIdentity(ByVal pj As Microsoft.Office.Interop.MSProject.Project) As String
        If pj Is Nothing Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(pj.FullName) Then
            Return pj.FullName
        End If

        Return pj.Name
    End Function

    ''' <summary>
    ''' Builds the connection stack over WorkingFolder, so WorkingFolder must already be set. The
    ''' profile store reads the manager's profiles file, and the startup settings share the add-in's
    ''' registry key.
    ''' </summary>
    Private Sub InitializeConnectionManager()
        PlatformConnectionManager = New ConnectionManager(WorkingFolder)
        PlatformConnectionManager.EnsureStoreExists()

        Dim profileStore As New ConnectionProfileStore(PlatformConnectionManager.ProfilesFilePath)
        Dim startupSettings As New RegistryProfileStartupSettings(registryKeyPath)

        Dim startupUi = New WinFormsConnectionProfileStartupUi(startupSettings, WorkingFolder)
        Dim startupService = New ConnectionProfileStartupService(profileStore, startupUi, startupSettings)

        ' Cancelling profile selection is turned into an InvalidOperationException, so startup
        ' cannot carry on without a profile.
        Try
            ResolveProfileForProject(ProjectAppContext.Instance?.App?.ActiveProject, startupService)
        Catch ex As OperationCanceledException
            Throw New InvalidOperationException("A connection profile is required to continue.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the profile for the active project from the mode and profile id stored in the
    ''' project's own properties. The choice is then recorded twice: as LastProfileId in the
    ''' registry and back into the project properties. A Nothing project still reaches the service,
    ''' with an empty identity, mode and id.
    ''' </summary>
    Private Sub ResolveProfileForProject(ByVal activeProject As Microsoft.Office.Interop.MSProject.Project, ByVal startup As ConnectionProfileStartupService)
        If startup Is Nothing Then
            Return
        End If

        Dim projectIdentity As String = GetProjectIdentity(activeProject)
        Dim projectProviderMode As String = ReadProjectProviderMode(activeProject)
        Dim projectProfileId As String = ReadProjectProviderProfileId(activeProject)

        Dim resolved As ConnectionProfile = startup.ResolveActiveProfile(projectIdentity, projectProviderMode, projectProfileId)
        ' When the service resolves nothing, neither the registry nor the project is touched.
        If resolved Is Nothing Then
            Return
        End If

        Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
            regKey.SetValue("LastProfileId", resolved.ProfileId)
        End Using

        ' Writes the properties and also saves the project file as a side effect.
        PersistProjectProviderMetadata(activeProject, resolved)
    End Sub

    ''' <summary>
    ''' Public entry point for ribbon code. Passing True allows the one-time Project Online prompt
    ''' for the active project.
    ''' </summary>
    Public Function IsSessionProjectOnlineModeActive(Optional ByVal promptForSessionSwitch As Boolean = False) As Boolean
        Return GetEffectiveProjectOnlineMigrationMode(Application?.ActiveProject, promptForSessionSwitch)
    End Function

    ''' <summary>
    ''' Precedence is as follows. No project returns False and clears session state. A project
    ''' without a server URL uses the persisted mode. A server-bound project uses the session answer
    ''' if one exists, otherwise asks once when prompting is allowed, otherwise falls back to the
    ''' persisted mode. For example, a server-bound project whose user answered No returns False for
    ''' the whole session, even if its properties say migration.
    ''' </summary>
    Private Function GetEffectiveProjectOnlineMigrationMode(ByVal pj As Microsoft.Office.Interop.MSProject.Project, ByVal promptForSessionSwitch As Boolean) As Boolean
        If pj Is Nothing Then
            ResetSessionModeOverride()
            Return False
        End If

        Dim projectIdentity As String = GetProjectIdentity(pj)
        If Not String.Equals(_sessionModeProjectIdentity, projectIdentity, StringComparison.OrdinalIgnoreCase) Then
            _sessionModeProjectIdentity = projectIdentity
            _sessionProjectOnlineOverride = Nothing
            _sessionModePrompted = False
        End If

        Dim isProjectOnlineBound As Boolean = False
        ' Reading ServerURL goes through COM and can throw; any failure is treated as not bound to
        ' a server.
        Try
            Dim serverUrl As String = Convert.ToString(pj.ServerURL)
            isProjectOnlineBound = Not String.IsNullOrWhiteSpace(serverUrl)
        Catch
        End Try

        Dim persistedMigrationMode As Boolean = IsPersistedMigrationMode(pj)

        ' Leaving the server-bound case discards any earlier answer, so the prompt can appear
        ' again if the same project later reports a server URL.
        If Not isProjectOnlineBound Then
            _sessionProjectOnlineOverride = Nothing
            _sessionModePrompted = False
            Return persistedMigrationMode
        End If

        If _sessionProjectOnlineOverride.HasValue Then
            Return _sessionProjectOnlineOverride.Value
        End If

        ' The prompted flag is set before the box is shown, and the answer is cached as the
        ' override. The question is therefore asked only once per project identity, whatever the
        ' user picks.
        If promptForSessionSwitch AndAlso Not _sessionModePrompted Then
            _sessionModePrompted = True
            Dim consent As DialogResult = MessageBox.Show(
                "This project appears to be a Project Online project (Server URL detected)." & vbCrLf &
                "Switch to Project Online Migration mode for this session?",
                "Project Mode Detection",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

            _sessionProjectOnlineOverride = (consent = DialogResult.Yes)
            Return _sessionProjectOnlineOverride.Value
        End If

        Return persistedMigrationMode
    End Function

    ''' <summary>
    ''' Migration mode counts as persisted when the project's provider-mode property equals
    ''' ProjectOnlineMigration in any case. Failing that, it counts when the connection manager's
    ''' profile for this project has the migration flag. A missing property is swallowed and leaves
    ''' the mode string empty.
    ''' </summary>
    Private Function IsPersistedMigrationMode(ByVal pj As Microsoft.Office.Interop.MSProject.Project) As Boolean
        Dim projectMode As String = String.Empty
        Try
            ' CObj makes the Properties access late-bound, so a missing property raises at run
            ' time and lands in the empty Catch.
            projectMode = Convert.ToString(CObj(pj).Properties(ProviderModePropertyName)).Trim()
        Catch
        End Try

        If String.Equals(projectMode, ProviderModeMigrationValue, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' PlatformConnectionManager is Nothing until InitializeConnectionManager runs. In that
        ' case the null-conditional yields Nothing and the result is False.
        Dim profile As ConnectionProfile = PlatformConnectionManager?.ResolveProfile(GetProjectIdentity(pj))
        Return profile IsNot Nothing AndAlso profile.ProjectOnlineMigrationMode
    End Function

    Private Sub ResetSessionModeOverride()
        _sessionModeProjectIdentity = String.Empty
        _sessionProjectOnlineOverride = Nothing
        _sessionModePrompted = False
    End Sub

    ''' <summary>
    ''' Stamps the chosen profile into the project, with the mode written as ProjectOnlineMigration
    ''' or Standard plus the profile id, then saves. Any failure, such as a missing property or a
    ''' save error, is ignored silently, which can leave the project unchanged or only partly
    ''' stamped.
    ''' </summary>
    Private Sub PersistProjectProviderMetadata(ByVal pj As Microsoft.Office.Interop.MSProject.Project, ByVal profile As ConnectionProfile)
        If pj Is Nothing OrElse profile Is Nothing Then
            Return
        End If

        Try
            CObj(pj).Properties(ProviderModePropertyName) = If(profile.ProjectOnlineMigrationMode, ProviderModeMigrationValue, ProviderModeStandardValue)
            CObj(pj).Properties(ProviderProfileIdPropertyName) = profile.ProfileId
            CObj(pj).Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored provider mode trimmed. It returns an empty string when the project is
    ''' Nothing, the property is absent or the read fails.
    ''' </summary>
    Private Function ReadProjectProviderMode(ByVal pj As Microsoft.Office.Interop.MSProject.Project) As String
        If pj Is Nothing Then
            Return String.Empty
        End If

        Try
            Dim mode As String = Convert.ToString(CObj(pj).Properties(ProviderModePropertyName))
            ' Convert.ToString can return Nothing for a null value, so If() substitutes an empty
            ' string before Trim.
            Return If(mode, String.Empty).Trim()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same contract as ReadProjectProviderMode, applied to the stored profile id.
    ''' </summary>
    Private Function ReadProjectProviderProfileId(ByVal pj As Microsoft.Office.Interop.MSProject.Project) As String
        If pj Is Nothing Then
            Return String.Empty
        End If

        Try
            Dim profileId As String = Convert.ToString(CObj(pj).Properties(ProviderProfileIdPropertyName))
            Return If(profileId, String.Empty).Trim()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Settles WorkingFolder before Startup runs. If the key exists but the value is empty, one
    ''' dialog is shown and cancelling it throws. If the key is missing, the dialog loops until the
    ''' user picks a folder that exists; cancelling there only shows a message and reopens the
    ''' dialog. Afterwards the two default resource files are copied if they are absent.
    ''' </summary>
    Public Sub New(factory As Microsoft.Office.Tools.Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
        MyBase.New(factory, serviceProvider, primaryCookie, identifier)
        ' New logic to ask user for working folder if not in the registry
        Dim workingFolderValue As String
        Dim folderExists As Boolean
        Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, True)
            If regKey IsNot Nothing Then
                workingFolderValue = regKey.GetValue("WorkingFolder", String.Empty).ToString()
                If String.IsNullOrEmpty(workingFolderValue) Then
                    Using folderDialog As New FolderBrowserDialog()
                        folderDialog.Description = "Select the working folder for the add-in"
                        If folderDialog.ShowDialog() = DialogResult.OK Then
                            workingFolderValue = folderDialog.SelectedPath
                            regKey.SetValue("WorkingFolder", workingFolderValue)
                        Else
                            Throw New InvalidOperationException("Working folder must be selected to continue.")
                        End If
                    End Using
                End If
                ' This branch stores the value as read or selected, without trimming a trailing
                ' backslash or checking that the folder exists.
                WorkingFolder = workingFolderValue
            Else
                Using newKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
                    Using folderDialog As New FolderBrowserDialog()
                        Do
                            folderDialog.Description = "Select the working folder for the add-in"

                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                workingFolderValue = folderDialog.SelectedPath
                                WorkingFolder = workingFolderValue
                                ' The trailing separator is removed from the field only; for
                                ' example, "D:\Work\" becomes "D:\Work". The registry receives the
                                ' path as selected.
                                If WorkingFolder.EndsWith("\") Then
                                    WorkingFolder = WorkingFolder.Substring(0, WorkingFolder.Length - 1)
                                End If

                                folderExists = Directory.Exists(WorkingFolder)
                                If folderExists = True Then
                                    newKey.SetValue("WorkingFolder", workingFolderValue)
                                    Exit Do
                                Else
                                    MessageBox.Show("Invalid folder selected. Please select a valid folder.")
                                End If
                            Else
                                MessageBox.Show("Working folder must be selected to continue.")
                            End If
                        Loop

                    End Using
                End Using
            End If
        End Using
        ' Runs after the folder is settled. Each call may offer to change the folder if its file
        ' is missing there.
        CopyResource("CustomSolutions.xml")
        CopyResource("Component List.xlsx")


    End Sub

    ' Method to copy files including a resource file
    Public Function CopyResource(resourceName As String) As Boolean
        ' Returns True once the file exists or has been written. When the file is missing, the
        ' user may first pick another working folder, which replaces WorkingFolder and the
        ' registry value. The file is then written there with FileMode.Create, which overwrites
        ' any file of that name.
        Dim filePath As String = Path.Combine(WorkingFolder, resourceName)

        ' Check if the resource file already exists in the working folder
        If File.Exists(filePath) Then
            Return True
        Else

            Dim reply As DialogResult = MessageBox.Show("Copying default resource file: " & resourceName & " as it was not in the working folder!" & vbCr & _
                                                        "The current folder is: " & WorkingFolder & vbCr & _
                                                        "Would you like to change the working folder? ", _
                                                        "Copy Files", MessageBoxButtons.YesNo)
            ' Answering No keeps the current folder and copies the default file into it.
            If reply = DialogResult.Yes Then
                Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                    Using folderDialog As New FolderBrowserDialog()
                        Do
                            folderDialog.Description = "Select the working folder for the add-in"

                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                WorkingFolder = folderDialog.SelectedPath
                                If WorkingFolder.EndsWith("\") Then
                                    WorkingFolder = WorkingFolder.Substring(0, WorkingFolder.Length - 1)
                                End If

                                Dim folderExists As Boolean = Directory.Exists(WorkingFolder)
                                If folderExists = True Then
                                    regKey.SetValue("WorkingFolder", WorkingFolder)
                                    filePath = Path.Combine(WorkingFolder, resourceName)
                                    Exit Do
                                Else
                                    MessageBox.Show("Invalid folder selected. Please select a valid folder.")
                                End If
                            Else
                                MessageBox.Show("Working folder must be selected to continue.")
                            End If
                        Loop

                    End Using
                End Using
            End If

            ' Copy the resource file from the add-in's resources to the working inout dir
            Dim fullResourceName As String = "GarbeBex." & resourceName
            ' Embedded resources are looked up as "GarbeBex." plus the file name. A missing
            ' resource throws with the full list of embedded names, so the expected name can be
            ' compared against what is actually present.
            Using resourceStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(fullResourceName)

                If resourceStream IsNot Nothing Then
                    ' Write the resource stream to the file
                    Using outStream As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                        resourceStream.CopyTo(outStream)
                    End Using
                    Return True

                Else
                    ' Show an error message if the resource file could not be found
                    Dim resources() As String = Assembly.GetExecutingAssembly().GetManifestResourceNames()
                    Dim availableResources As String = String.Join(", ", resources)
                    Throw New InvalidOperationException($"Resource file {resourceName} not found. Available resources: {availableResources}")
                End If
            End Using
        End If

    End Function

    ''' <summary>
    ''' Runs one subscription request: it confirms the EULA, posts the user details to the payment
    ''' gateway and expects XML containing a result element. The subscription starts only when that
    ''' result equals the byte sum of a string built from user, domain, version and add-in name.
    ''' Every other outcome stops the subscription.
    ''' </summary>
    Private Async Function ProcessPayment(assemblyName As String, username As String, domain As String, version As String, addinname As String) As Task(Of Boolean)

        ' Sets the allowed protocols for the whole process, so every later ServicePointManager
        ' connection is affected, not only this request.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12 'force TLS 1.2 as this service doesn't work without it!
        If Not AcceptEula() Then
            Return False
        End If
        ' The values are escaped here and then encoded again by FormUrlEncodedContent, so the
        ' gateway receives them escaped twice; for example, "@" arrives as "%2540". The version
        ' and add-in name are not sent and only enter the check value below.
        Dim apiParameters As New Dictionary(Of String, String) From {
                {"assembly", Uri.EscapeDataString(assemblyName)},
                {"user", Uri.EscapeDataString(username)},
                {"domain", Uri.EscapeDataString(domain)},
                {"description", Uri.EscapeDataString("Yearly Subscription")}
                }
        Dim postContent As New FormUrlEncodedContent(apiParameters)

        Using client As New HttpClient()
            Dim response As HttpResponseMessage = Await client.PostAsync(paymentGatewayUrl, postContent)
            If response.IsSuccessStatusCode Then
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Dim doc As New XmlDocument()
                ' LoadXml throws on a body that is not XML. That exception is not caught here and
                ' reaches the caller's empty Catch.
                doc.LoadXml(responseBody)
                ' "//result" matches the first result element at any depth of the response.
                Dim resultNode As XmlNode = doc.SelectSingleNode("//result")

                If resultNode IsNot Nothing Then

                    Dim result As String = resultNode.InnerText
                    ' The check value is the sum of this string's UTF-16LE bytes. For ASCII text
                    ' the high bytes are zero, so "ab" gives 97 + 0 + 98 + 0 = 195.
                    Dim s As String = "user=" & username & "; domain=" & domain & "; version=" & version & "; addin=" & addinname
                    Dim s_to_b As Byte() = System.Text.Encoding.Unicode.GetBytes(s)
                    Dim v As Integer = s_to_b.Sum(Function(b) b)
                    ' CInt throws when the result text is not a number, and that exception leaves
                    ' this function. On a match the EULA is confirmed again before the one-month
                    ' period starts.
                    If CInt(result) = v Then
                        If Not AcceptEula() Then
                            Return False
                        End If
                        StartSubscription()

                        Return True
                    Else

                        ' A wrong check value, or a response without a result element, also clears
                        ' EULA acceptance, so the next start prompts for the EULA again. A
                        ' non-success HTTP status only stops the subscription.
                        Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                            regKey.SetValue("EULA_Accepted", False)

                        End Using
                        StopSubscription()
                        Return False
                    End If
                Else
                    Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)

                        regKey.SetValue("EULA_Accepted", False)

                    End Using
                    StopSubscription()
                    Return False

                End If
            Else

                StopSubscription()
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Startup order is fixed. It attaches the document provider to the ribbon, ensures
    ''' WorkingFolder is set, requires EULA acceptance and runs the renewal loop. It then activates
    ''' the project, turns off auto-leveling, copies the default files, loads the connection profile
    ''' and refreshes the ribbon. Declining the EULA exits early and skips everything after it. As
    ''' an Async Sub, the handler hands control back to Office at its first Await.
    ''' </summary>
    Private Async Sub ThisAddIn_Startup() Handles Me.Startup

        Dim flagBeforeEula As Boolean = False
        Dim flagAfterEula As Boolean = False
        Dim ap As Microsoft.Office.Interop.MSProject.Project = ProjectAppContext.Instance.Project
        Dim app As Microsoft.Office.Interop.MSProject.Application = ProjectAppContext.Instance.App
        ' Instantiate the MspProvider
        Dim mspProvider As New GarbeBex.DocumentProviders.MsProjectProvider()
        ' When no Ribbon1 instance is found, the provider is not attached and startup continues.
        Dim ribbon = Globals.Ribbons.GetRibbon(Of Ribbon1)()
        If ribbon IsNot Nothing Then
            ribbon.MspProvider = mspProvider
        End If

        ' Existing code to ask user for working folder if not already set
        If String.IsNullOrEmpty(Me.WorkingFolder) Then
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, True)
                If regKey IsNot Nothing Then
                    Me.WorkingFolder = regKey.GetValue("WorkingFolder", String.Empty).ToString()
                    If String.IsNullOrEmpty(Me.WorkingFolder) Then
                        Using folderDialog As New FolderBrowserDialog()
                            folderDialog.Description = "Select the working folder for the add-in"
                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                Me.WorkingFolder = folderDialog.SelectedPath
                                regKey.SetValue("WorkingFolder", Me.WorkingFolder)
                            Else
                                Throw New InvalidOperationException("Working folder must be selected to continue.")
                            End If
                        End Using
                    End If
                Else
                    Using newKey As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
                        Using folderDialog As New FolderBrowserDialog()
                            folderDialog.Description = "Select the working folder for the add-in"
                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                Me.WorkingFolder = folderDialog.SelectedPath
                                newKey.SetValue("WorkingFolder", Me.WorkingFolder)
                            Else
                                Throw New InvalidOperationException("Working folder must be selected to continue.")
                            End If
                        End Using
                    End Using
                End If
            End Using
        End If

        ' Now verify the EULA

        Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim oEmail As String
        Dim version As String = VersionHelper.GetPublishVersion()
        Dim addinName As String = executingAssembly.GetName().Name


        ' This is the first EULA gate. ProcessPayment calls AcceptEula again, and those later
        ' calls return True at once because acceptance is already recorded.
        If Not AcceptEula() Then
            subscriptionActive = False
            MessageBox.Show("EULA acceptance is required to continue.", "EULA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Lower-cased user name, used only in the processing message below.
        Dim username As String = Environment.UserName.ToLower()
        ' Renewal loop. If an email ("EM") is already stored, it goes straight to the request
        ' without asking and then exits. If not, it asks whether to renew. Yes collects an email,
        ' sends one request and loops once more, where flagAfterEula ends the loop whatever the
        ' outcome. No exits and marks the subscription inactive.
        While Not IsSubscriptionActive()

            If flagAfterEula = True Then Exit While
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, True)
                If regKey IsNot Nothing Then
                    Dim lastValue As String = regKey.GetValue("EM", Nothing)?.ToString()
                    If lastValue IsNot Nothing Then
                        oEmail = lastValue
                        ' GoTo jumps to the processing step below, leaving the Using block and
                        ' disposing regKey. flagBeforeEula is still False there, so the loop ends
                        ' after this single attempt.
                        GoTo ProcessSubscriptionrequest
                    End If
                End If
            End Using
            Dim response As DialogResult = MessageBox.Show("Do you want to renew the subscription?", "Subscription Expired", MessageBoxButtons.YesNo)
            If response = DialogResult.Yes Then


                flagBeforeEula = True

                Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, True)
                    If regKey IsNot Nothing Then

                        Dim lastValue As String = regKey.GetValue("EM", Nothing)?.ToString()

                        If lastValue IsNot Nothing Then
                            oEmail = lastValue
                            If flagAfterEula = True Then
                                response = MessageBox.Show("The email address is already set to: " & lastValue & vbCr _
                                                            & "Would you like to change the email address?", _
                                                        "Subscription Request", MessageBoxButtons.YesNo)
                                If response = DialogResult.Yes Then

                                    oEmail = InputBox("please enter your email address to proceed", "Subscription Request", 1)

                                    ' Basic email validation: checking for an '@' symbol
                                    If oEmail.Contains("@") Then
                                        regKey.SetValue("EM", oEmail)
                                    Else
                                        Continue While
                                    End If

                                End If 'response
                            End If 'flagafter
                        Else
                            ' InputBox returns an empty string on Cancel, and the third argument
                            ' only pre-fills "1". Any text without "@" returns to the renewal
                            ' question through Continue While.
                            oEmail = InputBox("please enter your email address to proceed", "Subscription Request", 1)

                            ' Basic email validation: checking for an '@' symbol
                            If oEmail.Contains("@") Then
                                regKey.SetValue("EM", oEmail)
                            Else
                                Continue While
                            End If

                        End If
                    Else
                        oEmail = InputBox("please enter your email address to proceed", "Subscription Request", 1)

                        ' Basic email validation: checking for an '@' symbol
                        If oEmail.Contains("@") Then
                            Using regKey1 As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
                                regKey1.SetValue("EM", oEmail)
                            End Using
                        Else
                            Continue While
                        End If
                    End If
                End Using

                MessageBox.Show("Processing subscription request for user: " & username)
ProcessSubscriptionrequest:

                Dim domain As String = Environment.UserDomainName
                Dim majorVersion = version.Split("."c)(0)
                Dim subscriptionVersion = majorVersion & ".0.0.0"
                ' The payment call is compiled only in DEBUG builds. In other builds this block
                ' does nothing and the loop continues as if a request had been sent. Any
                ' exception, including one from ProcessPayment, is swallowed here.
                Try
#If DEBUG Then
                    Dim payloadAssemblyName As String = addinName & ", Version=" & subscriptionVersion & ", Culture=neutral, PublicKeyToken=null"
                    Debug.WriteLine("Subscription payload assembly=" & payloadAssemblyName)
                    Await ProcessPayment(payloadAssemblyName, oEmail, domain, subscriptionVersion, addinName)
#End If

                Catch
                End Try
                ' flagBeforeEula means the user asked to renew during this startup. Setting
                ' flagAfterEula makes the next pass exit even if the subscription is still
                ' inactive, so the user is asked at most once per startup.
                If flagBeforeEula = True Then

                    flagAfterEula = True
                    Continue While
                End If
                Exit While
            Else
                If flagBeforeEula = False Then

                    Me.subscriptionActive = False
                End If
                Exit While
            End If 'response

        End While

        If ap Is Nothing Then
            ' autolevel causes problems (will mess up your schedule) disable it. 
            'so for all interactions you do with ms project your project needs to be activated!
        Else
            ap.Activate()
        End If
        ' Auto-leveling is switched off for the whole application, with a warning, on every start
        ' where it is found enabled.
        If app.AutoLevel Then
            MessageBox.Show("Auto leveling is enabled. Disabling it.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            app.AutoLevel = False
        End If
        ' Repeated here after the Startup folder fallback, so both files exist in the final
        ' WorkingFolder before the connection manager reads from it.
        CopyResource("CustomSolutions.xml")
        CopyResource("Component List.xlsx")

        ' Must come after the WorkingFolder setup, because the connection store lives there. A
        ' cancelled profile selection surfaces here as InvalidOperationException and ends the rest
        ' of startup.
        InitializeConnectionManager()
        Dim profileRibbon = Globals.Ribbons.GetRibbon(Of Ribbon1)()
        If profileRibbon IsNot Nothing Then
            profileRibbon.RefreshProfileSummaryDisplay()
        End If

    End Sub

    ''' <summary>
    ''' Lazily created single instances of the add-in's forms. Each getter rebuilds its form when
    ''' the field is Nothing or the form has been disposed, since closing a modelessly shown form
    ''' disposes it. Callers therefore get a fresh usable instance unless construction fails.
    ''' </summary>
    Friend Class MyForms
        Private Shared _addItemI As AddItem
        Private Shared _itemAddFormI As ItemAddForm
        Private Shared _templateSelectionFormI As TemplateSelectionForm
        Private Shared _customSolutionEntryFormI As CustomSolutionEntryForm
        Private Shared _itemTypeI As ItemType

        Public Shared ReadOnly Property AddItemI As AddItem
            Get
                ' If the constructor throws, the error is shown and the old field value is
                ' returned. That value is Nothing on first use, or the disposed form afterwards.
                If _addItemI Is Nothing OrElse _addItemI.IsDisposed Then
                    Try
                        _addItemI = New AddItem()
                    Catch ex As Exception
                        MessageBox.Show("Error initializing AddItem form: " & ex.Message)
                    End Try
                End If
                Return _addItemI
            End Get
        End Property

        Public Shared ReadOnly Property ItemAddFormI As ItemAddForm
            Get
                ' Same rebuild-on-dispose and failure rule as AddItemI.
                If _itemAddFormI Is Nothing OrElse _itemAddFormI.IsDisposed Then
                    Try
                        _itemAddFormI = New ItemAddForm()
                    Catch ex As Exception
                        MessageBox.Show("Error initializing ItemAddForm: " & ex.Message)
                    End Try
                End If
                Return _itemAddFormI
            End Get
        End Property

        Public Shared ReadOnly Property TemplateSelectionFormI As TemplateSelectionForm
            Get
                ' Same rebuild-on-dispose and failure rule as AddItemI.
                If _templateSelectionFormI Is Nothing OrElse _templateSelectionFormI.IsDisposed Then
                    Try
                        _templateSelectionFormI = New TemplateSelectionForm()
                    Catch ex As Exception
                        MessageBox.Show("Error initializing TemplateSelectionForm: " & ex.Message)
                    End Try
                End If
                Return _templateSelectionFormI
            End Get
        End Property

        Public Shared ReadOnly Property CustomSolutionEntryFormI As CustomSolutionEntryForm
            Get
                ' Same rebuild-on-dispose and failure rule as AddItemI.
                If _customSolutionEntryFormI Is Nothing OrElse _customSolutionEntryFormI.IsDisposed Then
                    Try
                        _customSolutionEntryFormI = New CustomSolutionEntryForm()
                    Catch ex As Exception
                        MessageBox.Show("Error initializing CustomSolutionEntryForm: " & ex.Message)
                    End Try
                End If
                Return _customSolutionEntryFormI
            End Get
        End Property

        Public Shared ReadOnly Property ItemTypeI As ItemType
            Get
                ' Same rebuild-on-dispose and failure rule as AddItemI.
                If _itemTypeI Is Nothing OrElse _itemTypeI.IsDisposed Then
                    Try
                        _itemTypeI = New ItemType()
                    Catch ex As Exception
                        MessageBox.Show("Error initializing ItemType: " & ex.Message)
                    End Try
                End If
                Return _itemTypeI
            End Get
        End Property
    End Class

End Class
