''' <summary>
''' Extended task model with provider-specific fields.
''' </summary>
Public Class ProjectTask
    ''' <summary>
    ''' UniqueId is a string, while Id is a nullable Integer.
    ''' </summary>
    Public Property UniqueId As String
    Public Property Id As Integer?
    Public Property Name As String
    ''' <summary>
    ''' The dates and numbers are nullable, so a task can hold no value for any of them.
    ''' </summary>
    Public Property Start As Date?
    Public Property Finish As Date?
    Public Property Duration As Double?
    Public Property PercentComplete As Double?
    Public Property RemainingWork As Double?
    Public Property ActualStart As Date?
    Public Property ActualFinish As Date?
    Public Property OutlineLevel As String
    Public Property ParentId As String
    ''' <summary>
    ''' As a Short, the value must fit in -32768 to 32767.
    ''' </summary>
    Public Property SortOrder As Short?
    Public Property ActualWork As Double?
    Public Property WorkHours As Double?
    Public Property Notes As String
    Public Property WorkType As String
    Public Property JiraKey As String
    Public Property Fields As Dictionary(Of String, Object)
    Public Property ProviderMetadata As Dictionary(Of String, Object)

    ''' <summary>
    ''' Both dictionaries exist from construction on, so callers can add entries straight away.
    ''' </summary>
    Public Sub New()
        Fields = New Dictionary(Of String, Object)()
        ProviderMetadata = New Dictionary(Of String, Object)()
    End Sub
End Class
