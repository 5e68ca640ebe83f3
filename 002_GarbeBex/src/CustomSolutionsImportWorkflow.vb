' Checks that the current user is an admin, lets them pick an XML file, and validates it against a
' schema embedded in the assembly. The file must also hold at least one CustomSolution record in
' the expected namespace. Only a file that passes replaces CustomSolutions.xml in the add-in
' working folder. Any existing copy is first backed up, with both copies made while a lock file
' next to the destination is held. After a successful copy the user can choose to sync the file to
' the repository; every failure shows a message and returns False.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Schema

Public Module CustomSolutionsImportWorkflow
    ''' <summary>
    ''' XPath lookups bind this URI to the "ns" prefix, so records count only when the dataset's
    ''' elements sit in exactly this namespace.
    ''' </summary>
    Private Const CustomSolutionsNamespace As String = "http://www.example.com/CustomSolutions"

    Public Function ImportFromDataset() As Boolean
        Try
            Dim roleManager = New UserRoleManager()
            If Not roleManager.IsCurrentUserAdmin() Then
                MessageBox.Show("You do not have permission to import custom solutions.", "Permission Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim sourcePath As String
            Using dialog As New OpenFileDialog() With {
                .Title = "Select CustomSolutions dataset",
                .Filter = "Custom Solutions XML (*.xml)|*.xml|All Files (*.*)|*.*",
                .CheckFileExists = True,
                .Multiselect = False
            }

                If dialog.ShowDialog() <> DialogResult.OK Then Return False

                sourcePath = dialog.FileName
            End Using
            ' The dialog already requires an existing file; this check also covers the file
            ' vanishing between the dialog closing and the import.
            If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then
                MessageBox.Show("Selected dataset file was not found.", "Custom Solutions Import", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim importedCount As Integer = 0
            Dim validationMessage As String = String.Empty
            ' importedCount and validationMessage are filled ByRef, so the success message can
            ' show the record count and the failure message can show the joined schema errors.
            If Not ValidateCustomSolutionsDataset(sourcePath, importedCount, validationMessage) Then
                MessageBox.Show("Import canceled. Dataset failed validation:" & Environment.NewLine & validationMessage,
                                "Custom Solutions Import",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                Return False
            End If

            Dim destinationPath = Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")
            Dim destinationLockPath = destinationPath & ".lock"

            ' The backup and the overwrite both run while the lock is held, so the destination is
            ' not replaced halfway through by another holder of the same lock path.
            Using RepositoryExportFileLock.Acquire(destinationLockPath, TimeSpan.FromSeconds(30))
                If File.Exists(destinationPath) Then
                    ' The backup name has one-second resolution and is copied with overwrite, so
                    ' two imports within the same second leave only the later backup.
                    Dim backupFileName = "Backup_CustomSolutions_" & DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xml"
                    Dim backupPath = Path.Combine(Globals.ThisAddIn.WorkingFolder, backupFileName)
                    File.Copy(destinationPath, backupPath, overwrite:=True)
                End If

                File.Copy(sourcePath, destinationPath, overwrite:=True)
            End Using

            Dim fileManager = New TemplateFileManager()
            Dim syncChoice = MessageBox.Show("Custom solutions dataset imported successfully." & Environment.NewLine &
                                             "Imported records: " & importedCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine & Environment.NewLine &
                                             "Do you want to sync CustomSolutions.xml to the repository now?",
                                             "Custom Solutions Import",
                                             MessageBoxButtons.YesNo,
                                             MessageBoxIcon.Question)

            ' The import already counts as done at this point; declining the sync still returns
            ' True.
            If syncChoice = DialogResult.Yes Then
                fileManager.SyncFileToRepository("CustomSolutions.xml")
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("Custom solutions import failed: " & ex.Message, "Custom Solutions Import", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the XML loads, passes the embedded schema with no errors, and holds
    ''' at least one CustomSolution element. A malformed file throws in Load, and that exception's
    ''' message becomes validationMessage through the Catch.
    ''' </summary>
    Private Function ValidateCustomSolutionsDataset(sourcePath As String, ByRef importedCount As Integer, ByRef validationMessage As String) As Boolean
        importedCount = 0
        validationMessage = String.Empty

        Try
            Dim document = New XmlDocument()
            document.Load(sourcePath)

            ' Load schema from embedded resource
            Dim executingAssembly = Assembly.GetExecutingAssembly()
            Dim resourceName = "GarbeBex.CustomSolutions.xsd"
            Using schemaStream = executingAssembly.GetManifestResourceStream(resourceName)
                If schemaStream Is Nothing Then
                    validationMessage = "CustomSolutions schema resource was not found."
                    Return False
                End If

                ' The schema must be added before Validate is called; without it, Validate has
                ' nothing to check against.
                Dim schema = XmlSchema.Read(schemaStream, AddressOf HandleValidationError)
                document.Schemas.Add(schema)
            End Using

            Dim hasValidationErrors As Boolean = False
            Dim errorMessages As New List(Of String)
            ' The callback gathers every validation event instead of stopping at the first, so the
            ' user sees all problems at once.
            document.Validate(Sub(sender, args)
                                  hasValidationErrors = True
                                  If args IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(args.Message) Then
                                      errorMessages.Add(args.Message)
                                  End If
                              End Sub)

            If hasValidationErrors Then
                ' Distinct drops repeated messages, for example the same error raised once for
                ' each of many records.
                validationMessage = String.Join(Environment.NewLine, errorMessages.Distinct())
                Return False
            End If

            Dim namespaceManager = New XmlNamespaceManager(document.NameTable)
            namespaceManager.AddNamespace("ns", CustomSolutionsNamespace)
            ' Elements in a default namespace are not matched by unprefixed XPath names, which is
            ' why the path uses the bound "ns" prefix.
            Dim solutionNodes = document.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", namespaceManager)
            importedCount = If(solutionNodes Is Nothing, 0, solutionNodes.Count)

            ' A schema-valid file with zero records is still rejected, so an empty dataset never
            ' replaces the working copy.
            If importedCount = 0 Then
                validationMessage = "No CustomSolution records were found in the selected dataset."
                Return False
            End If

            Return True
        Catch ex As Exception
            validationMessage = ex.Message
            Return False
        End Try
    End Function

    Private Sub HandleValidationError(sender As Object, args As ValidationEventArgs)
    End Sub
End Module
