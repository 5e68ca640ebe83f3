Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools

Public Class Create_mod

    Public Function CreateProject() As Boolean
        Dim ctx = ProjectAppContext.Instance
        Dim prj As MSProject.Project = ctx.App.ActiveProject
        Dim app As MSProject.Application = ctx.App

        Try
            ' The colon keeps both statements inside the single-line If, so prj is only replaced
            ' by the context's project when no project is active.
            If prj Is Nothing Then ctx.InitializeProject() : prj = ctx.Project
            Dim CRNum As String
            'Capture Customer Unique Identifier
            Do
                ' InputBox gives an empty string on Cancel as well as on blank input, and both
                ' match vbNullString here, so either one ends the method before anything is
                ' changed.
                CRNum = InputBox("Please enter the CR number for the project")
                If CRNum = vbNullString Then
                    Return True
                ElseIf Not IsNumeric(CRNum) Then
                    MessageBox.Show("You must enter a number!")
                Else
                    ' The typed number is padded with leading zeros to five characters, so "42"
                    ' becomes "CR-00042", while "123456" stays whole as "CR-123456".
                    CRNum = "CR-" & CRNum.PadLeft(5, "0"c)
                    Exit Do
                End If
            Loop
            'Capture Customer Name
            Dim CustomerName As String
            ' The customer name goes into the saved file name, so these characters are rejected.
            Dim illegalCharacters As String = "-;,\"
            Do
                CustomerName = InputBox("Please enter the Customer Name for " & CRNum)
                If CustomerName = vbNullString Then
                    Return True
                ElseIf illegalCharacters.Any(Function(ch As Char) CustomerName.Contains(ch)) Then
                    MessageBox.Show("Customer Name contains illegal characters: " & illegalCharacters)
                Else
                    Exit Do
                End If
            Loop

            ' Toggle then show the timeline timescale.
            Try
                prj.Activate()
                app.TimelineViewToggle()
                app.TimelineShowHide(MSProject.PjTimelineShowHide.pjTimelineShowHideTimescale, True)
            Catch ex As Exception
                ' The retry skips Activate and runs the toggle again, and a second failure only
                ' shows a message, so the method still goes on to set options and save.
                Try
                    app.TimelineViewToggle()
                    app.TimelineShowHide(MSProject.PjTimelineShowHide.pjTimelineShowHideTimescale, True)
                Catch ex2 As Exception
                    MessageBox.Show("Failed to toggle timeline: " & ex2.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Try

            prj.Application.OptionsCalculation(, , True, , , , , , , , True, True, True, True)
            prj.Application.OptionsViewEx(, , True)
            prj.Application.ViewApply("Gantt Chart")
            ' The file is saved as, for example, "CR-00042 Acme".
            prj.SaveAs(CRNum & " " & CustomerName)

            MessageBox.Show("Project has been saved locally. Please review Project Information and adjust Timeline as required.")

        Catch ex As Exception
            ' This catches an exception from any step above, including SaveAs.
            MessageBox.Show(ex.Message, "Failed to create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' False is returned only when an exception escapes; cancelling returns True.
            Return False
        End Try
        Return True
    End Function
End Class
