''' <summary>
''' Plain data holders with no behavior. A CustomSolution component carries its cost, lead time and
''' a list of CustomTask records. WorkTypes and SkillSets each wrap a list of lookup entries. The
''' two quote documents hold per-component lines, for sales and for cost and margin, and these lines
''' share CS_ComponentID with CustomSolution. Nothing here computes totals or margins, so callers
''' must fill them in.
''' </summary>
Public Class CustomSolution
    Public Property CS_ComponentID As Integer
    Public Property ComponentName As String
    Public Property ComponentDescription As String
    Public Property ComponentOption As Boolean
    Public Property ComponentType As String
    Public Property ComponentCost As Integer
    Public Property ModelID As String
    Public Property OptionGroupName As String
    Public Property PartNumber As String
    Public Property LeadTime As Integer
    ''' <summary>
    ''' No initializer, so this is Nothing on a new instance until a list is assigned.
    ''' </summary>
    Public Property CSTasks As List(Of CustomTask)
End Class

Public Class CustomTask
    Public Property TaskID As Integer
    Public Property TaskName As String
    Public Property TaskDescription As String
    Public Property WorkType As String
    Public Property SkillSet As String
    Public Property TaskWork As Integer
    Public Property TaskDuration As Integer
    Public Property TaskResource As String
    ''' <summary>
    ''' Predecessors and successors are single free-form strings, so no task links are checked here.
    ''' </summary>
    Public Property TaskPredessors As String
    Public Property TaskSuccessors As String
    Public Property TaskNotes As String
    Public Property OutlineLevel As Integer
End Class

Public Class WorkTypes
    ''' <summary>
    ''' Unlike the quote Lines lists, this starts as Nothing.
    ''' </summary>
    Public Property WTypes As List(Of WorkType)
End Class

Public Class WorkType
    Public Property WorkTypeID As Integer
    Public Property WorkTypeName As String
    Public Property WorkTypeDescription As String
    Public Property WorkTypeTaskPrefix As String
    ''' <summary>
    ''' Recommended skill sets are one string, not references to SkillSet entries.
    ''' </summary>
    Public Property WorkTypeRecommendedSkillSets As String
End Class

Public Class SkillSets
    Public Property Skills As List(Of SkillSet)
End Class

Public Class SkillSet
    Public Property SkillID As Integer
    Public Property SkillName As String
    Public Property SkillDescription As String
End Class

Public Class QuoteSalesDocument
    Public Property QuoteId As String = String.Empty
    ''' <summary>
    ''' Set once, in UTC, when the object is constructed, and not updated afterwards.
    ''' </summary>
    Public Property CreatedUtc As DateTime = DateTime.UtcNow
    Public Property Currency As String = "USD"
    ''' <summary>
    ''' As New creates an empty list, so Lines is never Nothing right after construction.
    ''' </summary>
    Public Property Lines As New List(Of QuoteSalesLine)
End Class

Public Class QuoteSalesLine
    Public Property CS_ComponentID As Integer
    Public Property ComponentName As String = String.Empty
    Public Property PartNumber As String = String.Empty
    Public Property Quantity As Integer
    Public Property UnitSalesPrice As Decimal
    ''' <summary>
    ''' Stored independently, so nothing keeps it equal to Quantity times UnitSalesPrice.
    ''' </summary>
    Public Property LineSalesTotal As Decimal
End Class

Public Class QuoteMarginDocument
    Public Property QuoteId As String = String.Empty
    Public Property CalculatedUtc As DateTime = DateTime.UtcNow
    Public Property Currency As String = "USD"
    Public Property Lines As New List(Of QuoteMarginLine)
End Class

Public Class QuoteMarginLine
    Public Property CS_ComponentID As Integer
    Public Property ComponentName As String = String.Empty
    Public Property PartNumber As String = String.Empty
    Public Property Quantity As Integer
    Public Property UnitCost As Decimal
    Public Property LaborCost As Decimal
    Public Property TotalCost As Decimal
    Public Property SalesTotal As Decimal
    ''' <summary>
    ''' Stored as given; nothing derives it from TotalCost and SalesTotal.
    ''' </summary>
    Public Property MarginPercent As Decimal
End Class
