''' <summary>
''' Produces field-level change records for a task, either against the cells of an existing
''' Smartsheet row (ComputeDelta) or between two task snapshots (Compare). Both paths gather
''' FieldDelta entries through small helpers that share AreEqual. AreEqual treats numbers within a
''' tolerance as equal and compares dates after parsing. The result is None when nothing differs and
''' Updated otherwise; only Compare can report Created or Deleted. FieldDelta carries the field or
''' column name with its old and new values.
''' </summary>
Public Class DeltaEngine
    Implements IDeltaEngine

    ''' <summary>
    ''' A missing cell counts as Nothing, so a task value of Nothing against an absent column is not
    ''' a change. The task and the row's Cells are dereferenced, so neither may be Nothing.
    ''' </summary>
    Public Function ComputeDelta(existing As RowData, task As ProjectTask) As DeltaResult Implements IDeltaEngine.ComputeDelta
        Dim delta As New DeltaResult() With {
        .TaskId = task.UniqueId,
        .ProviderSource = "Smartsheet",
        .ChangeType = DeltaChangeType.None
    }

        Dim changes As New List(Of FieldDelta)

        ' Compare values against the existing cells of the Smartsheet row
        CompareCell(changes, existing, SmartsheetColumnNames.TaskName, task.Name)
        CompareCell(changes, existing, SmartsheetColumnNames.Start, task.Start)
        CompareCell(changes, existing, SmartsheetColumnNames.Finish, task.Finish)
        CompareCell(changes, existing, SmartsheetColumnNames.Duration, task.Duration)
        CompareCell(changes, existing, SmartsheetColumnNames.PercentComplete, task.PercentComplete)
        CompareCell(changes, existing, SmartsheetColumnNames.Notes, task.Notes)
        CompareCell(changes, existing, SmartsheetColumnNames.WorkType, task.WorkType)

        If changes.Count = 0 Then
            delta.ChangeType = DeltaChangeType.None
            Return delta
        End If

        delta.ChangeType = DeltaChangeType.Updated
        delta.FieldChanges.AddRange(changes)
        Return delta
    End Function

    ''' <summary>
    ''' The null checks run in a fixed order: both missing gives None, only the old task missing
    ''' gives Created, and only the new task missing gives Deleted. These three cases return without
    ''' any field changes.
    ''' </summary>
    Public Function Compare(ByVal oldTask As ProjectTask, ByVal newTask As ProjectTask) As DeltaResult Implements IDeltaEngine.Compare
        Dim delta As New DeltaResult() With {
            .TaskId = If(newTask?.UniqueId, oldTask?.UniqueId),
            .ProviderSource = DetectSource(oldTask, newTask)
        }
        With delta

            If oldTask Is Nothing AndAlso newTask Is Nothing Then
                .ChangeType = DeltaChangeType.None
                Return delta
            End If

            If oldTask Is Nothing Then
                .ChangeType = DeltaChangeType.Created
                Return delta
            End If

            If newTask Is Nothing Then
                .ChangeType = DeltaChangeType.Deleted
                Return delta
            End If

            Dim changes As New List(Of FieldDelta)()

            CompareValue(changes, NameOf(ProjectTask.Name), oldTask.Name, newTask.Name)
            CompareValue(changes, NameOf(ProjectTask.Start), oldTask.Start, newTask.Start)
            CompareValue(changes, NameOf(ProjectTask.Finish), oldTask.Finish, newTask.Finish)
            CompareValue(changes, NameOf(ProjectTask.Duration), oldTask.Duration, newTask.Duration)
            CompareValue(changes, NameOf(ProjectTask.PercentComplete), oldTask.PercentComplete, newTask.PercentComplete)
            CompareValue(changes, NameOf(ProjectTask.Notes), oldTask.Notes, newTask.Notes)
            CompareValue(changes, NameOf(ProjectTask.WorkType), oldTask.WorkType, newTask.WorkType)

            ' Extra fields are reported per key, named like "Fields.Cost".
            CompareDictionaries(changes, NameOf(ProjectTask.Fields), oldTask.Fields, newTask.Fields)

            If changes.Count = 0 Then
                .ChangeType = DeltaChangeType.None
            Else
                .ChangeType = DeltaChangeType.Updated
                .FieldChanges.AddRange(changes)
            End If
        End With
        Return delta
    End Function

    Private Sub CompareValue(changes As List(Of FieldDelta),
                             fieldName As String,
                             oldValue As Object,
                             newValue As Object)

        If AreEqual(oldValue, newValue) Then Return

        changes.Add(New FieldDelta() With {
        .FieldName = fieldName,
        .OldValue = oldValue,
        .NewValue = newValue
    })
    End Sub

    Private Sub CompareDictionaries(changes As List(Of FieldDelta),
                                prefix As String,
                                oldDict As IDictionary(Of String, Object),
                                newDict As IDictionary(Of String, Object))

        ' A Nothing dictionary is treated as empty, so every key of the other side is reported
        ' against a Nothing value.
        Dim oldKeys = If(oldDict?.Keys, Enumerable.Empty(Of String))
        Dim newKeys = If(newDict?.Keys, Enumerable.Empty(Of String))

        ' The merged key set ignores case and keeps the spelling first seen, from oldDict. Each
        ' lookup below then uses that dictionary's own comparer.
        Dim allKeys = New HashSet(Of String)(oldKeys, StringComparer.OrdinalIgnoreCase)
        allKeys.UnionWith(newKeys)

        For Each key In allKeys

            Dim oldVal As Object = Nothing
            Dim newVal As Object = Nothing

            If oldDict IsNot Nothing AndAlso oldDict.ContainsKey(key) Then
                oldVal = oldDict(key)
            End If

            If newDict IsNot Nothing AndAlso newDict.ContainsKey(key) Then
                newVal = newDict(key)
            End If

            ' An absent key and a key holding Nothing both read as Nothing, so the two cases are
            ' not reported as a difference.
            If Not AreEqual(oldVal, newVal) Then
                changes.Add(New FieldDelta() With {
                .FieldName = $"{prefix}.{key}",
                .OldValue = oldVal,
                .NewValue = newVal
            })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks run in order: nulls, then numbers, then dates, then Object.Equals.
    ''' </summary>
    Private Function AreEqual(a As Object, b As Object) As Boolean

        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing OrElse b Is Nothing Then Return False

        ' IsNumeric also accepts numeric strings, so "12" equals 12.0. The tolerance makes 0.5 and
        ' 0.5000004 equal, while 0.5 and 0.50001 differ.
        If IsNumeric(a) AndAlso IsNumeric(b) Then
            Dim da = Convert.ToDouble(a)
            Dim db = Convert.ToDouble(b)
            Return Math.Abs(da - db) < 0.000001
        End If

        ' Only one side needs to be a Date; both are parsed from their text. If either parse
        ' fails, the comparison falls through to Equals.
        If TypeOf a Is Date OrElse TypeOf b Is Date Then
            Dim da As Date
            Dim db As Date

            If Date.TryParse(a.ToString(), da) AndAlso
               Date.TryParse(b.ToString(), db) Then
                Return da = db
            End If
        End If

        Return a.Equals(b)
    End Function

    ''' <summary>
    ''' Metadata from the new task wins unless it is Nothing or empty; otherwise the old task's is
    ''' used. The "Source" entry is returned, or Nothing when that entry is absent.
    ''' </summary>
    Private Function DetectSource(oldTask As ProjectTask, newTask As ProjectTask) As String

        Dim md = newTask?.ProviderMetadata
        If md Is Nothing OrElse md.Count = 0 Then md = oldTask?.ProviderMetadata

        If md IsNot Nothing AndAlso md.ContainsKey("Source") Then
            Return CStr(md("Source"))
        End If

        Return Nothing
    End Function

    Private Sub CompareCell(changes As List(Of FieldDelta), row As RowData, columnName As String, newValue As Object)
        Dim oldValue As Object = Nothing

        If row.Cells.ContainsKey(columnName) Then
            oldValue = row.Cells(columnName)
        End If

        If AreEqual(oldValue, newValue) Then Return

        changes.Add(New FieldDelta() With {
        .FieldName = columnName,
        .OldValue = oldValue,
        .NewValue = newValue
    })
    End Sub

End Class

''' <summary>
''' FieldName holds a ProjectTask property name, a "Fields.key" name or a Smartsheet column name,
''' depending on which comparison produced it.
''' </summary>
Public Class FieldDelta
    Public Property FieldName As String
    Public Property OldValue As Object
    Public Property NewValue As Object
End Class
