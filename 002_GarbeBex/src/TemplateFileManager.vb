' Keeps a local copy of CustomSolutions.xml in the add-in's working folder in step with the same
' file in a SharePoint document library, with a check-out before edits and an upload plus check-in
' after them. Each public operation first calls IsProjectOnlineConnected, which caches the site
' URL in a shared field. It then runs its work through ExecuteWithRetry, and inside that opens a
' fresh ClientContext from GetSharePointContext. That context uses credentials kept encrypted in
' user settings by StoreCredentials and RetrieveCredentials, or comes from a login form when none
' are stored or they fail. Freshness is judged by comparing the server's last-modified time with
' the local file's last write time, both in UTC, and failures inside the retried work end in
' message boxes rather than in exceptions reaching the caller.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography

Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.SharePoint.Client
Imports Microsoft.Win32
Imports System.Threading

Public Class TemplateFileManager

    ''' <summary>
    ''' Shared by all calls and set only by IsProjectOnlineConnected in this class; once it is
    ''' non-empty nothing here clears it, so later connection checks return True at once.
    ''' </summary>
    Private Shared SharePointSiteUrl As String
    Private Const SharePointLibraryName As String = "Shared Documents"
    Private Const CustomSolutionsFileName As String = "CustomSolutions.xml"
    ''' <summary>
    ''' Each retried operation runs at most three times with a 2000 ms pause between attempts, so
    ''' there are at most two pauses, 4 seconds in all, before the final error.
    ''' </summary>
    Private Const MaxRetryAttempts As Integer = 3
    ''' <summary>
    ''' The same delay also spaces the writability polls in CheckOutFile.
    ''' </summary>
    Private Const RetryDelayMilliseconds As Integer = 2000

    ''' <summary>
    ''' Tries the stored credentials first and falls back to the login form. It returns Nothing only
    ''' when the user answers No after an unexpected error, or when the login-form credentials fail,
    ''' and it throws when the login is cancelled or the registry key is missing.
    ''' </summary>
    Private Shared Function GetSharePointContext() As ClientContext
        ' ServicePointManager is process-wide, so this protocol choice also applies to every later
        ' connection made by the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        Dim credentials = RetrieveCredentials()
        Dim UserName As String
        Dim securePassword As SecureString

        If credentials IsNot Nothing Then
            UserName = credentials.Item1
            securePassword = credentials.Item2

            Try


                Dim ctx = New ClientContext(SharePointSiteUrl)
                ctx.Credentials = New SharePointOnlineCredentials(UserName, securePassword)
                ' ExecuteQuery with nothing loaded is just a round trip that proves the stored
                ' credentials still work before the context is returned.
                ctx.ExecuteQuery()
                Return ctx
            Catch ex As ClientRequestException
                ' An authentication failure does not return; control falls through to the login
                ' form below.
                MessageBox.Show("Authentication failed. Please re-enter your credentials.", "Authentication Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                ' Yes also falls through to the login form; only No gives up with Nothing.
                Dim result = MessageBox.Show("An unexpected error occurred: " & ex.Message & vbCr & " Would you like to retry your credentials?", "Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                If result = DialogResult.No Then
                    Return Nothing
                End If
            End Try
        End If

        ' Reached when nothing is stored, when the stored credentials failed, or after Yes above.
        Using loginForm As New LoginForm()
            If loginForm.ShowDialog() = DialogResult.OK Then
                ' Use the collected securePassword and UserName to establish the SharePoint context
                securePassword = loginForm.SecurePassword
                ' The password comes from the form but the user name comes from the current user's
                ' registry value EM; a missing key throws, and ExecuteWithRetry counts that as a
                ' failed attempt.
                Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Ralrirex\IBPM", False)
                    If regKey IsNot Nothing Then
                        UserName = regKey.GetValue("EM", Nothing)?.ToString()
                    Else
                        Throw New InvalidOperationException("Username does not exist in registry!")
                    End If
                End Using

                ' Store credentials securely
                TemplateFileManager.StoreCredentials(UserName, securePassword)

                ' The credentials are stored before this check runs, so the next call tries them
                ' first whether or not they work.
                Dim ctx1 = New ClientContext(SharePointSiteUrl)
                ctx1.Credentials = New SharePointOnlineCredentials(UserName, securePassword)

                Try
                    ctx1.ExecuteQuery()
                    Return ctx1
                Catch ex As Exception
                    MessageBox.Show("An unexpected error occurred: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End Try
            Else
                ' Cancelling throws; inside ExecuteWithRetry that counts as a failed attempt, so
                ' the form can appear up to three times before the final error.
                Throw New InvalidOperationException("User cancelled the login.")
            End If
        End Using

    End Function
    ''' <summary>
    ''' Returns True at once when a site URL is cached. Otherwise it reads the profile count, caches
    ''' the server URL of Add_dev_item.MyProject when that is set, and answers whether more than one
    ''' profile exists. With 2 profiles it returns True; with 1 it returns False even though the URL
    ''' was just cached, and the next call then returns True.
    ''' </summary>
    Public Shared Function IsProjectOnlineConnected() As Boolean
        Try
            If Not String.IsNullOrEmpty(TemplateFileManager.SharePointSiteUrl) Then
                Return True
            End If

            ' A missing object anywhere in this chain raises NullReferenceException, which the
            ' handler below turns into False.
            Dim profileCount = Globals.ThisAddIn.Application.Profiles.Count
            If Add_dev_item.MyProject IsNot Nothing Then
                Try
                    TemplateFileManager.SharePointSiteUrl = Add_dev_item.MyProject.ServerURL.ToString()
                Catch ex As Exception
                    If Globals.ThisAddIn.Gdebug = True Then
                        MessageBox.Show("Error getting server URL: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' A failing URL lookup returns False without consulting the profile count.
                    Return False
                End Try
            End If

            Return profileCount > 1
        Catch ex As NullReferenceException
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("Null reference error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        Catch ex As Exception
            If Globals.ThisAddIn.Gdebug = True Then
                MessageBox.Show("Unexpected error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refreshes the local copy when the server copy is newer, takes a fresh check-out, and then
    ''' waits until the local file can be opened for writing, warning with the holder's name if it
    ''' never can.
    ''' </summary>
    Public Shared Sub CheckOutFile()
        If Not IsProjectOnlineConnected() Then
            MessageBox.Show("No Project Online connection available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If Globals.ThisAddIn.Gdebug = True Then
            MessageBox.Show("MyProject server Url : " & Add_dev_item.MyProject.ServerURL.ToString())
        End If
        ExecuteWithRetry(Sub()
                             Using siteContext As ClientContext = GetSharePointContext()
                                 If siteContext Is Nothing Then
                                     MessageBox.Show("Failed to establish SharePoint context.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                     Return
                                 End If

                                 Dim web As Web = siteContext.Web
                                 Dim list As List = web.Lists.GetByTitle(SharePointLibraryName)
                                 Dim spFile As Microsoft.SharePoint.Client.File = list.RootFolder.Files.GetByUrl(CustomSolutionsFileName)
                                 ' Only these two properties are requested; CheckedOutByUser is
                                 ' loaded later, and only when the warning needs it.
                                 siteContext.Load(spFile, Function(f) f.TimeLastModified, Function(f) f.CheckOutType)
                                 siteContext.ExecuteQuery()

                                 Dim localFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, CustomSolutionsFileName)
                                 If System.IO.File.Exists(localFilePath) Then
                                     Dim localLastWriteTimeUtc As DateTime = System.IO.File.GetLastWriteTimeUtc(localFilePath)
                                     Dim serverLastWriteTimeUtc As DateTime = spFile.TimeLastModified.ToUniversalTime()

                                     ' Only a strictly newer server time triggers a download;
                                     ' equal or older times keep the local copy.
                                     If serverLastWriteTimeUtc > localLastWriteTimeUtc Then
                                         ' DownloadFile opens its own context and retry loop and
                                         ' repeats its own timestamp check, moving the old copy to
                                         ' a backup name.
                                         DownloadFile()
                                     End If
                                 Else
                                     DownloadFile()
                                 End If

                                 ' A check-out held by anyone is undone first, discarding that
                                 ' check-out, so the CheckOut below always starts from a
                                 ' checked-in file.
                                 If spFile.CheckOutType <> CheckOutType.None Then
                                     spFile.UndoCheckOut()
                                     siteContext.ExecuteQuery()
                                 End If
                                 spFile.CheckOut()
                                 siteContext.ExecuteQuery()

                                 ' Retry logic to verify file is checked out and writable
                                 Dim retryCount As Integer = 5

                                 ' Up to five tries, with a 2000 ms pause after each of the first
                                 ' four, so about 8 seconds of waiting before the warning.
                                 For i As Integer = 1 To retryCount
                                     If IsFileWritable(localFilePath) Then
                                         If Globals.ThisAddIn.Gdebug = True Then
                                             MessageBox.Show("File is checked out after retries: " & i, "File Checked Out", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                         End If
                                         Exit For
                                     Else
                                         If i = retryCount Then
                                             ' CheckedOutByUser is fetched only here, to name the
                                             ' holder in the warning.
                                             siteContext.Load(spFile.CheckedOutByUser)
                                             siteContext.ExecuteQuery()
                                             MessageBox.Show("The file is not writable after multiple attempts." & vbCr &
                             " Please check out the file from SharePoint before making changes." & vbCr &
                             "It may be checked out to: " & spFile.CheckedOutByUser.Title, "File Not Writable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                             ' Return leaves the lambda normally, so
                                             ' ExecuteWithRetry treats this as success and does
                                             ' not retry.
                                             Return
                                         End If
                                         Thread.Sleep(RetryDelayMilliseconds)
                                     End If
                                 Next
                             End Using
                         End Sub, "CheckOutFile")
    End Sub

    ''' <summary>
    ''' Opens and at once closes the file for reading and writing. IOException, which includes a
    ''' missing file and a lock held by another process, gives False, while other exceptions such as
    ''' UnauthorizedAccessException reach the caller.
    ''' </summary>
    Private Shared Function IsFileWritable(filePath As String) As Boolean
        Try
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite)
            End Using
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the local file and then checks it in as a major version when it is checked out. The
    ''' comment names the component, for example "Checked in by application with change to Foo
    ''' having ID: 12", or a fixed text in admin mode.
    ''' </summary>
    Public Shared Sub CheckInFile(myComponentName As String, myComponentID As Integer)
        If IsProjectOnlineConnected() = False Then
            MessageBox.Show("No Project Online connection available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ExecuteWithRetry(Sub()
                             Using siteContext As ClientContext = GetSharePointContext()
                                 If siteContext Is Nothing Then
                                     MessageBox.Show("Failed to establish SharePoint context.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                     Return
                                 End If

                                 Dim web = siteContext.Web
                                 Dim list As List = web.Lists.GetByTitle(SharePointLibraryName)
                                 Dim spFile As Microsoft.SharePoint.Client.File = list.RootFolder.Files.GetByUrl(CustomSolutionsFileName)
                                 ' The check-out state is read before the upload, so the decision
                                 ' below reflects the file as it was before this call's changes.
                                 siteContext.Load(spFile, Function(f) f.CheckOutType)
                                 siteContext.ExecuteQuery()
                                 ' The upload comes first so that the checked-in version holds the
                                 ' local changes. If the file is not checked out, the upload still
                                 ' happens but no check-in follows; a failed upload (already shown)
                                 ' leaves the file checked out.
                                 If Not UploadFile() Then Return
                                 If spFile.CheckOutType <> CheckOutType.None Then
                                     If Not Globals.ThisAddIn.AdminMode Then
                                         spFile.CheckIn("Checked in by application with change to " & myComponentName &
                                                     " having ID: " & myComponentID, CheckinType.MajorCheckIn)
                                     Else
                                         ' Check in the file after bulk changes if in admin mode
                                         spFile.CheckIn("Checked in by application in admin mode for bulk changes", CheckinType.MajorCheckIn)
                                     End If
                                     ' CheckIn only queues the request; this round trip sends it
                                     ' to the server.
                                     siteContext.ExecuteQuery()
                                 End If
                             End Using
                         End Sub, "CheckInFile")
    End Sub

    ''' <summary>
    ''' True when there is no local copy or the server copy is strictly newer. False when the times
    ''' are equal or the server is older, when no context can be made, or after all three attempts
    ''' fail, since the generic ExecuteWithRetry then returns the Boolean default.
    ''' </summary>
    Public Shared Function IsFileUpdated() As Boolean
        If Not IsProjectOnlineConnected() Then
            MessageBox.Show("No Project Online connection available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return ExecuteWithRetry(Function() As Boolean
                                    Using siteContext As ClientContext = GetSharePointContext()
                                        If siteContext Is Nothing Then
                                            MessageBox.Show("Failed to establish SharePoint context.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Return False
                                        End If

                                        Dim web As Web = siteContext.Web
                                        Dim list As List = web.Lists.GetByTitle(SharePointLibraryName)
                                        Dim spFile As Microsoft.SharePoint.Client.File = list.RootFolder.Files.GetByUrl(CustomSolutionsFileName)
                                        siteContext.Load(spFile, Function(f) f.TimeLastModified)
                                        siteContext.ExecuteQuery()

                                        Dim localFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, CustomSolutionsFileName)
                                        If System.IO.File.Exists(localFilePath) Then
                                            Dim localLastWriteTimeUtc As DateTime = System.IO.File.GetLastWriteTimeUtc(localFilePath)
                                            Dim serverLastWriteTimeUtc As DateTime = spFile.TimeLastModified.ToUniversalTime()

                                            Return serverLastWriteTimeUtc > localLastWriteTimeUtc
                                        Else
                                            Return True
                                        End If
                                    End Using
                                End Function, "IsFileUpdated")
    End Function

    ''' <summary>
    ''' Replaces the local copy with the server file unless both last-modified times match exactly;
    ''' an existing copy is first moved to an unused backup name in the same folder.
    ''' </summary>
    Public Shared Sub DownloadFile()
        If Not IsProjectOnlineConnected() Then
            MessageBox.Show("No Project Online connection available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ExecuteWithRetry(Sub()
                             Using siteContext As ClientContext = GetSharePointContext()
                                 If siteContext Is Nothing Then
                                     MessageBox.Show("Failed to establish SharePoint context.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                     Return
                                 End If

                                 Dim web As Web = siteContext.Web
                                 Dim list As List = web.Lists.GetByTitle(SharePointLibraryName)
                                 Dim spFile As Microsoft.SharePoint.Client.File = list.RootFolder.Files.GetByUrl(CustomSolutionsFileName)
                                 siteContext.Load(spFile, Function(f) f.TimeLastModified, Function(f) f.ServerRelativeUrl)
                                 siteContext.ExecuteQuery()

                                 Dim localFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, CustomSolutionsFileName)
                                 If System.IO.File.Exists(localFilePath) Then
                                     Dim localLastWriteTimeUtc As DateTime = System.IO.File.GetLastWriteTimeUtc(localFilePath)
                                     Dim serverLastWriteTimeUtc As DateTime = spFile.TimeLastModified.ToUniversalTime()

                                     If serverLastWriteTimeUtc = localLastWriteTimeUtc Then
                                         ' Exit Sub ends only the lambda, which ExecuteWithRetry
                                         ' counts as success.
                                         Exit Sub
                                     End If
                                     Dim backupFilePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "Backup_CustomSolutions.xml")
                                     Dim counter As Integer = 1

                                     ' If Backup_CustomSolutions.xml exists, the loop tries
                                     ' Backup_1_CustomSolutions.xml, then
                                     ' Backup_2_CustomSolutions.xml, and so on, stopping at the
                                     ' first unused name, so existing backups are never
                                     ' overwritten.
                                     While System.IO.File.Exists(backupFilePath)
                                         backupFilePath = Path.Combine(Globals.ThisAddIn.WorkingFolder, $"Backup_{counter}_{CustomSolutionsFileName}")
                                         counter += 1
                                     End While

                                     ' Moving rather than copying frees the path for the new file
                                     ' and keeps the old content under the backup name.
                                     System.IO.File.Move(localFilePath, backupFilePath)

                                 End If

                                 ' OpenBinaryDirect needs the server-relative URL, which is why
                                 ' that property was loaded above.
                                 Dim fileInfo As FileInformation = Microsoft.SharePoint.Client.File.OpenBinaryDirect(siteContext, spFile.ServerRelativeUrl)

                                 ' FileMode.Create creates the file or truncates an existing one.
                                 Using newFileStream As New FileStream(localFilePath, FileMode.Create)
                                     fileInfo.Stream.CopyTo(newFileStream)
                                 End Using
                             End Using
                         End Sub, "DownloadFile")
    End Sub

    ''' <summary>
    ''' Replaces the whole server file with the local bytes. A missing local file makes ReadAllBytes
    ''' throw, which counts as a failed attempt. Returns whether the upload was made.
    ''' </summary>
    Public Shared Function UploadFile() As Boolean
        If Not IsProjectOnlineConnected() Then
            MessageBox.Show("No Project Online connection available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return ExecuteWithRetry(Function() As Boolean
                             Using siteContext As ClientContext = GetSharePointContext()
                                 If siteContext Is Nothing Then
                                     MessageBox.Show("Failed to establish SharePoint context.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                     Return False
                                 End If

                                 Dim web As Web = siteContext.Web
                                 Dim list As List = web.Lists.GetByTitle(SharePointLibraryName)
                                 Dim fileInfo As New FileCreationInformation()
                                 Dim filePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, CustomSolutionsFileName)
                                 fileInfo.Content = System.IO.File.ReadAllBytes(filePath)
                                 fileInfo.Url = CustomSolutionsFileName
                                 ' Overwrite lets Add replace the file of the same name in the
                                 ' library root instead of failing.
                                 fileInfo.Overwrite = True
                                 Dim uploadedFile As Microsoft.SharePoint.Client.File = list.RootFolder.Files.Add(fileInfo)
                                 siteContext.Load(uploadedFile)
                                 ' Nothing reaches the server until this ExecuteQuery; an
                                 ' exception here leads to another attempt, and after three
                                 ' failures the result is the Boolean default, False.
                                 siteContext.ExecuteQuery()
                                 Return True
                             End Using
                         End Function, "UploadFile")
    End Function

    ''' <summary>
    ''' Once IsProjectOnlineConnected has cached the site URL, a URL that differs from the last
    ''' saved one forces a download and saves the new URL. Otherwise the file is downloaded only
    ''' when IsFileUpdated reports a newer server copy.
    ''' </summary>
    Public Shared Sub ManageCustomSolutionsFile()
        If Not IsProjectOnlineConnected() Then
            MessageBox.Show("No Project Online connection available.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim currentServerUrl As String = My.Settings.LastServerUrl

        ' Check if the server URL has changed
        If SharePointSiteUrl <> currentServerUrl Then
            MessageBox.Show("Server URL has changed. Downloading the latest file.", "Server URL Changed", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' DownloadFile shows its own errors and does not throw, so the new URL is saved
            ' whatever the outcome; DownloadFile still skips the download when the timestamps
            ' match.
            TemplateFileManager.DownloadFile()
            ' Update the stored server URL
            My.Settings.LastServerUrl = SharePointSiteUrl
            My.Settings.Save()
        Else
            If TemplateFileManager.IsFileUpdated() Then
                TemplateFileManager.DownloadFile()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the action up to MaxRetryAttempts times. Any exception counts as a failed attempt, and
    ''' a normal return, including an early Return inside the lambda, ends the loop. Per-attempt
    ''' messages show only in debug mode and the final failure always shows; nothing is rethrown.
    ''' </summary>
    Private Shared Sub ExecuteWithRetry(action As Action, operationName As String)
        Dim retries As Integer = 0
        While retries < MaxRetryAttempts
            Try
                action.Invoke()
                Return ' Exit the loop if successful
            Catch ex As Exception
                retries += 1
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show($"Retry {retries} for {operationName} due to error: {ex.Message}", "Retry", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                If retries >= MaxRetryAttempts Then
                    MessageBox.Show($"Operation {operationName} failed after multiple attempts: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Thread.Sleep(RetryDelayMilliseconds) ' Wait before retrying
            End Try
        End While
    End Sub

    ''' <summary>
    ''' The same loop for work that returns a value; after the last failure it yields Nothing, the
    ''' default of T, so a Boolean caller sees False.
    ''' </summary>
    Private Shared Function ExecuteWithRetry(Of T)(func As Func(Of T), operationName As String) As T
        Dim retries As Integer = 0
        While retries < MaxRetryAttempts
            Try
                Return func.Invoke()
            Catch ex As Exception
                retries += 1
                If Globals.ThisAddIn.Gdebug = True Then
                    MessageBox.Show($"Retry {retries} for {operationName} due to error: {ex.Message}", "Retry", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                If retries >= MaxRetryAttempts Then
                    MessageBox.Show($"Operation {operationName} failed after multiple attempts: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return Nothing
                End If
                Thread.Sleep(RetryDelayMilliseconds) ' Wait before retrying
            End Try
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Encrypts the user name and password with DPAPI in current-user scope, so only the same
    ''' Windows user can decrypt them, and keeps the results as Base64 text in the SPU and SPP
    ''' settings that RetrieveCredentials reads.
    ''' </summary>
    Public Shared Sub StoreCredentials(username As String, securePassword As SecureString)
        Dim encryptedUsername = Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(username), Nothing, DataProtectionScope.CurrentUser))
        Dim passwordBSTR = Marshal.SecureStringToBSTR(securePassword)
        ' The BSTR holds UTF-16 text with two bytes per character, so a 4-character password needs
        ' an 8-byte buffer, indices 0 to 7.
        Dim passwordBytes(securePassword.Length * 2 - 1) As Byte

        Marshal.Copy(passwordBSTR, passwordBytes, 0, passwordBytes.Length)
        ' Zeroes and frees the unmanaged copy as soon as the bytes have been copied out.
        Marshal.ZeroFreeBSTR(passwordBSTR)

        passwordBytes = passwordBytes.Where(Function(b) b <> 0).ToArray() ' Remove null bytes

        Dim encryptedPassword = Convert.ToBase64String(ProtectedData.Protect(passwordBytes, Nothing, DataProtectionScope.CurrentUser))

        My.Settings.SPU = encryptedUsername
        My.Settings.SPP = encryptedPassword
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Returns Nothing when either setting is empty, which sends GetSharePointContext straight to
    ''' the login form. Unprotect throws CryptographicException for data it cannot decrypt, such as
    ''' data protected by another Windows user, and neither this method nor GetSharePointContext
    ''' catches it.
    ''' </summary>
    Public Shared Function RetrieveCredentials() As Tuple(Of String, SecureString)
        Dim encryptedUsername = My.Settings.SPU
        Dim encryptedPassword = My.Settings.SPP

        If String.IsNullOrEmpty(encryptedUsername) OrElse String.IsNullOrEmpty(encryptedPassword) Then
            Return Nothing
        End If

        Dim username As String = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(encryptedUsername), Nothing, DataProtectionScope.CurrentUser))
        Dim passwordBytes As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(encryptedPassword), Nothing, DataProtectionScope.CurrentUser)

        passwordBytes = passwordBytes.Where(Function(b) b <> 0).ToArray() ' Remove any null bytes
        Dim securePassword As New SecureString()

        For Each b As Byte In passwordBytes
            ' Each remaining byte becomes one character.
            securePassword.AppendChar(ChrW(b))
        Next

        ' Read-only, so the returned password cannot be changed by whoever receives it.
        securePassword.MakeReadOnly()

        Return Tuple.Create(username, securePassword)
    End Function


End Class
