' Stand-in for Office core (office.dll, namespace Microsoft.Office.Core): the document property
' store a Project file carries, and the ribbon control size enum, as the add-in uses them.

Namespace Global.Microsoft.Office.Core

    Public Enum RibbonControlSize
        RibbonControlSizeRegular = 0
        RibbonControlSizeLarge = 1
    End Enum

    Public Enum MsoDocProperties
        msoPropertyTypeString = 4
    End Enum

    ''' <summary>One named document property.</summary>
    Public Class DocumentProperty
        Public ReadOnly Property Name As String
        Public Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Name→value store of a document's properties (names compare case-insensitively, as in
    ''' Office). Reading a missing name throws; adding an existing name throws.
    ''' </summary>
    Public Class DocumentProperties
        Implements IEnumerable(Of DocumentProperty)

        Private ReadOnly _items As New Dictionary(Of String, DocumentProperty)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                Dim found As DocumentProperty = Nothing
                If Not _items.TryGetValue(CStr(Index), found) Then
                    Throw New ArgumentException("Invalid procedure call or argument: no document property named '" & CStr(Index) & "'.")
                End If
                Return found
            End Get
        End Property

        ''' <summary>Linked properties are not kept: LinkToContent only says how it was asked.</summary>
        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing, Optional Value As Object = Nothing) As DocumentProperty
            If Type IsNot Nothing AndAlso CInt(Type) = MsoDocProperties.msoPropertyTypeString Then
                Value = CStr(Value)
            End If
            Dim prop As New DocumentProperty(Name, Value)
            _items.Add(Name, prop)
            Return prop
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DocumentProperty) Implements IEnumerable(Of DocumentProperty).GetEnumerator
            Return _items.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
