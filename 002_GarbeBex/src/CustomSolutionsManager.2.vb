' Reads and writes the add-in's XML data in the working folder: custom solutions with their task
' lists, plus the work type and skill lists. The public CustomSolutions.xml methods each take a
' lock on a sidecar ".lock" file, load the file, add the embedded schema and validate, then query
' through an "ns" prefix bound to the document's namespace. The Skills and WorkTypes readers
' follow the same load-and-validate steps without the lock. Schema problems are only reported
' through ValidationCallback, so reading carries on with whatever the file holds.
' UpdateCustomSolution rewrites or appends one component, revalidates and saves, and on an ID or
' name conflict tries one recovery pass that picks a matching or new ID and retries.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Schema

''' <summary>
''' Holds no instance state: every method builds its own XmlDocument from disk, so results reflect
''' the file at the moment of the call and nothing is cached between calls.
''' </summary>
Public Class CustomSolutionsManager
    ''' <summary>
    ''' File names joined with the add-in's working folder; CustomSolutions.xml is named inline in
    ''' each method instead.
    ''' </summary>
    Const SKILLS_FILE_NAME As String = "Skills.xml"
    Const WORKTYPES_FILE_NAME As String = "WorkTypes.xml"

    ''' <summary>
    '''  Custom solutions
    ''' </summary>
    Public Function LoadCustomSolutions(CS_ID As Integer, Optional AllCustomItems As Boolean = False, Optional AllOptions As Boolean = False, Optional ModelOptions As String = "") As List(Of CustomSolution)
        ' Returns the components chosen by the flags, tested in this order. Both AllCustomItems
        ' and AllOptions give every component with its tasks. Otherwise a non-empty ModelOptions
        ' filters by model. Otherwise, without AllOptions, CS_ID or AllCustomItems picks
        ' non-option items or a single item. Otherwise AllOptions alone gives the option
        ' components without tasks. For example, AllOptions=True with ModelOptions="4" takes the
        ' model branch, because the first test needs both flags.
        Dim CustomSolutionsList As New List(Of CustomSolution)
        Dim newCustomSolution As CustomSolution
        Dim xmlDoc As New XmlDocument()
        Dim filePath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        ' The sidecar lock, requested with a 30-second timeout, covers the whole load and parse;
        ' the Return inside the Using still releases it once the list is built.
        Using RepositoryExportFileLock.Acquire(filePath & ".lock", TimeSpan.FromSeconds(30))

            ' Load the XML file
            If File.Exists(filePath) Then
                xmlDoc.Load(filePath)
            Else
                ' A missing file is an error here, unlike the Skills and WorkTypes readers, which
                ' write embedded defaults instead.
                Throw New FileNotFoundException("File not found: " & filePath)
            End If

            ' Load the schema from embedded resource
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            ' The resource name must match the embedded file's manifest name exactly; any mismatch
            ' makes GetManifestResourceStream return Nothing, which is turned into the exception
            ' below.
            Using stream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
                If stream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If
                Dim schema As XmlSchema = XmlSchema.Read(stream, AddressOf ValidationCallback)
                ' Adding the schema to xmlDoc.Schemas is what the following Validate call checks
                ' against. Validation problems only reach ValidationCallback, so a file that fails
                ' is still parsed below and can throw from Integer.Parse or from a missing node
                ' instead.
                xmlDoc.Schemas.Add(schema)
            End Using

            ' Validate the XML document against the schema
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Create a namespace manager and add the "ns" namespace
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            ' The prefix is local to this code; what matters is that the URI equals the document's
            ' namespace, otherwise every ns: query matches nothing and the result is empty.
            nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

            ' Both flags set: every CustomSolution node becomes an object with its tasks,
            ' regardless of ModelOptions or CS_ID.
            If AllCustomItems AndAlso AllOptions Then
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                    ' Each required child is read directly. A missing one makes SelectSingleNode
                    ' return Nothing, and the .InnerText access then throws. Boolean.Parse accepts
                    ' "true" or "false" in any letter case.
                    newCustomSolution = New CustomSolution With {
                    .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                    .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                    .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                    .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                    .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                    .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                    .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                    .ModelID = Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText),
                    .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                    .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText,
                    .CSTasks = LoadCustomTasks(node, nsmgr)
                }
                    CustomSolutionsList.Add(newCustomSolution)
                Next
            ElseIf ModelOptions <> "" Then

                ' Model filter: all fields are parsed for each node, but tasks are loaded only for
                ' nodes that match.
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                    Dim aCustomSolution As New CustomSolution With {
                        .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                        .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                        .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                        .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                        .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                        .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                        .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                        .ModelID = Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText),
                        .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                        .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                        }
                    ' ModelID is an Integer and ModelOptions a String, so VB converts them for the
                    ' comparison; for example ModelOptions "4" keeps the components whose ModelID
                    ' is 4, options and non-options alike.
                    If aCustomSolution.ModelID = ModelOptions Then
                        aCustomSolution.CSTasks = LoadCustomTasks(node, nsmgr)
                        CustomSolutionsList.Add(aCustomSolution)
                    End If
                Next
            ElseIf Not AllOptions Then
                ' Loop through each CustomSolution node and create new CustomSolution objects
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                    ' Single-item or all-custom-items mode: an option component is returned here
                    ' only when its CS_ComponentID equals CS_ID.
                    Dim aCustomSolution As New CustomSolution With {
                        .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                        .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                        .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                        .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                        .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                        .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                        .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                        .ModelID = Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText),
                        .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                        .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                        }
                    ' With AllCustomItems, each non-option component is added and the loop
                    ' continues. When AllCustomItems is False this branch never fires, and CS_ID
                    ' alone decides.
                    If Not aCustomSolution.ComponentOption And AllCustomItems Then
                        ' If this is a custom solution then load all the custom solution items.
                        aCustomSolution.CSTasks = LoadCustomTasks(node, nsmgr)
                        CustomSolutionsList.Add(aCustomSolution)
                    ElseIf Not aCustomSolution.ComponentOption And aCustomSolution.CS_ComponentID = CS_ID Then
                        aCustomSolution.CSTasks = LoadCustomTasks(node, nsmgr)
                        CustomSolutionsList.Add(aCustomSolution)
                        ' Exit For stops at the first match, so the list holds one component and
                        ' any later node with the same ID is never reached.
                        Exit For
                    ElseIf aCustomSolution.ComponentOption And aCustomSolution.CS_ComponentID = CS_ID Then
                        ' Only load the Option item based on the ID passed in.
                        aCustomSolution.CSTasks = LoadCustomTasks(node, nsmgr)
                        CustomSolutionsList.Add(aCustomSolution)
                        Exit For
                    End If
                Next
            Else
                ' Loop through each CustomSolution node and create new CustomSolution objects
                For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                    ' AllOptions without AllCustomItems and without ModelOptions: only components
                    ' flagged as options are returned, and CSTasks is left unset because no tasks
                    ' are loaded.
                    Dim newCustomSolution2 As New CustomSolution With {
                        .CS_ComponentID = Integer.Parse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText),
                        .ComponentName = node.SelectSingleNode("ns:ComponentName", nsmgr).InnerText,
                        .ComponentCost = Integer.Parse(node.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText),
                        .ComponentDescription = node.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText,
                        .ComponentOption = Boolean.Parse(node.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText),
                        .ComponentType = node.SelectSingleNode("ns:ComponentType", nsmgr).InnerText,
                        .LeadTime = Integer.Parse(node.SelectSingleNode("ns:LeadTime", nsmgr).InnerText),
                        .ModelID = Integer.Parse(node.SelectSingleNode("ns:ModelID", nsmgr).InnerText),
                        .OptionGroupName = node.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText,
                        .PartNumber = node.SelectSingleNode("ns:PartNumber", nsmgr).InnerText
                        }
                    If newCustomSolution2.ComponentOption Then
                        CustomSolutionsList.Add(newCustomSolution2)
                    End If
                Next
            End If
            ' An empty list is a valid result, for example when CS_ID matches no component or no
            ' node has the requested ModelID.
            Return CustomSolutionsList
        End Using
    End Function

    ''' <summary>
    '''  Retrieves the custom tasks for a custom solution component
    ''' </summary>
    Private Function LoadCustomTasks(parentNode As XmlNode, nsmgr As XmlNamespaceManager) As List(Of CustomTask)
        ' Builds one CustomTask per Task child of the component's Tasks element, in document
        ' order; a component without Tasks yields an empty list rather than Nothing. Unlike the
        ' component fields, each task child is optional, and a missing one leaves that property at
        ' its default.
        Dim customTasksList As New List(Of CustomTask)
        ' The relative path is evaluated from the CustomSolution node, so only that component's
        ' tasks are picked up.
        For Each taskNode As XmlNode In parentNode.SelectNodes("ns:Tasks/ns:Task", nsmgr)
            Dim newCustomTask As New CustomTask()

            ' Manually map XML nodes to CustomTask properties

            Dim taskIDNode As XmlNode = taskNode.SelectSingleNode("ns:TaskID", nsmgr)
            If taskIDNode IsNot Nothing Then
                newCustomTask.TaskID = Integer.Parse(taskIDNode.InnerText)
            End If

            Dim taskNameNode As XmlNode = taskNode.SelectSingleNode("ns:TaskName", nsmgr)
            If taskNameNode IsNot Nothing Then
                newCustomTask.TaskName = taskNameNode.InnerText
            End If

            Dim taskDescriptionNode As XmlNode = taskNode.SelectSingleNode("ns:TaskDescription", nsmgr)
            If taskDescriptionNode IsNot Nothing Then
                newCustomTask.TaskDescription = taskDescriptionNode.InnerText
            End If

            Dim workTypeNode As XmlNode = taskNode.SelectSingleNode("ns:WorkType", nsmgr)
            If workTypeNode IsNot Nothing Then
                newCustomTask.WorkType = workTypeNode.InnerText
            End If

            Dim skillSetNode As XmlNode = taskNode.SelectSingleNode("ns:SkillSet", nsmgr)
            If skillSetNode IsNot Nothing Then
                newCustomTask.SkillSet = skillSetNode.InnerText
            End If

            ' Map other properties similarly
            Dim taskWorkNode As XmlNode = taskNode.SelectSingleNode("ns:TaskWork", nsmgr)
            If taskWorkNode IsNot Nothing Then
                ' CInt, unlike the Integer.Parse used for the other numbers, accepts a decimal
                ' string and rounds it, so "7.6" becomes 8; the same text in TaskDuration or
                ' OutlineLevel would throw.
                newCustomTask.TaskWork = CInt(taskWorkNode.InnerText)
            End If

            Dim taskDurationNode As XmlNode = taskNode.SelectSingleNode("ns:TaskDuration", nsmgr)
            If taskDurationNode IsNot Nothing Then
                newCustomTask.TaskDuration = Integer.Parse(taskDurationNode.InnerText)
            End If

            Dim taskResourceNode As XmlNode = taskNode.SelectSingleNode("ns:TaskResource", nsmgr)
            If taskResourceNode IsNot Nothing Then
                newCustomTask.TaskResource = taskResourceNode.InnerText
            End If

            Dim taskPredessorsNode As XmlNode = taskNode.SelectSingleNode("ns:TaskPredessors", nsmgr)
            If taskPredessorsNode IsNot Nothing Then
                newCustomTask.TaskPredessors = taskPredessorsNode.InnerText
            End If

            Dim taskSuccessorsNode As XmlNode = taskNode.SelectSingleNode("ns:TaskSuccessors", nsmgr)
            If taskSuccessorsNode IsNot Nothing Then
                newCustomTask.TaskSuccessors = taskSuccessorsNode.InnerText
            End If

            Dim taskNotesNode As XmlNode = taskNode.SelectSingleNode("ns:TaskNotes", nsmgr)
            If taskNotesNode IsNot Nothing Then
                newCustomTask.TaskNotes = taskNotesNode.InnerText
            End If

            Dim outlineLevelNode As XmlNode = taskNode.SelectSingleNode("ns:OutlineLevel", nsmgr)
            If outlineLevelNode IsNot Nothing Then
                ' OutlineLevel is written back by UpdateCustomSolutionInternal as the same
                ' integer, so the task hierarchy survives a load and save.
                newCustomTask.OutlineLevel = Integer.Parse(outlineLevelNode.InnerText)
            End If

            ' Add the newCustomTask object to the list
            customTasksList.Add(newCustomTask)
        Next

        Return customTasksList
    End Function

    ''' <summary>
    '''  Retrieves all the WorkTypes from the XML file and places them into a List.
    ''' </summary>
    Public Function GetWorkTypes() As List(Of WorkType)
        ' Reads every WorkType element from WorkTypes.xml after schema validation. When the file
        ' is missing, it shows a message and writes the embedded default WorkTypes.xml to the
        ' working folder, but still returns the empty list for this call; the defaults are read on
        ' the next call.
        Dim workTypeList As New List(Of WorkType)()
        Dim filePath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, WORKTYPES_FILE_NAME)
        ' Check if the file exists.
        If File.Exists(filePath) Then
            ' Load the xml
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(filePath)

            ' Load the schema from embedded resource
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Using stream As Stream = assembly.GetManifestResourceStream("GarbeBex.WorkTypes.xsd")
                If stream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If
                Dim schema As XmlSchema = XmlSchema.Read(stream, AddressOf ValidationCallback)
                xmlDoc.Schemas.Add(schema)
            End Using

            ' Validate the XML document against the schema
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Create a namespace manager and add the "ns" namespace
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            ' This namespace URI differs from the CustomSolutions one and must equal the WorkTypes
            ' document's own namespace for the query below to match.
            nsmgr.AddNamespace("ns", "http://www.example.com/WorkTypes.xsd")

            ' The // axis searches at any depth, so WorkType elements nested anywhere in the
            ' document are included, in document order.
            Dim selectedWorkTypes As XmlNodeList = xmlDoc.SelectNodes($"//ns:WorkType", nsmgr)

            ' Loop through each WorkType node and create new WorkType objects
            For Each workTypeNode As XmlNode In selectedWorkTypes
                ' Check if WorkTypeRecommendedSkillSets node exists
                Dim recommendedSkillSetsNode As XmlNode = workTypeNode.SelectSingleNode("ns:WorkTypeRecommendedSkillSets", nsmgr)

                ' WorkTypeRecommendedSkillSets is the only optional child and becomes an empty
                ' string when absent; the other four must exist or the .InnerText access throws.
                Dim newWorkType As New WorkType With {
                    .WorkTypeID = Integer.Parse(workTypeNode.SelectSingleNode("ns:WorkTypeID", nsmgr).InnerText),
                    .WorkTypeName = workTypeNode.SelectSingleNode("ns:WorkTypeName", nsmgr).InnerText,
                    .WorkTypeDescription = workTypeNode.SelectSingleNode("ns:WorkTypeDescription", nsmgr).InnerText,
                    .WorkTypeTaskPrefix = workTypeNode.SelectSingleNode("ns:WorkTypeTaskPrefix", nsmgr).InnerText,
                    .WorkTypeRecommendedSkillSets = If(recommendedSkillSetsNode IsNot Nothing, recommendedSkillSetsNode.InnerText, String.Empty)
                }
                workTypeList.Add(newWorkType)
            Next
        Else
            MessageBox.Show("WorkTypes.xml file not found in the working folder.")
            ' If we don't find an XML create one with the embedded WorkTypes.xml resource file so we at least have 
            ' defaults to choose from.
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Dim resourceName As String = "GarbeBex.WorkTypes.xml"

            ' The embedded copy is read as text and written to filePath, so the next GetWorkTypes
            ' call validates and loads it like any user file.
            Using stream As Stream = assembly.GetManifestResourceStream(resourceName)
                Using reader As New StreamReader(stream)
                    Dim xmlContent As String = reader.ReadToEnd()

                    ' Write the XML content to the file
                    File.WriteAllText(filePath, xmlContent)

                End Using
            End Using
        End If
        Return workTypeList

    End Function

    ''' <summary>
    '''  Retrieves all the Skillsets from the XML file and places them into a List
    ''' </summary>
    Public Function GetSkillSets() As List(Of SkillSet)
        ' Same steps as GetWorkTypes, applied to Skills.xml: validated Skill elements become
        ' SkillSet objects, and a missing file is replaced by the embedded default while this call
        ' returns an empty list.
        Dim skillSetList As New List(Of SkillSet)
        Dim filePath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, SKILLS_FILE_NAME)
        ' Check if the file exists.
        If File.Exists(filePath) Then
            ' Load the xml
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(filePath)

            ' Load the schema from embedded resource
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Using stream As Stream = assembly.GetManifestResourceStream("GarbeBex.Skills.xsd")
                If stream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If
                Dim schema As XmlSchema = XmlSchema.Read(stream, AddressOf ValidationCallback)
                xmlDoc.Schemas.Add(schema)
            End Using

            ' Validate the XML document against the schema
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Create a namespace manager and add the "ns" namespace
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            ' Skills.xml has its own namespace URI, distinct from the WorkTypes and
            ' CustomSolutions ones.
            nsmgr.AddNamespace("ns", "http://www.example.com/Skills.xsd")

            Dim selectedSkillSets As XmlNodeList = xmlDoc.SelectNodes($"//ns:Skill", nsmgr)

            ' Loop through each Skill node and create new SkillSet objects
            For Each skillNode As XmlNode In selectedSkillSets
                ' All three children are required; a Skill without SkillID, SkillName or
                ' SkillDescription throws when its InnerText is read.
                Dim newSkillSet As New SkillSet With {
                    .SkillID = Integer.Parse(skillNode.SelectSingleNode("ns:SkillID", nsmgr).InnerText),
                    .SkillName = skillNode.SelectSingleNode("ns:SkillName", nsmgr).InnerText,
                    .SkillDescription = skillNode.SelectSingleNode("ns:SkillDescription", nsmgr).InnerText
                }
                skillSetList.Add(newSkillSet)
            Next
        Else
            MessageBox.Show("Skills.xml file not found in the working folder.")
            ' If we don't find an XML create one with the embedded Skills.xml resource file so we at least have 
            ' defaults to choose from.
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Dim resourceName As String = "GarbeBex.Skills.xml"

            Using stream As Stream = assembly.GetManifestResourceStream(resourceName)
                Using reader As New StreamReader(stream)
                    Dim xmlContent As String = reader.ReadToEnd()

                    ' Write the XML content to the file
                    File.WriteAllText(filePath, xmlContent)

                End Using
            End Using
        End If
        Return skillSetList
    End Function

    ''' <summary>
    '''  Retrieves the next free ID (max ID + 1) from the CustomSolutions.xml
    ''' </summary>
    Public Function GetNextID() As Integer
        ' Scans every CS_ComponentID under the file lock and returns the largest plus one; for
        ' example, IDs 3, 7 and 5 give 8, and a file with no components gives 1. Nothing is
        ' written, so the ID stays free only until another writer adds a component; the conflict
        ' checks in UpdateCustomSolutionInternal catch such a clash.
        Dim xmlDoc As New XmlDocument()
        Dim filePath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        Using RepositoryExportFileLock.Acquire(filePath & ".lock", TimeSpan.FromSeconds(30))
            If File.Exists(filePath) Then
                xmlDoc.Load(filePath)
            Else
                Throw New FileNotFoundException("File not found: " & filePath)
            End If

            ' Load the schema from embedded resource
            Dim assembly As Assembly = Assembly.GetExecutingAssembly()
            Using stream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
                If stream Is Nothing Then
                    Throw New FileNotFoundException("Schema resource not found.")
                End If
                Dim schema As XmlSchema = XmlSchema.Read(stream, AddressOf ValidationCallback)
                xmlDoc.Schemas.Add(schema)
            End Using

            ' Validate the XML document against the schema
            xmlDoc.Validate(AddressOf ValidationCallback)

            ' Create a namespace manager and add the "ns" namespace
            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

            ' Starting at 0 means zero or negative IDs never lift the result above 1.
            Dim maxID As Integer = 0
            For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                Dim currentID As Integer
                ' TryParse lets one bad ID be reported and skipped instead of ending the scan; a
                ' missing CS_ComponentID element still throws on .InnerText.
                If Integer.TryParse(node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText, currentID) Then
                    If currentID > maxID Then
                        maxID = currentID
                    End If
                Else
                    ' The bad text is shown, then ignored: the maximum comes only from parsable
                    ' IDs.
                    MessageBox.Show("Invalid CS_ComponentID found: " & node.SelectSingleNode("ns:CS_ComponentID", nsmgr).InnerText, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next

            Return maxID + 1
        End Using

    End Function

    ''' <summary>
    '''  Updates an existing Custom Solution in the XML file or adds it as a new one.
    '''  Removes any existing tasks and replaces them with the new tasks.
    ''' </summary>
    Public Function UpdateCustomSolution(myCustomSolution As CustomSolution) As Boolean
        ' Public entry point; passing True allows one recovery attempt after an ID or name
        ' conflict.
        Return UpdateCustomSolutionInternal(myCustomSolution, True)
    End Function

    ''' <summary>
    ''' Loads and validates CustomSolutions.xml under the lock, then either rewrites the component
    ''' whose CS_ComponentID matches or appends a new one, revalidates and saves. Returns True after
    ''' the save. Any exception is caught and may trigger one recovery-and-retry; otherwise it is
    ''' shown to the user and reported as False. Recovery can change the caller's CS_ComponentID.
    ''' </summary>
    Private Function UpdateCustomSolutionInternal(myCustomSolution As CustomSolution, allowAutoRecovery As Boolean) As Boolean
        Dim xmlDoc As New XmlDocument()
        Dim filePath As String = IO.Path.Combine(Globals.ThisAddIn.WorkingFolder, "CustomSolutions.xml")

        Try

            ' Everything from load to Save happens under one lock, so other code taking the same
            ' lock cannot write between this read and this save.
            Using RepositoryExportFileLock.Acquire(filePath & ".lock", TimeSpan.FromSeconds(30))
                ' Load the xml
                If File.Exists(filePath) Then
                    xmlDoc.Load(filePath)
                Else
                    Throw New FileNotFoundException("File not found: " & filePath)
                End If

                ' Load the schema from embedded resource
                Dim assembly As Assembly = Assembly.GetExecutingAssembly()
                Using stream As Stream = assembly.GetManifestResourceStream("GarbeBex.CustomSolutions.xsd")
                    If stream Is Nothing Then
                        Throw New FileNotFoundException("Schema resource not found.")
                    End If
                    Dim schema As XmlSchema = XmlSchema.Read(stream, AddressOf ValidationCallback)
                    xmlDoc.Schemas.Add(schema)
                End Using

                ' Validate the XML document against the schema
                xmlDoc.Validate(AddressOf ValidationCallback)

                ' Create a namespace manager and add the "ns" namespace
                Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
                nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions") ' Add the namespace

                ' The integer ID is formatted into the predicate as text, so for example '12' is
                ' compared with the element's string value.
                Dim existingComponent As XmlNode = xmlDoc.SelectSingleNode(String.Format("/ns:CustomSolutions/ns:CustomSolution[ns:CS_ComponentID='{0}']", myCustomSolution.CS_ComponentID), nsmgr)


                If existingComponent IsNot Nothing Then
                    ' An ID match alone is not enough: the stored name must equal the incoming
                    ' name ignoring case. Sending "ramp" for a stored "Ramp" under ID 12 updates
                    ' in place, but sending "Lift" for ID 12 throws.
                    Dim existingComponentName As String = existingComponent.SelectSingleNode("ns:ComponentName", nsmgr).InnerText
                    If Not String.Equals(existingComponentName, myCustomSolution.ComponentName, StringComparison.OrdinalIgnoreCase) Then
                        ' The Catch below treats InvalidOperationException as recoverable;
                        ' throwing another type here would turn off auto recovery for this
                        ' conflict.
                        Throw New InvalidOperationException(
                            String.Format("CustomSolutions ID conflict detected for CS_ComponentID {0}. ", myCustomSolution.CS_ComponentID) &
                            String.Format("Existing item '{0}' does not match '{1}'.", existingComponentName, myCustomSolution.ComponentName)
                        )
                    End If
                    ' Update the XML
                    existingComponent.SelectSingleNode("ns:ComponentName", nsmgr).InnerText = myCustomSolution.ComponentName
                    ' Values are written into the existing elements, so their position in the
                    ' record stays as it was.
                    existingComponent.SelectSingleNode("ns:ComponentDescription", nsmgr).InnerText = myCustomSolution.ComponentDescription
                    ' The boolean value needs to be in lower case to be valid.
                    existingComponent.SelectSingleNode("ns:ComponentOption", nsmgr).InnerText = myCustomSolution.ComponentOption.ToString.ToLower
                    existingComponent.SelectSingleNode("ns:ComponentType", nsmgr).InnerText = myCustomSolution.ComponentType.ToString
                    existingComponent.SelectSingleNode("ns:ComponentCost", nsmgr).InnerText = myCustomSolution.ComponentCost.ToString
                    existingComponent.SelectSingleNode("ns:ModelID", nsmgr).InnerText = myCustomSolution.ModelID.ToString
                    existingComponent.SelectSingleNode("ns:OptionGroupName", nsmgr).InnerText = myCustomSolution.OptionGroupName
                    existingComponent.SelectSingleNode("ns:PartNumber", nsmgr).InnerText = myCustomSolution.PartNumber
                    existingComponent.SelectSingleNode("ns:LeadTime", nsmgr).InnerText = myCustomSolution.LeadTime.ToString

                    ' Handle the Tasks node
                    Dim tasksNode As XmlNode = existingComponent.SelectSingleNode("ns:Tasks", nsmgr)
                    ' Old tasks are discarded wholesale rather than merged, so the stored list
                    ' ends up equal to CSTasks, with the TaskIDs the caller set.
                    If tasksNode IsNot Nothing Then
                        ' Remove existing tasks
                        tasksNode.RemoveAll()
                    Else
                        ' Create the Tasks node if it doesn't exist
                        tasksNode = xmlDoc.CreateElement("Tasks", "http://www.example.com/CustomSolutions")
                        ' A component without Tasks gets a new element appended after its last
                        ' child.
                        existingComponent.AppendChild(tasksNode)
                    End If

                    ' Loop through tasks and update the XML with new tasks
                    For Each task As CustomTask In myCustomSolution.CSTasks
                        ' Each task is written with all twelve children, defaults included, so a
                        ' task read with missing children is saved with those children present.
                        Dim taskElement As XmlElement = xmlDoc.CreateElement("Task", "http://www.example.com/CustomSolutions")
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskID", task.TaskID.ToString()))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskName", task.TaskName))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskDescription", task.TaskDescription))
                        taskElement.AppendChild(CreateElement(xmlDoc, "WorkType", task.WorkType))
                        taskElement.AppendChild(CreateElement(xmlDoc, "SkillSet", task.SkillSet))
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
                    ' No component has this ID, so the name is checked before adding. XPathLiteral
                    ' quotes it so that names containing apostrophes still form a valid predicate.
                    ' This XPath equality is case-sensitive, unlike the ID-branch check and
                    ' FindComponentIdByName.
                    Dim existingComponentByName As XmlNode = xmlDoc.SelectSingleNode(
                        String.Format("/ns:CustomSolutions/ns:CustomSolution[ns:ComponentName={0}]", XPathLiteral(myCustomSolution.ComponentName)),
                        nsmgr
                    )

                    ' A duplicate name under a different ID throws; recovery then finds that
                    ' component's ID by name, and the retry updates it instead of adding a second
                    ' copy. For example, "Ramp Kit" sent as new ID 13 while the file holds it as 9
                    ' ends up updating 9.
                    If existingComponentByName IsNot Nothing Then
                        Throw New InvalidOperationException(
                            String.Format("A custom solution named '{0}' already exists. ", myCustomSolution.ComponentName) &
                            "Please refresh and retry your changes."
                        )
                    End If

                    ' Create a new Component element
                    ' Make sure the CustomSolutions node Exists
                    Dim customSolutionsNode As XmlNode = xmlDoc.SelectSingleNode("/ns:CustomSolutions", nsmgr)
                    ' Creates the root when the query finds none, so the new component has a
                    ' parent to attach to.
                    If customSolutionsNode Is Nothing Then
                        ' Create the CustomSolutions node if it doesn't exist
                        customSolutionsNode = xmlDoc.CreateElement("CustomSolutions", "http://www.example.com/CustomSolutions")
                        xmlDoc.AppendChild(customSolutionsNode)
                    End If

                    ' Children are appended in the same order LoadCustomSolutions reads them; if
                    ' the schema defines a sequence, reordering these lines makes the revalidation
                    ' below fail.
                    Dim newComponent As XmlElement = xmlDoc.CreateElement("CustomSolution", "http://www.example.com/CustomSolutions")
                    newComponent.AppendChild(CreateElement(xmlDoc, "CS_ComponentID", myCustomSolution.CS_ComponentID.ToString()))
                    newComponent.AppendChild(CreateElement(xmlDoc, "ComponentName", myCustomSolution.ComponentName))
                    newComponent.AppendChild(CreateElement(xmlDoc, "ComponentCost", myCustomSolution.ComponentCost.ToString()))
                    newComponent.AppendChild(CreateElement(xmlDoc, "ComponentDescription", myCustomSolution.ComponentDescription))
                    ' Lower-cased as in the update branch, giving "true" or "false".
                    newComponent.AppendChild(CreateElement(xmlDoc, "ComponentOption", myCustomSolution.ComponentOption.ToString.ToLower))
                    newComponent.AppendChild(CreateElement(xmlDoc, "ComponentType", myCustomSolution.ComponentType))
                    newComponent.AppendChild(CreateElement(xmlDoc, "LeadTime", myCustomSolution.LeadTime.ToString))
                    newComponent.AppendChild(CreateElement(xmlDoc, "ModelID", myCustomSolution.ModelID.ToString()))
                    newComponent.AppendChild(CreateElement(xmlDoc, "OptionGroupName", myCustomSolution.OptionGroupName))
                    newComponent.AppendChild(CreateElement(xmlDoc, "PartNumber", myCustomSolution.PartNumber))

                    ' Tasks is created even for an empty CSTasks, so every new component has the
                    ' element LoadCustomTasks looks under.
                    Dim tasksNode As XmlElement = xmlDoc.CreateElement("Tasks", "http://www.example.com/CustomSolutions")
                    For Each task As CustomTask In myCustomSolution.CSTasks
                        Dim taskElement As XmlElement = xmlDoc.CreateElement("Task", "http://www.example.com/CustomSolutions")
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskID", task.TaskID.ToString()))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskName", task.TaskName))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskDescription", task.TaskDescription))
                        taskElement.AppendChild(CreateElement(xmlDoc, "WorkType", task.WorkType))
                        taskElement.AppendChild(CreateElement(xmlDoc, "SkillSet", task.SkillSet))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskWork", task.TaskWork.ToString()))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskDuration", task.TaskDuration.ToString()))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskResource", task.TaskResource))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskPredessors", task.TaskPredessors))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskSuccessors", task.TaskSuccessors))
                        taskElement.AppendChild(CreateElement(xmlDoc, "TaskNotes", task.TaskNotes))
                        taskElement.AppendChild(CreateElement(xmlDoc, "OutlineLevel", task.OutlineLevel.ToString))
                        tasksNode.AppendChild(taskElement)
                    Next

                    newComponent.AppendChild(tasksNode)
                    ' Appended last, so the new component follows the existing ones in file order.
                    customSolutionsNode.AppendChild(newComponent)

                End If

                ' Save the updated XML
                Dim validationFailed As Boolean = False
                ' The document is validated again after the edits, because strings taken from the
                ' object may not fit the schema. The lambda still shows each message through
                ' ValidationCallback and also records whether any had Error severity, which
                ' ValidationCallback alone cannot report back.
                xmlDoc.Validate(Sub(s As Object, a As ValidationEventArgs)
                                    ValidationCallback(s, a)
                                    ' Warnings are shown but do not set the flag, so they do not
                                    ' block the save.
                                    If a.Severity = XmlSeverityType.Error Then validationFailed = True
                                End Sub)  ' Validate against schema
                If validationFailed Then
                    ' Throwing before Save leaves CustomSolutions.xml unchanged on disk; this
                    ' exception type is not an InvalidOperationException, so no recovery is tried.
                    Throw New XmlSchemaValidationException("The updated document does not match the schema.")
                End If
                ' Save overwrites the file while the lock is still held.
                xmlDoc.Save(filePath)

                Return True
            End Using

        Catch ex As Exception
            ' Log error or show a message to the user
            If allowAutoRecovery AndAlso TypeOf ex Is InvalidOperationException Then
                ' Recovery runs only on the first attempt and only for InvalidOperationException,
                ' such as the ID and name conflicts above. By the time the Catch runs, the Using
                ' has released the lock, so the helpers can take it again. The retry passes False,
                ' so a second failure falls through to the message instead of recursing.
                If TryAutoRecoverCustomSolutionConflict(myCustomSolution, filePath) Then
                    Return UpdateCustomSolutionInternal(myCustomSolution, False)
                End If
            End If

            ' Built for CustomSolutions.xml and appended to the error text whatever the cause of
            ' the failure.
            Dim recoveryInstruction As String = RepositoryExportFileLock.BuildRecoveryInstruction("CustomSolutions.xml")

            MessageBox.Show(
                "An error occurred while updating the custom solution xml: " & ex.Message & vbCrLf & vbCrLf & recoveryInstruction,
                "Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
            ' False is the only failure signal to callers; the exception itself is not rethrown.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Calls TemplateFileManager.DownloadFile, then chooses an ID for the component: the one
    ''' already stored under its name if there is one, else the next free ID from GetNextID. It
    ''' writes that ID straight into myCustomSolution and returns True whenever no exception occurs.
    ''' </summary>
    Private Function TryAutoRecoverCustomSolutionConflict(myCustomSolution As CustomSolution, filePath As String) As Boolean
        Try
            Dim templateFileManager As New TemplateFileManager()
            ' DownloadFile runs before any lookup, so the name search and GetNextID read the file
            ' as it is after that call.
            templateFileManager.DownloadFile()

            Dim existingId As Integer? = FindComponentIdByName(myCustomSolution.ComponentName, filePath)
            If existingId.HasValue Then
                myCustomSolution.CS_ComponentID = existingId.Value
            Else
                ' No stored component has this name, so it gets max ID + 1 and the retry adds it
                ' as new; for example, a conflict on ID 12 in a file whose highest ID is 12
                ' retries with 13.
                myCustomSolution.CS_ComponentID = GetNextID()
            End If

            Return True
        Catch
            ' Any failure here, including one in DownloadFile, ends recovery and lets the caller
            ' show its original error.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a component's ID by name, ignoring case, under the same lock but without schema
    ''' validation. Returns Nothing for a blank name, a missing file, no match, or a first match
    ''' whose ID element is missing or not a number; in those last cases later components with the
    ''' same name are not checked.
    ''' </summary>
    Private Function FindComponentIdByName(componentName As String, filePath As String) As Integer?
        If String.IsNullOrWhiteSpace(componentName) Then
            Return Nothing
        End If

        Dim xmlDoc As New XmlDocument()
        Using RepositoryExportFileLock.Acquire(filePath & ".lock", TimeSpan.FromSeconds(30))
            If Not File.Exists(filePath) Then
                ' Returning inside the Using still releases the lock.
                Return Nothing
            End If

            xmlDoc.Load(filePath)

            Dim nsmgr As New XmlNamespaceManager(xmlDoc.NameTable)
            nsmgr.AddNamespace("ns", "http://www.example.com/CustomSolutions")

            For Each node As XmlNode In xmlDoc.SelectNodes("/ns:CustomSolutions/ns:CustomSolution", nsmgr)
                Dim componentNameNode As XmlNode = node.SelectSingleNode("ns:ComponentName", nsmgr)
                If componentNameNode Is Nothing Then
                    ' A component with no name element cannot match, so it is skipped rather than
                    ' throwing.
                    Continue For
                End If

                If Not String.Equals(componentNameNode.InnerText, componentName, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim componentIdNode As XmlNode = node.SelectSingleNode("ns:CS_ComponentID", nsmgr)
                If componentIdNode Is Nothing Then
                    ' The first name match decides the result; when it has no ID element, the
                    ' search ends with Nothing.
                    Return Nothing
                End If

                Dim parsedId As Integer
                If Integer.TryParse(componentIdNode.InnerText, parsedId) Then
                    Return parsedId
                End If

                ' An unparsable ID also ends the search, and TryAutoRecoverCustomSolutionConflict
                ' then falls back to GetNextID.
                Return Nothing
            Next
        End Using

        Return Nothing
    End Function

    ''' <summary>
    '''  Builds a quoted XPath string literal that may contain apostrophes and quotes
    ''' </summary>
    Private Function XPathLiteral(value As String) As String
        ' Picks a quoting form XPath 1.0 can parse, since its string literals have no escape
        ' sequences: single quotes when the value has no apostrophe, double quotes when it has
        ' apostrophes but no double quotes, otherwise a concat of pieces. Nothing is treated as an
        ' empty string, giving ''.
        If value Is Nothing Then value = String.Empty
        If Not value.Contains("'") Then Return "'" & value & "'"
        ' For example, O'Brien is wrapped in double quotes as "O'Brien".
        If Not value.Contains("""") Then Return """" & value & """"
        ' Each apostrophe closes the current single-quoted piece, inserts a double-quoted
        ' apostrophe and reopens; for example, a'b"c becomes concat('a', "'", 'b"c').
        Return "concat('" & value.Replace("'", "', ""'"", '") & "')"
    End Function

    ''' <summary>
    '''  Creates a formated element for the xml update
    ''' </summary>
    Private Function CreateElement(xmlDoc As XmlDocument, name As String, value As String) As XmlElement
        ' Every element is created in the CustomSolutions namespace so the ns: queries in this
        ' class find it; an element with no namespace would not match those queries.
        Dim element As XmlElement = xmlDoc.CreateElement(name, "http://www.example.com/CustomSolutions")
        ' Setting InnerText escapes characters such as < and &, so values are stored as text,
        ' never as markup.
        element.InnerText = value
        Return element
    End Function

    ''' <summary>
    '''  Callback for validating the XML against the schema
    ''' </summary>
    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' Errors and warnings are only shown. With a handler supplied, XmlSchema.Read and
        ' XmlDocument.Validate do not throw for them, so callers carry on with the document.
        ' The update path checks for errors itself before its Save.
        MessageBox.Show("Validation error: " & args.Message, "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Class
