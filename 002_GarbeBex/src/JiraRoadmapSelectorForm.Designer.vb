Partial Class JiraRoadmapSelectorForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtProjectKey As TextBox
    Private ReadOnly btnOK As Button
    Private ReadOnly btnCancel As Button

End Class
