''' <summary>Fills the add-in's connection profile dialog as a user would.</summary>
Public NotInheritable Class ConnectionDialogs

    ''' <summary>A file-system repository in the session's repository folder, with the IBPM provider as primary.</summary>
    Public Shared Sub FillNewProfile(form As Form)
        FillProfile(form, "Test profile", AddinSession.Repository, "IBPM")
    End Sub

    ''' <summary>Names the profile, sets its repository folder, ticks the planning providers (the first is primary), presses OK.</summary>
    Public Shared Sub FillProfile(form As Form, name As String, repository As String, ParamArray providers As String())
        Dim boxes = Dialogs.Find(Of TextBox)(form)
        boxes(0).Text = name
        boxes(1).Text = repository
        For Each check In Dialogs.Find(Of CheckBox)(form)
            If providers.Contains(check.Text) Then check.Checked = True
        Next
        Dim primary = Dialogs.Find(Of ComboBox)(form)(1)
        primary.SelectedIndex = primary.FindStringExact(providers(0))
        Dialogs.Click(form, "OK")
    End Sub
End Class
