' Stand-in for Microsoft Project's project files (Microsoft.Office.Interop.MSProject): a project is saved
' as a plain XML file of the stand-in's own, whatever the file's extension. Every plain value of the
' project, its tasks, resources, assignments, custom fields and table columns is written as
' <F name="field" type="TypeCode">value</F> and the properties as <Property name="..." type="...">.
Namespace Global.Microsoft.Office.Interop.MSProject

    Friend Module ProjectFile
        Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Friend Function ToXml(project As Project) As XElement
            Dim x = Plain("Project", project)
            x.Add(project.DocumentProperties.Select(Function(p) Value(New XElement("Property", New XAttribute("name", p.Key)), p.Value)))
            x.Add(project.CustomFields.Values.Select(Function(f) Plain("CustomField", f)))
            x.Add(project.Tables.Select(Function(t) New XElement("Table", New XAttribute("name", t.Key), t.Value.Select(Function(c) Plain("Column", c)))))
            x.Add(Plain("SummaryTask", project.SummaryTask))
            x.Add(project.TaskList.Select(Function(t) Plain("Task", t)))
            x.Add(project.ResourceList.Select(Function(r) Plain("Resource", r)))
            x.Add(project.AssignmentList.Select(Function(a) Plain("Assignment", a)))
            Return x
        End Function

        Friend Sub Save(project As Project, fullPath As String)
            Dim folder = Path.GetDirectoryName(fullPath)
            ' Any missing folders on the path are created here, so saving into a folder that does
            ' not exist succeeds in this stub, unlike Project, where saving to a folder that does
            ' not exist fails.
            If folder <> "" Then Directory.CreateDirectory(folder)
            project.SetFile(fullPath)
            project.Snapshot.Save(fullPath)
        End Sub

        Friend Function Load(app As Application, fullPath As String) As Project
            Dim x = XElement.Load(fullPath)
            Dim project = Fill(x, New Project(app, ""))
            For Each e In x.Elements("Property")
                project.DocumentProperties(e.@name) = Parse(e)
            Next
            For Each e In x.Elements("CustomField")
                Dim field = Fill(e, New CustomField())
                project.CustomFields(field.Id) = field
            Next
            project.Tables.Clear()
            For Each e In x.Elements("Table")
                project.Tables(e.@name) = e.Elements("Column").Select(Function(c) Fill(c, New Column())).ToList()
            Next
            Fill(x.Element("SummaryTask"), project.SummaryTask)
            ' Creating the items below draws unique IDs; their saved IDs are read into them instead.
            Dim nextUid = project.NextUid
            project.TaskList.AddRange(x.Elements("Task").Select(Function(e) Fill(e, New Task(project, 1))))
            project.ResourceList.AddRange(x.Elements("Resource").Select(Function(e) Fill(e, New Resource(project))))
            project.AssignmentList.AddRange(x.Elements("Assignment").Select(Function(e) Fill(e, New Assignment(project))))
            project.NextUid = nextUid
            project.SetFile(fullPath)
            Return project
        End Function

        ''' <summary>An element with the object's fields that hold text, numbers, dates or enum values.</summary>
        Private Function Plain(name As String, item As Object) As XElement
            Dim x As New XElement(name)
            For Each field In item.GetType().GetFields(Flags)
                Dim v = field.GetValue(item)
                If v IsNot Nothing AndAlso (TypeOf v Is String OrElse TypeOf v Is Date OrElse v.GetType().IsPrimitive OrElse v.GetType().IsEnum) Then
                    x.Add(Value(New XElement("F", New XAttribute("name", field.Name)), v))
                End If
            Next
            Return x
        End Function

        Private Function Value(x As XElement, v As Object) As XElement
            If v.GetType().IsEnum Then v = Convert.ChangeType(v, [Enum].GetUnderlyingType(v.GetType()))
            x.SetAttributeValue("type", Type.GetTypeCode(v.GetType()).ToString())
            If TypeOf v Is Date Then
                x.Value = CDate(v).ToString("o", CultureInfo.InvariantCulture)
            ElseIf TypeOf v Is Double Then
                x.Value = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            Else
                x.Value = Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            Return x
        End Function

        Private Function Parse(x As XElement) As Object
            Dim code = CType([Enum].Parse(GetType(TypeCode), x.@type), TypeCode)
            If code = TypeCode.DateTime Then Return Date.Parse(x.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            Return Convert.ChangeType(x.Value, code, CultureInfo.InvariantCulture)
        End Function

        Private Function Fill(Of T)(x As XElement, item As T) As T
            For Each e In x.Elements("F")
                Dim field = item.GetType().GetField(e.@name, Flags)
                If field Is Nothing Then Continue For
                Dim v = Parse(e)
                field.SetValue(item, If(field.FieldType.IsEnum, [Enum].ToObject(field.FieldType, v), v))
            Next
            Return item
        End Function
    End Module

End Namespace
