Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports Microsoft.Win32
Imports Microsoft.Office.Tools


<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' Only StartSubscription sets the start date. The end date is overwritten from the registry on
    ''' every IsSubscriptionActive call, so the stored value, not the in-memory one, decides
    ''' activity.
    ''' </summary>
    Private subscriptionStartDate, subscriptionEndDate As Date
    ''' <summary>
    ''' Written by StartSubscription, IsSubscriptionActive and AcceptEula (on No), and by startup
    ''' when the user declines renewal. Each IsSubscriptionActive call recomputes it from the stored
    ''' end date.
    ''' </summary>
    Public subscriptionActive As Boolean
    ''' <summary>
    ''' The constructor fills it from the registry or a folder dialog. CopyResource combines it with
    ''' file names, so it must be set before any CopyResource call.
    ''' </summary>
    Public WorkingFolder As String
    Public CustomSolutionValues As CustomSolution = New GarbeBex.CustomSolution
    Public DontAsk As Boolean = False
    Public Gdebug As Boolean = False
    Public AdminMode As Boolean = False
    ''' <summary>
    ''' Subkey under HKEY_CURRENT_USER that holds the values "WorkingFolder", "EM" (the email
    ''' entered at renewal) and "ED" (the encrypted subscription end date).
    ''' </summary>
    Private Const registryKeyPath As String = "Software\Ralrirex\IBPM"
    ''' <summary>
    ''' Built at run time from the executing assembly's full display name, with null characters
    ''' replaced and the result percent-escaped. EncryptString and DecryptString both use it, so a
    ''' stored "ED" value only decrypts while the assembly identity stays the same.
    ''' </summary>
    Private encryptionKey As String = Uri.EscapeDataString(System.Reflection.Assembly.GetExecutingAssembly.ToString.Replace(vbNullChar, "IBPM"))
    ''' <summary>
    ''' ProcessPayment posts its form data to this address.
    ''' </summary>
    Private Const paymentGatewayUrl As String = "https://subscriptions.example/ibpm/test.php"

    ''' <summary>
    ''' Assigned in Initialize through GetHostItem. Startup code reads it through
    ''' Globals.ThisAddIn.Application.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerBrowsableAttribute(Global.System.Diagnostics.DebuggerBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")> _
    Friend WithEvents Application As Microsoft.Office.Interop.MSProject.Application

    ''' <summary>
    ''' The end date is one calendar month after now. AddMonths clamps to the last day of a shorter
    ''' month, so a start on the 31st ends on the 30th, 29th or 28th. The date is persisted
    ''' encrypted so that later IsSubscriptionActive calls see it.
    ''' </summary>
    Public Sub StartSubscription()
        subscriptionStartDate = Now
        subscriptionEndDate = subscriptionStartDate.AddMonths(1)
        subscriptionActive = True
        SaveSubscriptionEndDate(subscriptionEndDate)
    End Sub

    ''' <summary>
    ''' Active means the current time is not after the stored end date; equality still counts as
    ''' active. With no stored value, GetSubscriptionEndDate returns Date.MinValue, so any current
    ''' time is later and the result is False.
    ''' </summary>
    Public Function IsSubscriptionActive() As Boolean
        subscriptionEndDate = GetSubscriptionEndDate()
        If Date.Compare(Now, subscriptionEndDate) > 0 Then
            subscriptionActive = False
        Else
            subscriptionActive = True
        End If
        Return subscriptionActive
    End Function

    ''' <summary>
    ''' Opens the EULA file through the shell, minimizes and then restores the project window with a
    ''' two-second pause between, and asks Yes/No. A failure to open the file only shows an error
    ''' and the question is still asked. On No it clears subscriptionActive and returns False, which
    ''' makes ProcessPayment stop before any network request.
    ''' </summary>
    Private Function AcceptEula() As Boolean
        'Eula acknowledgement
        'Open the eula link
        Dim info As Assembly = Assembly.GetExecutingAssembly()
        Dim version As String = VersionHelper.GetPublishVersion()
        Dim name As String = info.GetName().Name
        Dim domain = Environment.UserDomainName
        ' The path is relative to the application base directory, not to WorkingFolder.
        Dim eulaPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "EULA.txt")
        Try
            Process.Start(eulaPath, 2)
        Catch ex As Exception
            MessageBox.Show("An error occurred while opening the EULA document: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' msProjectApp is assigned in the startup renewal branch before ProcessPayment calls this
        ' method, so it is set on that path.
        msProjectApp.AppMinimize()
        Sleep(2000)
        msProjectApp.AppRestore()
        ' vbCr separates the lines of the prompt. The full EULA path is shown so the user can open
        ' the file by hand if the shell launch failed.
        Dim fixDialog = MessageBox.Show("You are using IBPM" & vbCr & "Version: " & version & vbCr & vbCr & "Do you agree to our EULA?" & vbCr & "EULA: " & eulaPath, "EULA", MessageBoxButtons.YesNo)

        If fixDialog = DialogResult.No Then
            subscriptionActive = False
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' The round-trip "o" format keeps full tick precision and the date's kind, so
    ''' DateTime.TryParse in GetSubscriptionEndDate reads back the same instant. CreateSubKey opens
    ''' the key if it exists or creates it.
    ''' </summary>
    Private Sub SaveSubscriptionEndDate(ByVal endDate As DateTime)
        Dim encryptedDateString = EncryptString(endDate.ToString("o"), encryptionKey)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKeyPath)
            key.SetValue("ED", encryptedDateString)
        End Using
    End Sub

    ''' <summary>
    ''' Three outcomes. A decrypted parseable string yields that date. An unparseable one shows a
    ''' message and yields today at midnight, which counts as expired for the rest of the day. A
    ''' missing key or empty "ED" yields Nothing.
    ''' </summary>
    Private Function GetSubscriptionEndDate() As DateTime
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(registryKeyPath)
            If key IsNot Nothing Then
                ' The String.Empty default keeps ToString from running on Nothing when the value
                ' is absent.
                Dim encryptedEndDate As String = key.GetValue("ED", String.Empty).ToString()
                If Not String.IsNullOrEmpty(encryptedEndDate) Then
                    Dim decryptedDateString As String = DecryptString(encryptedEndDate, encryptionKey)
                    Dim storedEndDate As DateTime
                    ' DecryptString's failure results ("" and "An error occurred") never parse as
                    ' dates, so any decryption failure also lands in the invalid-format branch.
                    If DateTime.TryParse(decryptedDateString, storedEndDate) Then
                        Return storedEndDate
                    Else
                        MessageBox.Show("Invalid date format in the registry")
                        Return Date.Today
                    End If
                End If
            End If
        End Using
        ' Nothing for a DateTime is Date.MinValue, which IsSubscriptionActive treats as expired.
        Return Nothing
    End Function

    ''' <summary>
    ''' Output is Base64 of the IV followed by the ciphertext. The key is the UTF-8 bytes of the key
    ''' string, padded with zero bytes or truncated to KeySize/8 bytes (32 for the default 256-bit
    ''' AES key), so any key string length is accepted.
    ''' </summary>
    Private Function EncryptString(ByVal plainText As String, ByVal key As String) As String
        Using aesAlg As Aes = Aes.Create()
            Dim keyBytes = Encoding.UTF8.GetBytes(key)
            Array.Resize(keyBytes, aesAlg.KeySize \ 8) ' Ensure the key is the correct size
            aesAlg.Key = keyBytes
            ' A fresh random IV per call means the same date encrypts to a different string each
            ' time. The IV is stored in front of the data so DecryptString can recover it.
            aesAlg.GenerateIV() ' Generate a random Initialization Vector
            Dim iv = aesAlg.IV
            Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, iv)
                Using ms As New MemoryStream()
                    ms.Write(iv, 0, iv.Length) ' Write the IV to the memory stream
                    ' Disposing the CryptoStream writes the final padded block. That is why
                    ' ms.ToArray runs after the inner Using blocks close; MemoryStream.ToArray
                    ' still works after the stream is closed.
                    Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                        Using sw As New StreamWriter(cs)
                            sw.Write(plainText)
                        End Using
                    End Using
                    Return Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Mirrors EncryptString: the first BlockSize/8 bytes are the IV, the rest is ciphertext. A
    ''' wrong key or corrupt padding returns "". Bad Base64 or data shorter than the IV returns "An
    ''' error occurred".
    ''' </summary>
    Private Function DecryptString(ByVal encryptedText As String, ByVal key As String) As String
        Try
            Dim encryptedData = Convert.FromBase64String(encryptedText)
            Using aesAlg As Aes = Aes.Create()
                Dim keyBytes = Encoding.UTF8.GetBytes(key)
                Array.Resize(keyBytes, aesAlg.KeySize \ 8) ' Ensure the key is the correct size
                aesAlg.Key = keyBytes
                ' A VB array bound is the upper index, so 128\8 - 1 = 15 gives the 16 bytes of an
                ' AES block.
                Dim iv(aesAlg.BlockSize \ 8 - 1) As Byte
                Array.Copy(encryptedData, iv, iv.Length) ' Extract the IV from the beginning of the encrypted data
                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, iv)
                    ' Reads only the segment after the IV, without copying the array.
                    Using ms As New MemoryStream(encryptedData, iv.Length, encryptedData.Length - iv.Length)
                        Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                            Using sr As New StreamReader(cs)
                                Return sr.ReadToEnd()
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
    ''' Produces lowercase hexadecimal, two characters per byte. An MD5 hash has 16 bytes, so the
    ''' result is 32 characters; a byte of 10 becomes "0a".
    ''' </summary>
    Private Function ComputeMD5Hash(ByVal input As String) As String
        Using md5Hasher As MD5 = MD5.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = md5Hasher.ComputeHash(inputBytes)
            Dim sb As New StringBuilder()
            For Each hashByte As Byte In hashBytes
                sb.Append(hashByte.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Runs after the constructor, which normally has already set WorkingFolder, so the registry
    ''' and dialog block only runs when it is still empty. Afterwards the method loops over
    ''' subscription checks, attaches the active project and makes sure the default resource files
    ''' exist.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Dim refreshSubscription As Boolean = False
        ' Retrieve or set the working folder
        If String.IsNullOrEmpty(WorkingFolder) Then
            ' Opened writable so that SetValue can store a folder chosen in the dialog.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryKeyPath, True)
                If key IsNot Nothing Then
                    WorkingFolder = key.GetValue("WorkingFolder", String.Empty).ToString()
                    If String.IsNullOrEmpty(WorkingFolder) Then
                        ' Registry value is not set; this should not happen in the flow
                        Using folderDialog As New FolderBrowserDialog()
                            folderDialog.Description = "Select the working folder for the add-in"
                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                WorkingFolder = folderDialog.SelectedPath
                                key.SetValue("WorkingFolder", WorkingFolder)
                            Else
                                ' Cancelling the dialog aborts startup with this exception.
                                Throw New InvalidOperationException("Working folder must be selected to continue.")
                            End If
                        End Using
                    End If
                Else
                    ' Registry key does not exist; create it and prompt for working folder
                    Using newKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
                        Using folderDialog As New FolderBrowserDialog()
                            folderDialog.Description = "Select the working folder for the add-in"
                            If folderDialog.ShowDialog() = DialogResult.OK Then
                                WorkingFolder = folderDialog.SelectedPath
                                newKey.SetValue("WorkingFolder", WorkingFolder)
                            Else
                                Throw New InvalidOperationException("Working folder must be selected to continue.")
                            End If
                        End Using
                    End Using
                End If
            End Using
        End If

        ' Check and handle subscription
        While True
            ' When active, control falls through to Exit While. When expired and the user answers
            ' Yes, an email is collected, a payment request is sent and waited for, and the loop
            ' repeats the check. It keeps repeating until the stored end date is in the future or
            ' the user answers No.
            If IsSubscriptionActive() Then
            Else
                MessageBox.Show("Subscription has expired.")
                Dim result = MessageBox.Show("Do you want to renew the subscription?", "Subscription Expired", MessageBoxButtons.YesNo)
                If result = DialogResult.Yes Then
                    ' Once True, the No branch below no longer assigns subscriptionActive. It
                    ' keeps the False that the latest IsSubscriptionActive call set.
                    refreshSubscription = True
                    Dim info As Assembly = Assembly.GetExecutingAssembly()
                    Dim version As String = VersionHelper.GetPublishVersion()
                    Dim name As String = info.GetName().Name
                    Dim user = Environment.UserName
                    user = user.ToLower()
                    ' Set here because AcceptEula, reached through ProcessPayment, minimizes and
                    ' restores this window.
                    msProjectApp = Globals.ThisAddIn.Application
                    Dim email As String
                    Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryKeyPath, True)
                        If key IsNot Nothing Then
                            ' The null-conditional call gives Nothing when "EM" is missing, which
                            ' selects the first-entry branch.
                            Dim emailOnRegistry As String = key.GetValue("EM", Nothing)?.ToString()
                            If emailOnRegistry IsNot Nothing Then
                                MessageBox.Show("The email address is already set to: " & emailOnRegistry)
                                email = emailOnRegistry
                                result = MessageBox.Show("Would you like to change the email address?", "Subscription Request", MessageBoxButtons.YesNo)
                                If result = DialogResult.Yes Then
                                    ' InputBox returns "" on Cancel. Like any text without "@",
                                    ' that restarts the loop at the expiry message instead of
                                    ' saving.
                                    email = InputBox("please enter your email address to proceed", "Subscription Request", 1)
                                    If Not email.Contains("@") Then Continue While
                                    key.SetValue("EM", email)
                                End If
                            Else
                                email = InputBox("please enter your email address to proceed", "Subscription Request", 1)
                                If Not email.Contains("@") Then Continue While
                                key.SetValue("EM", email)
                            End If
                        Else
                            email = InputBox("please enter your email address to proceed", "Subscription Request", 1)
                            If Not email.Contains("@") Then Continue While
                            Using newKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
                                newKey.SetValue("EM", email)
                            End Using
                        End If
                    End Using

                    Dim domain As String = Environment.UserDomainName
                    MessageBox.Show("Processing subscription request for user: " & user)
                    Dim versionsParts As String() = version.Split("."c)
                    Dim versionNumbers As String = versionsParts(0)
                    Dim versionNumbersWithZeros As String = versionNumbers & ".0.0.0"
                    'Process payment
                    Dim paymentTask As Task(Of Boolean) = ProcessPayment(info.ToString, email, domain, versionNumbersWithZeros, name)
                    ' Blocks until the request finishes; the Boolean result is not read. Success
                    ' is detected instead when the next loop pass re-reads the stored end date. An
                    ' exception in ProcessPayment surfaces here wrapped in an AggregateException.
                    paymentTask.Wait()
                    If refreshSubscription Then Continue While
                Else
                    ' Reached when the user declines renewal. The loop then exits with the
                    ' subscription left inactive.
                    If Not refreshSubscription Then subscriptionActive = False
                End If
            End If
            ' Reached when the subscription is active or renewal was declined.
            Exit While
        End While

        ' Initialize MyProject
        msProjectApp = Globals.ThisAddIn.Application
        ' ActiveProject can be Nothing when no project is open, so Activate is guarded with the
        ' null-conditional operator.
        MyProject = msProjectApp.ActiveProject
        MyProject?.Activate()

        ' Check for essential files
        CopyResource("CustomSolutions.xml")
        ' Runs again after the constructor's copy. CopyResource only writes files that are
        ' missing, so this only restores a file deleted in between.
        CopyResource("Component List.xlsx")
    End Sub

    ''' <summary>
    ''' No shutdown work is done.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

    End Sub
    ''' <summary>
    ''' Resolves WorkingFolder before host initialization, so the CopyResource calls at the end have
    ''' a folder. Cancelling the dialog throws, which stops the add-in from loading.
    ''' </summary>
    Public Sub New(factory As Microsoft.Office.Tools.Factory, serviceProvider As System.IServiceProvider, primaryCookie As String, identifier As String)
        MyBase.New(factory, serviceProvider, primaryCookie, identifier)

        Dim folderKey As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryKeyPath, True)

        Try
            ' Check if the registry key exists and retrieve the working folder
            If folderKey IsNot Nothing Then
                ' The String.Empty default makes a missing value take the same path as an empty
                ' one.
                Dim selectedFolder As String = folderKey.GetValue("WorkingFolder", String.Empty).ToString()

                If String.IsNullOrEmpty(selectedFolder) Then
                    ' Prompt the user to select the working folder
                    Using folderDialog As New FolderBrowserDialog()
                        folderDialog.Description = "Select the working folder for the add-in"
                        If folderDialog.ShowDialog() = DialogResult.OK Then
                            selectedFolder = folderDialog.SelectedPath
                            ' Save the working folder to the registry
                            folderKey.SetValue("WorkingFolder", selectedFolder)
                        Else
                            ' If the user cancels, throw an exception to stop the add-in from loading
                            Throw New InvalidOperationException("Working folder must be selected to continue.")
                        End If
                    End Using
                End If

                WorkingFolder = selectedFolder
            Else
                ' Registry key does not exist; create it and prompt for working folder
                Using newKey As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
                    Using folderDialog As New FolderBrowserDialog()
                        folderDialog.Description = "Select the working folder for the add-in"
                        If folderDialog.ShowDialog() = DialogResult.OK Then
                            Dim selectedFolder As String = folderDialog.SelectedPath
                            newKey.SetValue("WorkingFolder", selectedFolder)
                            WorkingFolder = selectedFolder
                        Else
                            ' If the user cancels, throw an exception to stop the add-in from loading
                            Throw New InvalidOperationException("Working folder must be selected to continue.")
                        End If
                    End Using
                End Using
            End If
        Finally
            ' The key is disposed even when a dialog cancellation throws.
            If folderKey IsNot Nothing Then
                folderKey.Dispose()
            End If
        End Try

        ' Ensure essential resources are copied to the working folder
        CopyResource("CustomSolutions.xml")
        ' Both files must exist as embedded resources, or CopyResource throws and construction
        ' fails.
        CopyResource("Component List.xlsx")

    End Sub

    ''' <summary>
    ''' Copies an embedded resource only when the target file is missing, so user edits are never
    ''' overwritten. The manifest name is "GarbeBex." plus the file name, e.g. "GarbeBex.Component
    ''' List.xlsx". It returns True on both success paths and throws, listing the available names,
    ''' when the resource is absent.
    ''' </summary>
    Public Function CopyResource(resourceName As String) As Boolean
        ' Define the destination path for the resource
        Dim destinationPath = Path.Combine(WorkingFolder, resourceName)

        ' Check if the file already exists in the working folder
        If Not File.Exists(destinationPath) Then
            ' If not, copy the resource from the assembly
            MessageBox.Show("Copying default resource file: " & resourceName & " as it was not in the working folder!")
            Dim resourcePath As String = "GarbeBex." & resourceName

            Using resourceStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourcePath)
                If resourceStream IsNot Nothing Then
                    ' FileMode.Create would truncate an existing file, but this line is only
                    ' reached when File.Exists was False.
                    Using fileStream As New FileStream(destinationPath, FileMode.Create, FileAccess.Write)
                        resourceStream.CopyTo(fileStream)
                    End Using
                    Return True
                Else
                    ' List all available resources in the assembly
                    Dim availableResources = Assembly.GetExecutingAssembly().GetManifestResourceNames()

                    ' Throw an exception if the resource is not found and show available resources
                    Dim availableResourcesList As String = String.Join(", ", availableResources)
                    Throw New InvalidOperationException(String.Format("Resource file {0} not found. Available resources: {1}", resourceName, availableResourcesList))
                End If
            End Using
        End If

        ' File already exists
        Return True
    End Function


    ''' <summary>
    ''' Passes the fixed cookie "AddIn" and identifier "ThisAddIn" and stores the factory in
    ''' Globals. It does not resolve WorkingFolder, so when this constructor is used Startup has to
    ''' fill it.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.MSProject.Application)(GetType(Microsoft.Office.Interop.MSProject.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        InitializeCachedData()
        InitializeControls()
        InitializeComponents()
        InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' Raises the Startup event, which runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        ' BindToData runs between BeginInit and EndInit.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Cached data is only filled when a data host exists and its cache has been initialized.
        If (Not (Me.DataHost) Is Nothing) Then
            If Me.DataHost.IsCacheInitialized Then
                Me.DataHost.FillCachedData(Me)
            End If
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' This and the following helpers delegate to DataHost with this instance as the owner of
        ' the named member.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    ''' <summary>
    ''' Holds one lazily created instance per form, recreated once the previous one is disposed. If
    ''' a form's constructor throws, a message is shown and the getter returns the old disposed
    ''' instance, or Nothing on first use, so callers must handle both.
    ''' </summary>
    Friend Class MyForms
        Private Shared _addItemI As AddItem
        Public Shared ReadOnly Property AddItemI() As AddItem
            Get
                ' IsDisposed is checked because a closed form is disposed and cannot be shown
                ' again.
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


        Private Shared _itemAddFormI As ItemAddForm
        Public Shared ReadOnly Property ItemAddFormI() As ItemAddForm
            Get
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

        Private Shared _templateSelectionFormI As TemplateSelectionForm
        Public Shared ReadOnly Property TemplateSelectionFormI() As TemplateSelectionForm
            Get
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

        Private Shared _customSolutionEntryFormI As CustomSolutionEntryForm
        Public Shared ReadOnly Property CustomSolutionEntryFormI() As CustomSolutionEntryForm
            Get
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

        ''' <summary>
        ''' Follows the same lazy pattern as the other form properties.
        ''' </summary>
        Private Shared _itemTypeI As ItemType
        Public Shared ReadOnly Property ItemTypeI() As ItemType
            Get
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

    ''' <summary>
    ''' Sets the TLS protocols process-wide, requires EULA acceptance and posts the form. It then
    ''' reads the first &lt;result&gt; element anywhere in the XML reply and compares it as an
    ''' integer with a checksum of the user, domain, version and add-in name. On a match it starts a
    ''' one-month subscription and returns True; any other outcome returns False.
    ''' </summary>
    Private Async Function ProcessPayment(assemblyName As String, username As String, domain As String, version As String, addinname As String) As Task(Of Boolean)
        'Check if EULA has been accepted
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        If Not AcceptEula() Then Return False

        ' Prepare the form data to be sent
        Dim postData As New Dictionary(Of String, String) From {
            {"assembly", Uri.EscapeDataString(assemblyName)},
            {"user", Uri.EscapeDataString(username)},
            {"domain", Uri.EscapeDataString(domain)},
            {"description", Uri.EscapeDataString("Yearly Subscription")}
        }

        ' The values were already escaped with Uri.EscapeDataString, and FormUrlEncodedContent
        ' encodes them again, so the server decodes to the escaped text: an email "a@b" arrives as
        ' "a%40b".
        Dim content As FormUrlEncodedContent = New FormUrlEncodedContent(postData)

        ' Create an instance of HttpClient
        Using client As HttpClient = New HttpClient()
            ' A network failure throws out of the task, which the Wait in startup rethrows.
            Dim response As HttpResponseMessage = Await client.PostAsync(paymentGatewayUrl, content)

            ' Check the response
            If response.IsSuccessStatusCode Then
                Dim result As String = Await response.Content.ReadAsStringAsync()

                ' Parse XML result
                Dim xmlDoc As New XmlDocument()
                ' A body that is not valid XML makes LoadXml throw out of the task.
                xmlDoc.LoadXml(result)
                ' The XPath "//result" matches the first result element at any depth.
                Dim resultNode As XmlNode = xmlDoc.SelectSingleNode("//result")

                If resultNode IsNot Nothing Then
                    ' Compared below with the checksum.
                    Dim resultCode As String = resultNode.InnerText

                    ' Check the result code
                    ' Create the message string
                    Dim messageString As String = "user=" & username & "; domain=" & domain & "; version=" & version & "; addin=" & addinname

                    ' Convert the string to a byte array
                    Dim messageBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(messageString)

                    ' Sum the byte values of the encoded string
                    Dim asciiValueSum As Integer = messageBytes.Sum(Function(b) CInt(b))

                    ' The checksum is the sum of the UTF-16LE bytes, which for ASCII text equals
                    ' the sum of the character codes: "ab" gives bytes 97, 0, 98, 0 and sums to
                    ' 195. CInt throws on non-numeric text, ending the task with an exception.
                    If CInt(resultCode) = asciiValueSum Then
                        ' Success: The registration was checked with the remote server
                        StartSubscription()
                        ' StartSubscription has written the new end date, so the startup loop's
                        ' next check finds the subscription active.
                        Return True
                    Else
                        ' The registration was not accepted by the remote server
                        Return False
                    End If
                Else
                    ' The response does not contain a result node
                    Return False
                End If
            Else
                ' Error processing the payment
                Return False
            End If
        End Using
    End Function



End Class
