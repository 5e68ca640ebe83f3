''' <summary>
''' Applies DeltaResult changes to Smartsheet rows.
''' </summary>
Public Class SmartsheetDeltaApplier
    Implements ISmartsheetDeltaApplier

    ''' <summary>
    ''' Converts field names from FieldChanges into column ids, and decides which changes reach the
    ''' payload.
    ''' </summary>
    Private ReadOnly _columnMap As IColumnIdMap

    Public Sub New(columnMap As IColumnIdMap)
        _columnMap = columnMap
    End Sub

    Public Function ApplyDelta(row As RowData, delta As DeltaResult) As Object Implements ISmartsheetDeltaApplier.ApplyDelta
        ' Every change type other than Updated gives Nothing, so no payload is built for it.
        If delta.ChangeType <> DeltaChangeType.Updated Then Return Nothing

        ' Build Smartsheet update object
        ' For now, return a dictionary representation
        Dim update As New Dictionary(Of String, Object)()

        ' The "id" key is left out when row.Id is empty. Long.Parse throws if the Id is not
        ' numeric.
        If Not String.IsNullOrEmpty(row.Id) Then
            update("id") = Long.Parse(row.Id)
        End If

        Dim cells As New List(Of Object)()
        For Each change In delta.FieldChanges
            Dim columnId As Long
            ' A field with no column id is dropped without error, so the "cells" list can end up
            ' empty.
            If Not _columnMap.TryGetColumnId(change.FieldName, columnId) Then
                Continue For
            End If

            cells.Add(New With {
                .columnId = columnId,
                .value = NormalizeValue(change.NewValue)
            })
        Next

        update("cells") = cells
        Return update
    End Function

    Private Function NormalizeValue(value As Object) As Object
        If value Is Nothing Then Return Nothing

        ' Simple normalization
        If TypeOf value Is DateTime Then
            ' The value is converted to UTC before formatting, so the trailing Z is correct.
            Return CDate(value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
        End If

        ' IsNumeric also accepts numeric strings, so "42" becomes the Double 42.0. Dates are
        ' checked first, so they never reach this line.
        If IsNumeric(value) Then Return CDbl(value)

        Return value.ToString()
    End Function
End Class
