''' <summary>
''' Result of delta computation between local and remote tasks.
''' </summary>
Public Class DeltaResult
    Public Property ChangeType As DeltaChangeType
    Public Property TaskId As String
    Public Property ProviderSource As String
    ''' <summary>
    ''' Starts as an empty list, so a fresh instance can be iterated without a null check.
    ''' </summary>
    Public Property FieldChanges As List(Of FieldDelta)

    Public Sub New()
        FieldChanges = New List(Of FieldDelta)()
    End Sub

    ' Compatibility helpers for legacy callers
    Public Property Changes As List(Of FieldDelta)
        Get
            Return FieldChanges
        End Get
        Set(value As List(Of FieldDelta))
            ' Assigning Nothing through Changes stores an empty list instead.
            FieldChanges = If(value, New List(Of FieldDelta)())
        End Set
    End Property

    Public Property HasChanges As Boolean
        Get
            Return ChangeType <> DeltaChangeType.None
        End Get
        Set(value As Boolean)
            ' Setting True only moves None to Updated and keeps any other change type. Setting
            ' False always forces None, which also makes the getter return False.
            If value Then
                If ChangeType = DeltaChangeType.None Then ChangeType = DeltaChangeType.Updated
            Else
                ChangeType = DeltaChangeType.None
            End If
        End Set
    End Property
End Class
