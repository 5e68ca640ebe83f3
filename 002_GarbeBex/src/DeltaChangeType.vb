''' <summary>
''' Kind of difference a delta engine found between two versions of a task or row.
''' </summary>
Public Enum DeltaChangeType
    None
    Created
    Updated
    Deleted
End Enum
