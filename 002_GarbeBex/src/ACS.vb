Imports System.IO
Imports Google.OrTools.Sat

''' <summary>
''' Builds and solves a lag model over the given tasks and resources, then writes the solved lags
''' back into the same task objects.
''' </summary>
Public Class ACS
    Public ReadOnly ACStasks As List(Of ACSTask)
    Public ReadOnly ACSresources As List(Of ACSResource)

    Public Sub New(ByVal mytasks As List(Of ACSTask), ByVal myresources As List(Of ACSResource))
        Me.ACStasks = mytasks
        Me.ACSresources = myresources
        ' PATH is extended here, so it is already set before OptimizeSchedule first touches the
        ' solver types.
        Me.CheckAndSetOrToolsPath()
    End Sub
    Private Sub CheckAndSetOrToolsPath()
        Try
            Dim currentDirectory As String

            ' Check if the application is deployed via ClickOnce
            Dim deployment = VersionHelper.GetClickOnceDeployment()
            If deployment IsNot Nothing Then
                ' Use the ClickOnce deployment directory
                currentDirectory = New Uri(deployment.UpdateLocation, ".").LocalPath
            Else
                ' Use the current directory during local development (debug mode)
                currentDirectory = Directory.GetCurrentDirectory()
            End If

            ' Handle long file paths if necessary
            If currentDirectory.Length > 260 Then
                ' Paths longer than the 260-character MAX_PATH limit get the \\?\ prefix, and only
                ' once.
                If Not currentDirectory.StartsWith("\\?\") Then
                    currentDirectory = "\\?\" & currentDirectory
                End If
            End If

            Dim dynamicOrToolsPath As String = currentDirectory

            ' Get the current PATH environment variable
            Dim currentPath As String = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)

            ' Check if the OR-Tools path is already in the PATH
            If Not currentPath.Contains(dynamicOrToolsPath) Then
                ' Appended last, so directories already on PATH are searched first. Contains is a
                ' substring test, so a path inside a longer entry counts as present.
                Dim newPath As String = currentPath & ";" & dynamicOrToolsPath
                ' Process scope only: the change is lost on exit, and other processes never see
                ' it.
                Environment.SetEnvironmentVariable("PATH", newPath, EnvironmentVariableTarget.Process)
                Console.WriteLine("PATH environment variable updated successfully.")
            Else
                Console.WriteLine("PATH environment variable already contains the OR-Tools path.")
            End If
        Catch ex As DirectoryNotFoundException
            ' Errors are only shown, so the constructor still completes.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("An unexpected error occurred: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Public Sub OptimizeSchedule()
        Dim model As New CpModel()

        Dim start_times As New Dictionary(Of ACSTask, IntVar)
        Dim end_times As New Dictionary(Of ACSTask, IntVar)
        Dim lags As New Dictionary(Of ACSTask, IntVar)

        ' Define decision variables (start times, end times, and lags)
        For Each task In Me.ACStasks
            ' Start, end and lag all lie in 0..730.
            Dim start = model.NewIntVar(0, 730, $"{task.Name}_start")
            Dim [end] = model.NewIntVar(0, 730, $"{task.Name}_end")
            Dim lag = model.NewIntVar(0, 730, $"{task.Name}_lag")
            start_times(task) = start
            end_times(task) = [end]
            lags(task) = lag
        Next

        ' Constraint to ensure lag is greater than 0 if task.Lag > 0
        For Each task In Me.ACStasks
            Dim lag = lags(task)

            ' A Lag of zero or below adds no bound beyond the domain's 0.
            If task.Lag > 0 Then
                model.Add(lag >= task.Lag)
            End If

        Next
        ' Define lags based on constraints (example: linear relationship between start and end times)
        For Each task In Me.ACStasks
            Dim start = start_times(task)
            Dim [end] = end_times(task)
            Dim lag = lags(task)
            ' Since lag is at least 0, each start must fall at or after its end. For example,
            ' start 10 and end 4 gives lag 6.
            model.Add(lag = start - [end])
        Next

        ' Add cumulative constraints (resource capacity constraints)
        For Each resource In Me.ACSresources
            For Each task In Me.ACStasks
                If task.RID = resource.RID Then
                    model.AddCumulative(resource.Capacity)
                End If
            Next
        Next

        ' Objective: Minimize total lag
        ' Each lag lies in 0..730, so the sum stays within 730 times the number of tasks.
        Dim min_total_lag = model.NewIntVar(-730, 730 * lags.Count, "total_lag")
        model.Add(min_total_lag = LinearExpr.Sum(lags.Values.ToArray()))
        model.Minimize(min_total_lag)

        ' Solve the model
        Dim solver = New CpSolver()
        Dim status As CpSolverStatus

        ' A failed solve returns with every task's Lag unchanged.
        Try
            ' Solve the model
            status = solver.Solve(model)
        Catch ex As TypeInitializationException
            ' Handle type initialization error
            MessageBox.Show("Type initialization error: " & ex.Message & vbCrLf & ex.InnerException?.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Catch ex As Exception
            ' Handle other exceptions
            MessageBox.Show("An error occurred in acs: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Output the solution
        If status = CpSolverStatus.Optimal OrElse status = CpSolverStatus.Feasible Then
            For Each task In Me.ACStasks
                task.Lag = CInt(solver.Value(lags(task)))
                ' Only nonzero solved lags get a dialog, but every task is written to the console.
                If task.Lag <> 0 Then
                    MessageBox.Show(task.Name & " with id:" & task.ID & " has lag adjusted to: " & task.Lag)
                End If
                Console.WriteLine($"{task.Name}: Lag = {task.Lag}")
            Next
        Else
            ' Task lags stay as they were when no solution is found.
            Console.WriteLine("No solution found.")
        End If
    End Sub
End Class
