' Scans synced resources and tasks for boolean marker fields and writes a fixed message for each
' flag that is set, with resource events first and then task events. One item can yield several
' messages when several of its flags are true. Messages go only to debug output through Emit and
' Log, each prefixed with "[SYNC NOTICE]", so release builds show nothing.
Option Explicit On
Option Infer On

Public Class NotificationService

    Public Sub EmitNotifications(ctx As SyncContext)
        NotifyResourceEvents(ctx)
        NotifyTaskEvents(ctx)
    End Sub

    Private Sub NotifyResourceEvents(ctx As SyncContext)

        For Each res In ctx.ProjectResources

            ' Set, for example, when the identity sync creates a resource for an unknown Planner
            ' UPN.
            If res.Fields("Created by Planner Sync") = True Then
                Emit("Resource '" & res.Name &
                "' was created because Planner contained actual work for a user not previously in the resource list.")
            End If

            If res.Fields("Identity Updated from AD") = True Then
                Emit("Resource '" & res.Name &
                "' was updated to match Active Directory identity.")
            End If

        Next

    End Sub

    Private Sub NotifyTaskEvents(ctx As SyncContext)

        For Each pt In ctx.ProjectTasks

            If pt.Fields("Planner Actuals Require Resource Creation") = True Then
                Emit("Task '" & pt.Name &
                "' had Planner actuals for users not in the resource list. New resources were created automatically.")
            End If

            If pt.Fields("Planner Identity Mismatch Detected") = True Then
                Emit("Task '" & pt.Name &
                "' had a Planner identity mismatch that was reconciled.")
            End If

            If pt.Fields("Created by Planner Sync") = True Then
                Emit("Task '" & pt.Name &
                "' was created from Planner during this sync.")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Every message passes through here, so changing how notices are delivered touches only this
    ''' method.
    ''' </summary>
    Private Sub Emit(message As String)
        Log(message)
    End Sub

    Private Sub Log(message As String)
        Diagnostics.Debug.Print("[SYNC NOTICE] " & message)
    End Sub

End Class
