Imports Microsoft.Win32

''' <summary>
''' The add-in loaded once for the whole test run, through the host's own start path (ProjectHost.Start), as
''' Project loads it: VSTO allows one ThisAddIn per process. The working folder is a fresh temporary folder
''' that the user picked earlier (its registry value); the EULA, profile and repository values start empty.
''' Start-up's prompts are answered: the EULA is accepted, renewal of the (absent) subscription declined, the
''' default files copied and a first connection profile created.
''' </summary>
Public NotInheritable Class AddinSession
    Public Const RegistryKeyPath As String = "Software\Ralrirex\IBPM"
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "garbebex-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly WorkingFolder As String = Path.Combine(Root, "work")
    Public Shared ReadOnly Repository As String = Path.Combine(Root, "repo")
    Public Shared App As MSProject.Application
    Public Shared AddIn As GarbeBex.ThisAddIn
    Public Shared Ribbon As GarbeBex.Ribbon1
    ''' <summary>The prompts start-up showed.</summary>
    Public Shared StartupPrompts As List(Of String)
    Private Shared ReadOnly Gate As New Object()

    ''' <summary>Loads the add-in on first use.</summary>
    Public Shared Sub Ensure()
        SyncLock Gate
            If AddIn IsNot Nothing Then Return
            Directory.CreateDirectory(WorkingFolder)
            Directory.CreateDirectory(Repository)
            ' The subscription's own values (ED, EM) are left as they are: a machine without a subscription is assumed.
            Using key = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
                For Each name In {"EULA_Accepted", "LastAcceptedVersion", "LastAcceptedEulaHash", "LastProfileId", "AlwaysPromptForProfile",
                                  "SharedRepositoryDirectory", "SharedRepositoryRecentDirectories"}
                    key.DeleteValue(name, False)
                Next
                key.SetValue("WorkingFolder", WorkingFolder)
            End Using
            Dialogs.Expect(Dialogs.Press("EULA document", "OK"),
                           Dialogs.Press("Do you agree to our EULA", "Yes"),
                           Dialogs.Press("renew the subscription", "No"),
                           Dialogs.Press("CustomSolutions.xml", "No"),
                           Dialogs.Press("Component List.xlsx", "No"),
                           Dialogs.Use("Connection Profile", AddressOf ConnectionDialogs.FillNewProfile))
            ProjectHost.Start(New String() {}, App, AddIn, Ribbon)
            StartupPrompts = New List(Of String)(Dialogs.Seen)
        End SyncLock
    End Sub

    ''' <summary>The default file from the add-in's resources when the working folder lacks it (declining a new folder).</summary>
    Public Shared Sub SeedDefault(fileName As String)
        If File.Exists(Path.Combine(WorkingFolder, fileName)) Then Return
        Dialogs.Expect(Dialogs.Press("Copying default resource file", "No"))
        AddIn.CopyResource(fileName)
    End Sub
End Class
