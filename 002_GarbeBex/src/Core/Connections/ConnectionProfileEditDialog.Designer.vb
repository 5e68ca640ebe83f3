Namespace Core.Connections
    Partial Class ConnectionProfileEditDialog
        Inherits System.Windows.Forms.Form

        Private ReadOnly _txtProfileName As TextBox
        Private ReadOnly _cmbRepository As ComboBox
        Private ReadOnly _txtCanonical As TextBox
        Private ReadOnly _btnBrowseCanonical As Button
        Private ReadOnly _txtRepositoryUserAccount As TextBox
        Private ReadOnly _txtLocalWorking As TextBox
        Private ReadOnly _txtLocalCustomSolutions As TextBox
        Private ReadOnly _chkPlanner As CheckBox
        Private ReadOnly _chkJira As CheckBox
        Private ReadOnly _chkAzureDevOps As CheckBox
        Private ReadOnly _chkIBPM As CheckBox
        Private ReadOnly _cmbPrimaryProvider As ComboBox
        Private ReadOnly _chkUseIncognito As CheckBox
        Private ReadOnly _txtPlannerTenant As TextBox
        Private ReadOnly _txtPlannerUserAccount As TextBox
        Private ReadOnly _txtPlannerGroup As TextBox
        Private ReadOnly _txtJiraUserAccount As TextBox
        Private ReadOnly _txtAzureDevOpsUserAccount As TextBox
        Private ReadOnly _btnOk As Button
        Private ReadOnly _btnCancel As Button
    End Class
End Namespace
