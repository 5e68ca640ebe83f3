' Stand-in for Microsoft Project's object model (Microsoft.Office.Interop.MSProject): the enumerations
' the add-in uses, the field ids behind PjField/PjCustomField, argument helpers and the working-time
' calendar. Field ids are the stand-in's own; the add-in only needs PjField and PjCustomField to agree.
Namespace Global.Microsoft.Office.Interop.MSProject

    Public Enum PjField
        pjTaskText1 = FieldIds.TaskBase + 51
        pjTaskText2 = FieldIds.TaskBase + 52
        pjTaskText3 = FieldIds.TaskBase + 53
        pjTaskNumber1 = FieldIds.TaskBase + 101
        pjTaskNumber2 = FieldIds.TaskBase + 102
        pjTaskNumber3 = FieldIds.TaskBase + 103
        pjResourceText2 = FieldIds.ResourceBase + 52
        pjResourceNumber1 = FieldIds.ResourceBase + 101
    End Enum

    Public Enum PjCustomField
        pjCustomTaskText1 = PjField.pjTaskText1
        pjCustomTaskText3 = PjField.pjTaskText3
    End Enum

    Public Enum PjFieldType
        pjTask = 0
        pjProject = 2
    End Enum

    Public Enum PjResourceTypes
        pjResourceTypeWork = 0
        pjResourceTypeMaterial = 1
    End Enum

    Public Enum PjSaveType
        pjDoNotSave = 0
        pjSave = 1
        pjPromptSave = 2
    End Enum

    Public Enum PjProjectUpdate
        pj0to100Percent = 1
        pjReschedule = 2
    End Enum

    Public Enum PjAssignmentTimescaledData
        pjAssignmentTimescaledWork = 0
        pjAssignmentTimescaledActualWork = 2
    End Enum

    Public Enum PjTimescaleUnit
        pjTimescaleWeeks = 3
    End Enum

    Public Enum PjTaskFixedType
        pjFixedWork = 2
    End Enum

    Public Enum PjSummaryCalc
        pjCalcNone = 0
    End Enum

    Public Enum PjCustomFieldAttribute
        pjFieldAttributeValueList = 2
    End Enum

    Public Enum PjCustomOutlineCodeSequence
        pjCustomOutlineCodeCharacters = 3
    End Enum

    Public Enum PjUnit
        pjDay = 7
    End Enum

    Public Enum PjListOrder
        pjListOrderAscending = 1
    End Enum

    Public Enum PjTimelineShowHide
        pjTimelineShowHideTimescale = 2
    End Enum

    Public Enum PjLevelPeriodBasis
        pjWeekByWeek = 4
    End Enum

    Public Enum PjLevelOrder
        pjLevelStandard = 1
    End Enum

    Public Enum PjFileFormat
        pjMPP = 0
    End Enum

    Public Enum PjConstraint
        pjASAP = 0
    End Enum

    ''' <summary>
    ''' Custom field ids: an entity base plus 50 + n for Text n, 100 + n for Number n and 150 + n
    ''' for Flag n. The fields are those that Task and Resource have as properties.
    ''' </summary>
    Friend Module FieldIds
        Friend Const TaskBase As Integer = 188743680
        Friend Const ResourceBase As Integer = 205520896
        Private ReadOnly Families As String() = {"Text", "Number", "Flag"}

        Private Function Exists(id As Integer, name As String) As Boolean
            Return If(id >= ResourceBase, GetType(Resource), GetType(Task)).GetProperty(name) IsNot Nothing
        End Function

        ''' <summary>The id of an internal field name such as "Text28", or 0 when it is none.</summary>
        Friend Function IdOf(name As String, base As Integer) As Integer
            Dim m = Regex.Match(If(name, ""), "^\s*(Text|Number|Flag)(\d{1,2})\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return 0
            Dim family = Array.FindIndex(Families, Function(f) String.Equals(f, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
            Dim id = base + 50 * (family + 1) + CInt(m.Groups(2).Value)
            Return If(Exists(id, Families(family) & CInt(m.Groups(2).Value)), id, 0)
        End Function

        ''' <summary>The internal name of a field id, e.g. "Text1"; an unknown id throws.</summary>
        Friend Function NameOfId(id As Integer) As String
            Dim offset = id - If(id >= ResourceBase, ResourceBase, TaskBase)
            Dim family = (offset - 1) \ 50 - 1
            Dim name = If(family >= 0 AndAlso family <= 2, Families(family) & (offset - 50 * (family + 1)), "")
            If name = "" OrElse Not Exists(id, name) Then Throw New ArgumentException("The field id " & id & " is not a field of this project.")
            Return name
        End Function
    End Module

    Friend Module Args
        ''' <summary>True when an optional argument was passed (neither left out nor Type.Missing).</summary>
        Friend Function Given(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is Missing
        End Function

        ''' <summary>The first number in a value such as 50, "$1,200" or "$50.00/h"; 0 when there is none.</summary>
        Friend Function Num(value As Object) As Double
            If value Is Nothing Then Return 0
            If IsNumeric(value) Then Return CDbl(value)
            Dim m = Regex.Match(CStr(value).Replace(",", ""), "-?\d+(\.\d+)?")
            Return If(m.Success, Double.Parse(m.Value, CultureInfo.InvariantCulture), 0)
        End Function
    End Module

    ''' <summary>
    ''' The standard calendar: Monday to Friday, 08:00-12:00 and 13:00-17:00, so a day is 480
    ''' minutes and a week 2,400. Durations and work are minutes.
    ''' </summary>
    Friend Module WorkTime
        Private ReadOnly Periods As Integer(,) = {{480, 720}, {780, 1020}}

        Private Function IsWorkday(day As Date) As Boolean
            Return day.DayOfWeek <> DayOfWeek.Saturday AndAlso day.DayOfWeek <> DayOfWeek.Sunday
        End Function

        ''' <summary>Working minutes between two moments.</summary>
        Friend Function Between(a As Date, b As Date) As Double
            Dim total As Double = 0
            Dim day = a.Date
            Do While day < b
                If IsWorkday(day) Then
                    For i = 0 To 1
                        Dim s = day.AddMinutes(Periods(i, 0)), e = day.AddMinutes(Periods(i, 1))
                        If s < a Then s = a
                        If e > b Then e = b
                        If e > s Then total += (e - s).TotalMinutes
                    Next
                End If
                day = day.AddDays(1)
            Loop
            Return total
        End Function

        ''' <summary>The moment a number of working minutes after (or, when negative, before) d.</summary>
        Friend Function Add(d As Date, minutes As Double) As Date
            If minutes = 0 Then Return d
            Dim forward = minutes > 0, left = Math.Abs(minutes)
            Dim day = d.Date
            Do
                If IsWorkday(day) Then
                    For k = 0 To 1
                        Dim i = If(forward, k, 1 - k)
                        Dim s = day.AddMinutes(Periods(i, 0)), e = day.AddMinutes(Periods(i, 1))
                        If forward AndAlso s < d Then s = d
                        If Not forward AndAlso e > d Then e = d
                        If e > s Then
                            Dim avail = (e - s).TotalMinutes
                            If left <= avail Then Return If(forward, s.AddMinutes(left), e.AddMinutes(-left))
                            left -= avail
                        End If
                    Next
                End If
                day = day.AddDays(If(forward, 1, -1))
            Loop
        End Function

        ''' <summary>
        ''' Minutes in a duration or work value: a number is minutes already; text such as "5d",
        ''' "3h", "2w", "30m" or "1mo" is converted, and text without a unit is days.
        ''' </summary>
        Friend Function Minutes(value As Object) As Double
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return 0
            If Not TypeOf value Is String Then Return CDbl(value)
            Dim m = Regex.Match(CStr(value), "^\s*(-?[\d.,]+)\s*([a-z]*)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("""" & CStr(value) & """ is not a duration.")
            Dim n = CDbl(m.Groups(1).Value)
            Dim unit = m.Groups(2).Value.ToLowerInvariant()
            If unit.StartsWith("mo") Then Return n * 9600
            If unit.StartsWith("m") Then Return n
            If unit.StartsWith("h") Then Return n * 60
            If unit.StartsWith("w") Then Return n * 2400
            Return n * 480
        End Function
    End Module

End Namespace
