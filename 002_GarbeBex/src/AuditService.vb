' Builds a compact JSON audit record for one task. CreateSnapshot stamps the current UTC time,
' copies the task's id, name and six core field values, and turns the delta's changes into
' AuditFieldChange entries through ConvertDelta. It then serializes the whole AuditSnapshot with
' the single options instance built in the constructor.
Imports System.Globalization
Imports System.Text.Json

Public Class AuditService
    Implements IAuditService

    Private ReadOnly _options As JsonSerializerOptions

    Public Sub New()
        ' The CamelCase policy renames only the AuditSnapshot and AuditFieldChange property names;
        ' dictionary keys pass through unchanged, which is why the TaskFields keys are already
        ' written in camelCase.
        _options = New JsonSerializerOptions With {
            .WriteIndented = False,          ' Compact JSON
            .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
            }
    End Sub

    Public Function CreateSnapshot(task As ProjectTask, delta As DeltaResult) As String Implements IAuditService.CreateSnapshot

        ' The format gives seconds precision with a literal T and Z, and the invariant culture
        ' keeps the digits and separators independent of the machine's locale.
        Dim snapshot As New AuditSnapshot With {
            .Timestamp = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture),
            .TaskUid = task.UniqueId,
            .TaskName = task.Name,
            .Provider = "Smartsheet",
            .Delta = ConvertDelta(delta),
            .TaskFields = New Dictionary(Of String, Object) From {
                {"name", task.Name},
                {"start", task.Start},
                {"finish", task.Finish},
                {"duration", task.Duration},
                {"percentComplete", task.PercentComplete},
                {"notes", task.Notes}
                }
            }

        Return JsonSerializer.Serialize(snapshot, _options)
    End Function

    ' ----------------------------------------------------------------
    '  Convert DeltaResult → List(Of AuditFieldChange)
    ' ----------------------------------------------------------------
    Private Function ConvertDelta(delta As DeltaResult) As List(Of AuditFieldChange)
        Dim result As New List(Of AuditFieldChange)

        For Each change In delta.Changes
            result.Add(New AuditFieldChange With {
                .Field = change.FieldName,
                .OldValue = change.OldValue,
                .NewValue = change.NewValue
                })
        Next

        Return result
    End Function

End Class
