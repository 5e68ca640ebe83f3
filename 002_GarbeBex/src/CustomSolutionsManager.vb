' Reads, validates and rewrites two XML files kept in the add-in's working folder: a catalog of
' custom solutions, each with a nested list of tasks, and a list of work types. Every entry point
' loads the file, checks it against an XSD embedded in the assembly, and queries it by XPath with
' an "ns" prefix bound to that file's namespace. LoadCustomSolutions filters entries by a mix of
' flags, an ID and a model ID. It calls LoadCustomTasks to fill each entry's task list. GetNextID
' picks the next free solution ID, and UpdateCustomSolution replaces or appends one entry and
' saves only if the edited document still passes the schema.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Schema

''' <summary>
''' Holds no state: each public method re-reads its file from disk, so a save made by
''' UpdateCustomSolution is visible to the next load or GetNextID call.
''' </summary>
Public Class CustomSolutionsManager


    ''' <summary>
    ''' Picks one of four selections, tested in this order: both flags True returns every entry with
    ''' tasks; a non-empty ModelOptions returns entries whose ModelID equals it; AllOptions False
    ''' returns either all standard entries or the single entry whose ID is CS_ID; AllOptions True
    ''' alone returns option entries without tasks. ModelOptions is ignored when both flags are
    ''' True, and CS_ID matters only in the third case.
    ''' </summary>
    Public Function LoadCustomSolutions(CS_ID As Integer, Optional AllCustomItems As Boolean = False, Optional AllOptions As Boolean = False, Optional ModelOptions As String = "") As List(Of CustomSolution)
        Dim customSolutions As New List(Of CustomSolution)()
        Dim xmlDoc As New XmlDocument()
        ' The file must already exist; a missing file throws rather than returning an empty list.
        Dim filePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        If File.Exists(filePath) Then
            xmlDoc.Load(filePath)
        Else
            Throw New FileNotFoundException("File not found: " & filePath)
        End If

        ' The schema comes from a resource embedded in the assembly, so a renamed resource or
        ' changed default namespace makes the stream Nothing and throws here.
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        Using schemaStream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
            If schemaStream Is Nothing Then
                Throw New FileNotFoundException("Schema resource not found.")
            End If

            Dim schema As XmlSchema = XmlSchema.Read(schemaStream, AddressOf ValidationCallback)
            xmlDoc.Schemas.Add(schema)
        End Using
        ' ValidationCallback only shows a message box, so loading carries on after schema errors
        ' and the parsing below can still throw on bad values.
        xmlDoc.Validate(AddressOf ValidationCallback)


        ' Use XmlNamespaceManager for namespaces
        Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
        nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

        ' Unfiltered case: every CustomSolution node becomes an item, and its tasks are always
        ' loaded.
        If AllCustomItems = True AndAlso AllOptions = True Then
            For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)

                ' ModelID is parsed as an integer and turned back into text, which normalizes it.
                ' For example, "007" in the file becomes "7", and non-numeric text throws here
                ' even though the property is a String.
                Dim customSolutionItem As New CustomSolution() With {
                    .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                    .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                    .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                    .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                    .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                    .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                    .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                    .ModelID = CStr(Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText)),
                    .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                    .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText,
                    .CSTasks = LoadCustomTasks(node, nsmgr)
                }

                customSolutions.Add(customSolutionItem)
            Next

        ElseIf ModelOptions <> "" Then
            ' Every node is fully parsed before the model filter is applied, so a malformed
            ' non-matching entry still throws.
            For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                Dim customSolutionItem As New CustomSolution() With {
                    .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                    .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                    .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                    .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                    .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                    .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                    .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                    .ModelID = CStr(Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText)),
                    .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                    .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                }

                ' Plain string equality against the normalized ModelID. ModelOptions "7" matches a
                ' file value of "007", but ModelOptions "07" matches nothing. Tasks are read only
                ' for the entries kept.
                If customSolutionItem.ModelID = ModelOptions Then
                    customSolutionItem.CSTasks = LoadCustomTasks(node, nsmgr)
                    customSolutions.Add(customSolutionItem)
                End If
            Next

        Else

            ' Iterate over all CustomSolution nodes
            If AllOptions = False Then
                ' Walks entries in document order, which decides which entry wins when the loop
                ' exits early below.
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)

                    Dim customSolutionItem As New CustomSolution() With {
                        .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                        .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                        .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                        .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                        .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                        .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                        .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                        .ModelID = CStr(Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText)),
                        .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                        .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                    }


                    ' The three tests are tried in order per entry. With AllCustomItems True,
                    ' every non-option entry is collected. Otherwise a non-option entry with ID
                    ' CS_ID is returned alone. Also, an option entry with ID CS_ID is returned
                    ' alone even when AllCustomItems is True. No match at all yields an empty
                    ' list.
                    If customSolutionItem.ComponentOption = False And AllCustomItems = True Then
                        ' StandardSolutionForm Loading Combo Box List

                        customSolutionItem.CSTasks = LoadCustomTasks(node, nsmgr)
                        customSolutions.Add(customSolutionItem)
                    ElseIf customSolutionItem.ComponentOption = False And customSolutionItem.CS_ComponentID = CS_ID Then
                        ' StandardSolutionForm Loading Selected Model Template (single line)
                        customSolutionItem.CSTasks = LoadCustomTasks(node, nsmgr)
                        customSolutions.Add(customSolutionItem)
                        ' Stops at the first entry with this ID, so a later duplicate ID is never
                        ' read.
                        Exit For
                    ElseIf customSolutionItem.ComponentOption = True And customSolutionItem.CS_ComponentID = CS_ID Then
                        ' OptionSetupForm Loading Target Option Record

                        customSolutionItem.CSTasks = LoadCustomTasks(node, nsmgr)
                        customSolutions.Add(customSolutionItem)
                        ' Same early exit for option entries. With AllCustomItems True, this ends
                        ' the loop after collecting only the standard entries that came before the
                        ' matching option.
                        Exit For
                    End If


                Next
            Else
                ' StandardSolutionForm Loading Combo Box List
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)

                    ' Reached only with AllOptions True and AllCustomItems False, because both
                    ' True is handled by the first branch.
                    Dim customSolutionItem As New CustomSolution() With {
                        .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                        .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                        .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                        .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                        .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                        .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                        .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                        .ModelID = CStr(Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText)),
                        .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                        .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                    }


                    ' Keeps option entries only, and CSTasks is left at its default of Nothing for
                    ' them.
                    If customSolutionItem.ComponentOption = True Then
                        customSolutions.Add(customSolutionItem)
                    End If

                Next


            End If

        End If

        ' Returns an empty list, never Nothing, when no entry matches.
        Return customSolutions
    End Function


    ''' <summary>
    ''' Builds the task list of one CustomSolution node from its Tasks/Task children. A node without
    ''' a Tasks element gives an empty list, not Nothing.
    ''' </summary>
    Private Function LoadCustomTasks(parentNode As XmlNode, nsmgr As XmlNamespaceManager) As List(Of CustomTask)
        Dim tasks As New List(Of CustomTask)()

        ' The relative path is resolved from parentNode, so only that solution's own tasks are
        ' read, in document order.
        For Each workElement As XmlNode In parentNode.SelectNodes("ns:Tasks/ns:Task", nsmgr)
            Dim newTask As New CustomTask
            ' Add null checking
            Dim taskIDElement As XmlNode = workElement.SelectSingleNode("ns:TaskID", nsmgr)
            ' Each child is optional. A missing element leaves the property at its default (0 for
            ' numbers, Nothing for strings) instead of throwing. A present element with
            ' non-numeric text still throws from Parse.
            If taskIDElement IsNot Nothing Then newTask.TaskID = Integer.Parse(taskIDElement.InnerText)

            Dim taskNameElement As XmlNode = workElement.SelectSingleNode("ns:TaskName", nsmgr)
            If taskNameElement IsNot Nothing Then newTask.TaskName = taskNameElement.InnerText

            Dim taskDescriptionElement As XmlNode = workElement.SelectSingleNode("ns:TaskDescription", nsmgr)
            If taskDescriptionElement IsNot Nothing Then newTask.TaskDescription = taskDescriptionElement.InnerText

            Dim workTypeElement As XmlNode = workElement.SelectSingleNode("ns:WorkType", nsmgr)
            If workTypeElement IsNot Nothing Then newTask.WorkType = workTypeElement.InnerText

            Dim taskWorkElement As XmlNode = workElement.SelectSingleNode("ns:TaskWork", nsmgr)
            ' CInt on a string also accepts decimal text and rounds half to even, so "2.5" becomes
            ' 2, whereas the Integer.Parse calls around it throw on "2.5".
            If taskWorkElement IsNot Nothing Then newTask.TaskWork = CInt(taskWorkElement.InnerText)

            Dim taskDurationElement As XmlNode = workElement.SelectSingleNode("ns:TaskDuration", nsmgr)
            If taskDurationElement IsNot Nothing Then newTask.TaskDuration = Integer.Parse(taskDurationElement.InnerText)

            Dim taskResourceElement As XmlNode = workElement.SelectSingleNode("ns:TaskResource", nsmgr)
            If taskResourceElement IsNot Nothing Then newTask.TaskResource = taskResourceElement.InnerText


            Dim taskPredessorsElement As XmlNode = workElement.SelectSingleNode("ns:TaskPredessors", nsmgr)
            If taskPredessorsElement IsNot Nothing Then newTask.TaskPredessors = taskPredessorsElement.InnerText

            Dim taskSuccessorsElement As XmlNode = workElement.SelectSingleNode("ns:TaskSuccessors", nsmgr)
            If taskSuccessorsElement IsNot Nothing Then newTask.TaskSuccessors = taskSuccessorsElement.InnerText

            Dim taskNotesElement As XmlNode = workElement.SelectSingleNode("ns:TaskNotes", nsmgr)
            If taskNotesElement IsNot Nothing Then newTask.TaskNotes = taskNotesElement.InnerText

            Dim outlineLevelElement As XmlNode = workElement.SelectSingleNode("ns:OutlineLevel", nsmgr)
            If outlineLevelElement IsNot Nothing Then newTask.OutlineLevel = Integer.Parse(outlineLevelElement.InnerText)


            ' Every Task element yields an entry, even one with all children missing.
            tasks.Add(newTask)
        Next

        Return tasks
    End Function


    ''' <summary>
    ''' Returns the work types from WorkTypes.xml. If the file is missing, it writes the embedded
    ''' default copy to the working folder and returns an empty list. The new file is only read on a
    ''' later call.
    ''' </summary>
    Public Function GetWorkTypes() As List(Of WorkType)
        Dim workTypes As New List(Of WorkType)

        ' Define the path to the WorkTypes.xml file in the working folder
        Dim filePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "WorkTypes.xml")

        ' Check if the file exists
        If File.Exists(filePath) Then
            ' Load the XML document
            Dim xmlDoc As New XmlDocument()
            ' A present but unreadable file throws from Load; only a missing file takes the
            ' fallback path.
            xmlDoc.Load(filePath)

            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Using schemaStream As Stream = assembly.GetManifestResourceStream("GarbeBex.WorkTypes.xsd")
                If schemaStream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If

                Dim schema As XmlSchema = XmlSchema.Read(schemaStream, AddressOf ValidationCallback)
                xmlDoc.Schemas.Add(schema)
            End Using
            ' Same message-only callback as in LoadCustomSolutions, so schema errors do not stop
            ' the parsing below.
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Set up the namespace manager
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            ' This file uses its own namespace URI, which differs from the CustomSolutions one.
            ' Queries with the wrong URI would match no nodes and return an empty list.
            nsmgr.AddNamespace("ns", "http://www.example.com/WorkTypes.xsd")

            ' Select all WorkType nodes
            Dim workTypeNodes As XmlNodeList = xmlDoc.SelectNodes("//ns:WorkType", nsmgr)

            ' Iterate through each WorkType node and populate the list
            For Each node As XmlNode In workTypeNodes
                ' All four child elements are required here. A missing one makes SelectSingleNode
                ' return Nothing and throws on InnerText.
                Dim workType As New WorkType With {
                .WorkTypeID = Integer.Parse(node.SelectSingleNode("ns:WorkTypeID", nsmgr).InnerText),
                .WorkTypeName = node.SelectSingleNode("ns:WorkTypeName", nsmgr).InnerText,
                .WorkTypeDescription = node.SelectSingleNode("ns:WorkTypeDescription", nsmgr).InnerText,
                .WorkTypeTaskPrefix = node.SelectSingleNode("ns:WorkTypeTaskPrefix", nsmgr).InnerText
            }

                workTypes.Add(workType)
            Next
        Else
            ' Handle the case where the file does not exist
            MessageBox.Show("WorkTypes.xml file not found in the working folder.")

            ' Get the current assembly
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()

            ' If the resource is absent, the stream is Nothing and the StreamReader constructor
            ' throws ArgumentNullException.
            Dim resourceName As String = "GarbeBex.WorkTypes.xml" ' Full path to the embedded resource

            ' Open a stream to the embedded resource
            Using resourceStream As Stream = assembly.GetManifestResourceStream(resourceName)
                ' The resource text is copied unchanged, overwriting nothing because this branch
                ' runs only when the file is absent.
                Using reader As New StreamReader(resourceStream)
                    ' Read the contents of the resource into a string
                    Dim xmlContent As String = reader.ReadToEnd()

                    ' Create a new XML file in the specified path and write the XML content to it
                    File.WriteAllText(filePath, xmlContent)
                End Using
            End Using

        End If

        ' Empty on the fallback path, because the freshly written file is not parsed during this
        ' call.
        Return workTypes
    End Function

    ''' <summary>
    ''' Scans every CS_ComponentID and returns the largest plus one. The IDs 3, 10 and 7 give 11,
    ''' and a file with no entries gives 1. Gaps left by removed IDs are not reused.
    ''' </summary>
    Public Function GetNextID() As Integer
        Dim xmlDoc As New XmlDocument()
        Dim filePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        If File.Exists(filePath) Then
            xmlDoc.Load(filePath)
        Else
            Throw New FileNotFoundException("File not found: " & filePath)
        End If

        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        Using schemaStream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
            If schemaStream Is Nothing Then
                Throw New FileNotFoundException("Schema resource not found.")
            End If

            Dim schema As XmlSchema = XmlSchema.Read(schemaStream, AddressOf ValidationCallback)
            xmlDoc.Schemas.Add(schema)
        End Using
        xmlDoc.Validate(AddressOf ValidationCallback)

        ' Use XmlNamespaceManager for namespaces
        Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
        nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

        ' Starting at 0 means IDs of zero or below never raise the result above 1.
        Dim maxID As Integer = 0

        For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
            Dim csID As Integer
            ' TryParse keeps one bad value from aborting the scan. A node lacking the element
            ' still throws, because InnerText is read from Nothing.
            If Integer.TryParse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText, csID) Then
                If csID > maxID Then
                    maxID = csID
                End If
            Else
                ' Invalid values are reported and skipped, so they take no part in the maximum.
                MessageBox.Show("Invalid CS_ComponentID found: " & node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Next

        ' Integer overflow is possible only if an existing ID is Integer.MaxValue.
        Return maxID + 1
    End Function


    ''' <summary>
    ''' Replaces the entry whose CS_ComponentID equals myCustomSolution's, or appends a new one when
    ''' none exists. It returns True after saving, or False after showing a message. Any exception,
    ''' including a missing file, is caught and the file on disk stays unchanged. CSTasks must not
    ''' be Nothing, or the task loop throws and the call returns False.
    ''' </summary>
    Public Function UpdateCustomSolution(myCustomSolution As CustomSolution) As Boolean
        Dim xmlDoc As New XmlDocument()
        Dim filePath As String = Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        Try
            ' Load the XML file
            If File.Exists(filePath) Then
                xmlDoc.Load(filePath)
            Else
                Throw New FileNotFoundException("File not found: " & filePath)
            End If

            ' Load and validate against the schema
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Using schemaStream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
                If schemaStream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If

                Dim schema As XmlSchema = XmlSchema.Read(schemaStream, AddressOf ValidationCallback)
                xmlDoc.Schemas.Add(schema)
            End Using
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Use XmlNamespaceManager for namespaces
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

            ' Find the existing CustomSolution node
            Dim existingNode As XmlNode = xmlDoc.SelectSingleNode($"/ns:CustomSolutions/ns:CustomSolution[ns:CS_ComponentID='{myCustomSolution.CS_ComponentID}']", nsmgr)

            ' XPath returns the first matching entry in document order, so only that one is
            ' updated when IDs repeat.
            If existingNode IsNot Nothing Then
                ' Update existing CustomSolution
                existingNode.SelectSingleNode("ns:ComponentName", nsmgr).InnerText = myCustomSolution.ComponentName
                existingNode.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText = myCustomSolution.ComponentDescription
                ' Boolean.ToString gives "True" or "False"; lowering it gives "true"/"false", the
                ' XML Schema boolean spelling. Boolean.Parse in the loader reads either spelling.
                existingNode.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText = myCustomSolution.ComponentOption.ToString().ToLower()
                existingNode.SelectSingleNode("ns:ComponentType", nsmgr).InnerText = myCustomSolution.ComponentType.ToString()
                existingNode.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText = myCustomSolution.ComponentCost.ToString()
                ' The CS_ComponentID element itself is never rewritten, so the match key stays as
                ' found.
                existingNode.SelectSingleNode("ns:ModelID", nsmgr).InnerText = myCustomSolution.ModelID.ToString()
                existingNode.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText = myCustomSolution.OptionGroupName
                existingNode.SelectSingleNode("ns:PartNumber", nsmgr).InnerText = myCustomSolution.PartNumber
                existingNode.SelectSingleNode("ns:LeadTime", nsmgr).InnerText = myCustomSolution.LeadTime.ToString

                ' Update tasks
                Dim tasksNode As XmlNode = existingNode.SelectSingleNode("ns:Tasks", nsmgr)
                ' Existing tasks are replaced wholesale rather than merged. RemoveAll also drops
                ' any attributes on the Tasks element.
                If tasksNode IsNot Nothing Then
                    tasksNode.RemoveAll() ' Clear existing tasks
                Else
                    ' The element is created in the document's namespace so the "ns:Tasks" query
                    ' finds it on the next load; an element with no namespace would be invisible
                    ' to that query.
                    tasksNode = xmlDoc.CreateElement("Tasks", "http://www.example.com/CustomSolutions")
                    existingNode.AppendChild(tasksNode)
                End If

                ' Children are written in the same order as in a new entry, and the result is
                ' checked against the schema before saving.
                For Each task As CustomTask In myCustomSolution.CSTasks
                    Dim taskElement As XmlElement = xmlDoc.CreateElement("Task", "http://www.example.com/CustomSolutions")
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskID", task.TaskID.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskName", task.TaskName))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskDescription", task.TaskDescription))
                    taskElement.AppendChild(CreateElement(xmlDoc, "WorkType", task.WorkType))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskWork", task.TaskWork.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskDuration", task.TaskDuration.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskResource", task.TaskResource))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskPredessors", task.TaskPredessors))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskSuccessors", task.TaskSuccessors))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskNotes", task.TaskNotes))
                    taskElement.AppendChild(CreateElement(xmlDoc, "OutlineLevel", task.OutlineLevel.ToString))

                    tasksNode.AppendChild(taskElement)
                Next
            Else
                ' Add new CustomSolution
                Dim customSolutionsNode As XmlNode = xmlDoc.SelectSingleNode("/ns:CustomSolutions", nsmgr)

                ' Creates the root in the same namespace so the queries above can resolve it.
                If customSolutionsNode Is Nothing Then
                    ' Create the CustomSolutions node if it doesn't exist
                    customSolutionsNode = xmlDoc.CreateElement("CustomSolutions", "http://www.example.com/CustomSolutions")
                    xmlDoc.AppendChild(customSolutionsNode)
                End If

                ' Create CustomSolution element
                Dim customSolutionElement As XmlElement = xmlDoc.CreateElement("CustomSolution", "http://www.example.com/CustomSolutions")
                ' This child order is what the pre-save validation checks. If it does not match
                ' what the schema expects, the save is refused and the method returns False.
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "CS_ComponentID", myCustomSolution.CS_ComponentID.ToString()))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ComponentName", myCustomSolution.ComponentName))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ComponentCost", myCustomSolution.ComponentCost.ToString()))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ComponentDescription", myCustomSolution.ComponentDescription))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ComponentOption", myCustomSolution.ComponentOption.ToString().ToLower()))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ComponentType", myCustomSolution.ComponentType))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "LeadTime", myCustomSolution.LeadTime.ToString))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "ModelID", myCustomSolution.ModelID.ToString()))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "OptionGroupName", myCustomSolution.OptionGroupName))
                customSolutionElement.AppendChild(CreateElement(xmlDoc, "PartNumber", myCustomSolution.PartNumber))

                ' Append tasks if any
                Dim tasksElement As XmlElement = xmlDoc.CreateElement("Tasks", "http://www.example.com/CustomSolutions")

                ' An empty CSTasks still writes an empty Tasks element, which the loader reads
                ' back as an empty list.
                For Each task As CustomTask In myCustomSolution.CSTasks
                    Dim taskElement As XmlElement = xmlDoc.CreateElement("Task", "http://www.example.com/CustomSolutions")
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskID", task.TaskID.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskName", task.TaskName))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskDescription", task.TaskDescription))
                    taskElement.AppendChild(CreateElement(xmlDoc, "WorkType", task.WorkType))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskWork", task.TaskWork.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskDuration", task.TaskDuration.ToString()))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskResource", task.TaskResource))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskPredessors", task.TaskPredessors))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskSuccessors", task.TaskSuccessors))
                    taskElement.AppendChild(CreateElement(xmlDoc, "TaskNotes", task.TaskNotes))
                    taskElement.AppendChild(CreateElement(xmlDoc, "OutlineLevel", task.OutlineLevel.ToString))

                    tasksElement.AppendChild(taskElement)
                Next

                ' Tasks goes last, after PartNumber, in a new entry.
                customSolutionElement.AppendChild(tasksElement)
                customSolutionsNode.AppendChild(customSolutionElement)
            End If


            ' Validation problems brought in by the edit are shown by the callback and stop the save.
            Dim validationFailed As Boolean = False
            ' Re-validates the edited document. Each message is still shown by ValidationCallback,
            ' but only Error severity sets the flag, so warnings do not block the save.
            xmlDoc.Validate(Sub(s As Object, a As ValidationEventArgs)
                                ValidationCallback(s, a)
                                If a.Severity = XmlSeverityType.Error Then validationFailed = True
                            End Sub)
            ' Throwing here routes into the Catch below, so an invalid edit is reported and never
            ' written to disk.
            If validationFailed Then
                Throw New XmlSchemaValidationException("The updated document does not match the schema.")
            End If

            ' Save the updated XML
            xmlDoc.Save(filePath)

            ' True is returned only after Save succeeded.
            Return True

        Catch ex As Exception
            ' Every failure ends here, from a missing file or schema resource to a parse error,
            ' validation failure or write error, and is reported as False.
            MessageBox.Show("An error occurred while updating the custom solution xml: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes a text-only child element in the CustomSolutions namespace so the "ns:" queries used
    ''' on load match it. InnerText escapes characters such as "&lt;" and "&amp;".
    ''' </summary>
    Private Function CreateElement(xmlDoc As XmlDocument, name As String, value As String) As XmlElement
        ' Passing a qualified name with no prefix puts the element in the default namespace, so
        ' the saved file needs no prefixes.
        Dim element As XmlElement = xmlDoc.CreateElement(name, "http://www.example.com/CustomSolutions")
        element.InnerText = value
        Return element
    End Function

    ''' <summary>
    ''' Shared by every Validate and XmlSchema.Read call. It only reports, so whether a problem
    ''' stops processing is decided by each caller.
    ''' </summary>
    Private Sub ValidationCallback(sender As Object, args As ValidationEventArgs)
        MessageBox.Show("Validation error: " & args.Message, "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Class

''' <summary>
''' Plain data holder for one catalog entry, filled by LoadCustomSolutions and written back by
''' UpdateCustomSolution.
''' </summary>
Public Class CustomSolution

    Public Property CS_ComponentID As Integer
    Public Property ComponentName As String
    Public Property ComponentDescription As String
    ''' <summary>
    ''' True marks an option entry and False a standard one. LoadCustomSolutions selects on this
    ''' flag.
    ''' </summary>
    Public Property ComponentOption As Boolean
    Public Property ComponentType As String
    Public Property ComponentCost As Integer
    ''' <summary>
    ''' Held as text but always loaded from an integer, so values read from the file are canonical
    ''' digits such as "7", never "007".
    ''' </summary>
    Public Property ModelID As String
    Public Property OptionGroupName As String
    Public Property PartNumber As String
    Public Property LeadTime As Integer
    ''' <summary>
    ''' Nothing for items from the options-only load, and an empty list, not Nothing, when an entry
    ''' has no tasks.
    ''' </summary>
    Public Property CSTasks As List(Of CustomTask)

End Class
