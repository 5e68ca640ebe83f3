Imports System.Reflection
Imports System.Threading

''' <summary>
''' Answers the modal prompts that the code under test opens (MessageBox, InputBox, the project's dialogs) as a
''' user would: a watcher thread finds the open modal form and, on the form's own thread, presses its button.
''' Answers are taken in order; a prompt that no answer expects is recorded and dismissed.
''' </summary>
Public NotInheritable Class Dialogs

    Public Class Answer
        Public Match As String
        Public Act As Action(Of Form)
    End Class

    Private Shared ReadOnly Pending As New Queue(Of Answer)()
    Private Shared ReadOnly Handled As New HashSet(Of Form)()
    ''' <summary>Title and text of each prompt seen, in order.</summary>
    Public Shared ReadOnly Seen As New List(Of String)()
    ''' <summary>Prompts that no answer expected.</summary>
    Public Shared ReadOnly Unexpected As New List(Of String)()
    Private Shared _watcher As Thread
    ''' <summary>
    ''' Every form seen open, kept for the whole run: Mono's WinForms frees an undisposed control's double-buffer
    ''' pixmap from its finalizer, on the finalizer thread and outside its X lock, which can break the UI thread's
    ''' X calls (Xlib aborts, or the run hangs).
    ''' </summary>
    Private Shared ReadOnly Kept As New HashSet(Of Form)()

    ''' <summary>Forgets earlier answers and prompts, then queues these answers.</summary>
    Public Shared Sub Expect(ParamArray answers As Answer())
        SyncLock Pending
            Pending.Clear()
            Seen.Clear()
            Unexpected.Clear()
            For Each a In answers
                Pending.Enqueue(a)
            Next
        End SyncLock
        If _watcher Is Nothing Then
            _watcher = New Thread(AddressOf Watch) With {.IsBackground = True}
            _watcher.Start()
        End If
    End Sub

    ''' <summary>Presses the button with this text on a prompt whose title or text contains match.</summary>
    Public Shared Function Press(match As String, button As String) As Answer
        Return New Answer With {.Match = match, .Act = Sub(f) Click(f, button)}
    End Function

    ''' <summary>Types text into the prompt's first text box, then presses OK.</summary>
    Public Shared Function TypeText(match As String, text As String) As Answer
        Return New Answer With {.Match = match, .Act = Sub(f)
                                                           Find(Of TextBox)(f).First().Text = text
                                                           Click(f, "OK")
                                                       End Sub}
    End Function

    ''' <summary>Does what act says with the open form (fill it in, press a button).</summary>
    Public Shared Function Use(match As String, act As Action(Of Form)) As Answer
        Return New Answer With {.Match = match, .Act = act}
    End Function

    ''' <summary>True when every queued answer was used.</summary>
    Public Shared ReadOnly Property AllUsed As Boolean
        Get
            SyncLock Pending
                Return Pending.Count = 0
            End SyncLock
        End Get
    End Property

    ''' <summary>No prompt came unexpected and every queued answer was used.</summary>
    Public Shared Sub AssertAllAnswered()
        Assert.Empty(Unexpected)
        Assert.True(AllUsed)
    End Sub

    ''' <summary>Handles window messages until condition holds or timeout has passed; then whether it holds.</summary>
    Public Shared Function PumpUntil(condition As Func(Of Boolean), timeout As TimeSpan) As Boolean
        Dim giveUp = Date.Now + timeout
        Do Until condition() OrElse Date.Now > giveUp
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    Public Shared Sub Click(form As Form, button As String)
        Dim target = Find(Of ButtonBase)(form).FirstOrDefault(Function(b) String.Equals(b.Text.Replace("&", ""), button, StringComparison.OrdinalIgnoreCase))
        If target Is Nothing Then Throw New InvalidOperationException("No button '" & button & "' on " & Describe(form))
        If TypeOf target Is Button Then DirectCast(target, Button).PerformClick() Else target.Select() : SendKeys.Send(" ")
    End Sub

    Public Shared Function Find(Of T As System.Windows.Forms.Control)(parent As System.Windows.Forms.Control) As List(Of T)
        Dim found As New List(Of T)()
        For Each child As System.Windows.Forms.Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    ''' <summary>The form's title and, for a MessageBox, its message.</summary>
    Public Shared Function Describe(form As Form) As String
        Dim text = form.Text
        Dim field = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If field IsNot Nothing Then text &= " | " & CStr(field.GetValue(form))
        For Each label In Find(Of Label)(form)
            text &= " | " & label.Text
        Next
        Return text
    End Function

    Private Shared Sub Watch()
        Do
            Thread.Sleep(60)
            Dim forms As Form()
            Try
                forms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Continue Do
            End Try
            Kept.UnionWith(forms)
            For Each form In forms
                If Not form.Modal OrElse Not form.IsHandleCreated OrElse Not form.Visible Then Continue For
                SyncLock Handled
                    If Not Handled.Add(form) Then Continue For
                End SyncLock
                ' The add-in shows some dialogs again (ThisAddIn.MyForms): once hidden, a form is answered anew.
                AddHandler form.VisibleChanged, Sub()
                                                    If form.Visible Then Return
                                                    SyncLock Handled
                                                        Handled.Remove(form)
                                                    End SyncLock
                                                End Sub
                Dim description As String = Nothing
                form.Invoke(Sub() description = Describe(form))
                Dim answer As Answer = Nothing
                SyncLock Pending
                    Seen.Add(description)
                    If Pending.Count > 0 AndAlso description.IndexOf(Pending.Peek().Match, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        answer = Pending.Dequeue()
                    Else
                        Unexpected.Add(description)
                    End If
                End SyncLock
                form.BeginInvoke(Sub()
                                     Try
                                         If answer IsNot Nothing Then answer.Act(form) Else form.DialogResult = DialogResult.Cancel : form.Close()
                                     Catch ex As Exception
                                         Unexpected.Add("answer failed on " & description & ": " & ex.Message)
                                         form.DialogResult = DialogResult.Cancel
                                         form.Close()
                                     End Try
                                 End Sub)
            Next
        Loop
    End Sub
End Class
