''' <summary>Answers a WinForms Open dialog (Excel's GetOpenFilename, OpenFileDialog) as a user would.</summary>
Public NotInheritable Class FileDialogs

    ''' <summary>Types the path into the "File name:" box of the dialog whose title contains match, then presses Open.</summary>
    Public Shared Function Choose(match As String, file As String) As Dialogs.Answer
        Return Dialogs.Use(match, Sub(form)
                                      Dim label = Dialogs.Find(Of Label)(form).First(Function(l) l.Text = "File name:")
                                      Dialogs.Find(Of ComboBox)(form).OrderBy(Function(c) Math.Abs(c.Top - label.Top)).First().Text = file
                                      Dialogs.Click(form, "Open")
                                  End Sub)
    End Function
End Class
