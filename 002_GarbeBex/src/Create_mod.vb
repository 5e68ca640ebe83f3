Imports System.Windows.Forms
Imports Microsoft.Office.Interop.MSProject

Module Create_mod
    ''' <summary>
    ''' Returns True on success and also when either prompt is cancelled. Returns False on an
    ''' exception or an incompatible server.
    ''' </summary>
    Public Function CreateProject() As Boolean
        Dim CRNo As String
        Dim cName As String
        Dim msgresponce As DialogResult
        Dim lastPWAServer As String = ""

        Try
            If MyProject Is Nothing Then
                InitializeProject()
            End If

            ' The server URL is captured before any change, and the later PWA check uses this
            ' value.
            If MyProject.ServerURL IsNot Nothing Then
                lastPWAServer = MyProject.ServerURL
            End If

            ' Get CR_number
            While True
                CRNo = InputBox("Please enter the CR number for the project")
                ' Cancel returns an empty string, which equals Nothing in VB. Both cancel and
                ' empty input therefore end here.
                If CRNo = Nothing Then
                    Return True
                ElseIf Not IsNumeric(CRNo) Then
                    MessageBox.Show("You must enter a number!")
                Else
                    ' For example, "42" becomes "CR-00042". Longer numbers are kept whole.
                    CRNo = "CR-" & CRNo.PadLeft(5, "0"c)
                    Exit While
                End If
            End While

            ' Get customer_name
            Dim illegalChars As String = "-;,"
            ' Repeats until the name has none of '-', ';' or ','.
            While True
                cName = InputBox("Please enter the Customer Name for " & CRNo)
                If cName = Nothing Then
                    Return True
                ElseIf illegalChars.Any(Function(ch) cName.Contains(ch)) Then
                    MessageBox.Show("Customer Name contains illegal characters: " & illegalChars)
                Else
                    Exit While
                End If
            End While

            ' Ensure Timeline view is toggled
            Try
                ' Activate the MyProject instance
                MyProject.Activate()

                ' Toggle the Timeline view using msProjectApp
                msProjectApp.TimelineViewToggle()
                msProjectApp.TimelineShowHide(PjTimelineShowHide.pjTimelineShowHideTimescale, True)
            Catch ex As Exception
                ' Handle any potential errors by re-toggling the Timeline view
                Try
                    ' A second failure only shows a message, and project creation continues.
                    msProjectApp.TimelineViewToggle()
                    msProjectApp.TimelineShowHide(PjTimelineShowHide.pjTimelineShowHideTimescale, True)
                Catch innerEx As Exception
                    MessageBox.Show("Failed to toggle timeline: " & innerEx.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Try

            MyProject.Application.OptionsCalculation(, , True, , , , , , , , True, True, True, True)
            MyProject.Application.OptionsViewEx(, , True)

            ' Apply the Gantt Chart view
            MyProject.Application.ViewApply("Gantt Chart")

            ' Prompt the user to save the project as a PWA project
            msgresponce = MessageBox.Show("Do you wish to save this project as a PWA project", "Error", MessageBoxButtons.YesNo)

            If msgresponce = DialogResult.Yes Then
                ' If Yes is chosen but the project has no server URL, the user is told and the
                ' function returns False.
                If MyProject.ServerURL IsNot Nothing Then
                    If lastPWAServer.Contains("mol_project") Then
                        ' Set project fields and save the project if a compatible server is available
                        MyProject.ProjectSummaryTask.SetField(msProjectApp.FieldNameToFieldConstant("Revenue Recognition Period", PjFieldType.pjTask), "1")
                        MyProject.ProjectSummaryTask.SetField(msProjectApp.FieldNameToFieldConstant("CR_Number", PjFieldType.pjTask), CRNo)
                        ' The "<>\" prefix makes Project save to the connected server rather than
                        ' to a local file.
                        MyProject.SaveAs("<>\" & CRNo & " " & cName, PjFileFormat.pjMPP)
                        MessageBox.Show("Project has been saved to the server" & vbCr & "Please review the Project Information, adjust and PUBLISH as required.")
                    Else
                        ' Notify the user if connected to an incompatible server
                        MessageBox.Show("Cannot make PWA as you are not connected to a compatible server!")
                        Return False
                    End If
                Else
                    MessageBox.Show("Cannot make PWA as you are not connected to a compatible server!")
                    Return False
                End If
            Else
                ' Saved under a name like "CR-00042 Customer".
                MyProject.SaveAs(CRNo & " " & cName, PjFileFormat.pjMPP)
                MessageBox.Show("Please review the Project Information and adjust Timeline as required.")
            End If

        Catch ex As Exception
            ' Any failure in the steps above is reported here, and False is returned.
            MessageBox.Show(ex.Message, "Failed to create project", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True

    End Function

End Module
