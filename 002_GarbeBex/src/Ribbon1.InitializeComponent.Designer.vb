Partial Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim RibbonDialogLauncherImpl1 As Microsoft.Office.Tools.Ribbon.RibbonDialogLauncher = Me.Factory.CreateRibbonDialogLauncher
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Ribbon1))
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.AddReqButton = Me.Factory.CreateRibbonButton
        Me.AddDeliverableButton = Me.Factory.CreateRibbonButton
        Me.EditSkillsButton = Me.Factory.CreateRibbonButton
        Me.EditWorkTypesButton = Me.Factory.CreateRibbonButton
        Me.Group3 = Me.Factory.CreateRibbonGroup
        Me.ImportMarginButton = Me.Factory.CreateRibbonButton
        Me.Group2 = Me.Factory.CreateRibbonGroup
        Me.BtnSyncToJira = Me.Factory.CreateRibbonButton
        Me.BtnReviewFinishChanges = Me.Factory.CreateRibbonButton
        Me.SendUpdates = Me.Factory.CreateRibbonButton
        Me.SyncTimesheetsButton = Me.Factory.CreateRibbonButton
        Me.UpdateStatus = Me.Factory.CreateRibbonButton
        Me.UpdateProc = Me.Factory.CreateRibbonButton
        Me.CheckSchedule = Me.Factory.CreateRibbonButton
        Me.Archive = Me.Factory.CreateRibbonButton
        Me.RestoreArchive = Me.Factory.CreateRibbonButton
        Me.Group5 = Me.Factory.CreateRibbonGroup
        Me.ChangeManager = Me.Factory.CreateRibbonButton
        Me.ChangeResource = Me.Factory.CreateRibbonButton
        Me.SwapToAiExecutionButton = Me.Factory.CreateRibbonButton
        Me.Group7 = Me.Factory.CreateRibbonGroup
        Me.TransferTask = Me.Factory.CreateRibbonButton
        Me.TabPmErp = Me.Factory.CreateRibbonTab
        Me.Group8 = Me.Factory.CreateRibbonGroup
        Me.CreateTemplate = Me.Factory.CreateRibbonButton
        Me.EditTemplate = Me.Factory.CreateRibbonButton
        Me.SaveTemplate = Me.Factory.CreateRibbonButton
        Me.Group10 = Me.Factory.CreateRibbonGroup
        Me.ManageComponentItemsButton = Me.Factory.CreateRibbonButton
        Me.Group9 = Me.Factory.CreateRibbonGroup
        Me.ImportComponentListButton = Me.Factory.CreateRibbonButton
        Me.ImportCustomSolutionsButton = Me.Factory.CreateRibbonButton
        Me.TabAdmin = Me.Factory.CreateRibbonTab
        Me.Group4 = Me.Factory.CreateRibbonGroup
        Me.AdminToggleButton = Me.Factory.CreateRibbonToggleButton
        Me.DebugToggleButton = Me.Factory.CreateRibbonToggleButton
        Me.VersionButton = Me.Factory.CreateRibbonButton
        Me.Separator2 = Me.Factory.CreateRibbonSeparator
        Me.ManageLocksButton = Me.Factory.CreateRibbonButton
        Me.Separator1 = Me.Factory.CreateRibbonSeparator
        Me.SetProvider = Me.Factory.CreateRibbonButton
        Me.SetIntegratedProvider = Me.Factory.CreateRibbonButton
        Me.Group11 = Me.Factory.CreateRibbonGroup
        Me.ProfileSummaryLabel = Me.Factory.CreateRibbonLabel
        Me.ProfileIntegratedProviderLabel = Me.Factory.CreateRibbonLabel
        Me.ProfileDocumentProviderLabel = Me.Factory.CreateRibbonLabel
        Me.CreatePWAProject = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Group3.SuspendLayout()
        Me.Group2.SuspendLayout()
        Me.Group5.SuspendLayout()
        Me.Group7.SuspendLayout()
        Me.TabPmErp.SuspendLayout()
        Me.Group8.SuspendLayout()
        Me.Group10.SuspendLayout()
        Me.Group9.SuspendLayout()
        Me.TabAdmin.SuspendLayout()
        Me.Group4.SuspendLayout()
        Me.Group11.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.Groups.Add(Me.Group1)
        Me.Tab1.Groups.Add(Me.Group3)
        Me.Tab1.Groups.Add(Me.Group2)
        Me.Tab1.Groups.Add(Me.Group5)
        Me.Tab1.Groups.Add(Me.Group7)
        Me.Tab1.Label = "IBPM"
        Me.Tab1.Name = "Tab1"
        '
        'Group1
        '
        RibbonDialogLauncherImpl1.ShowLauncher = False
        Me.Group1.DialogLauncher = RibbonDialogLauncherImpl1
        Me.Group1.Items.Add(Me.AddReqButton)
        Me.Group1.Items.Add(Me.AddDeliverableButton)
        Me.Group1.Items.Add(Me.CreatePWAProject)
        Me.Group1.Items.Add(Me.EditSkillsButton)
        Me.Group1.Items.Add(Me.EditWorkTypesButton)
        Me.Group1.Label = "Creation Tools"
        Me.Group1.Name = "Group1"
        '
        'AddReqButton
        '
        Me.AddReqButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AddReqButton.Image = CType(resources.GetObject("AddReqButton.Image"), System.Drawing.Image)
        Me.AddReqButton.Label = "Add Requirement"
        Me.AddReqButton.Name = "AddReqButton"
        Me.AddReqButton.ShowImage = True
        '
        'AddDeliverableButton
        '
        Me.AddDeliverableButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AddDeliverableButton.Image = CType(resources.GetObject("AddDeliverableButton.Image"), System.Drawing.Image)
        Me.AddDeliverableButton.Label = "Add Deliverable"
        Me.AddDeliverableButton.Name = "AddDeliverableButton"
        Me.AddDeliverableButton.ShowImage = True
        '
        'EditSkillsButton
        '
        Me.EditSkillsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.EditSkillsButton.Image = CType(resources.GetObject("EditSkillsButton.Image"), System.Drawing.Image)
        Me.EditSkillsButton.Label = "Edit Skills"
        Me.EditSkillsButton.Name = "EditSkillsButton"
        Me.EditSkillsButton.ShowImage = True
        '
        'EditWorkTypesButton
        '
        Me.EditWorkTypesButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.EditWorkTypesButton.Image = CType(resources.GetObject("EditWorkTypesButton.Image"), System.Drawing.Image)
        Me.EditWorkTypesButton.Label = "Edit WorkTypes"
        Me.EditWorkTypesButton.Name = "EditWorkTypesButton"
        Me.EditWorkTypesButton.ShowImage = True
        '
        'Group3
        '
        Me.Group3.Items.Add(Me.ImportMarginButton)
        Me.Group3.Label = "Margin Imports"
        Me.Group3.Name = "Group3"
        Me.Group3.Visible = False
        '
        'ImportMarginButton
        '
        Me.ImportMarginButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImportMarginButton.Image = CType(resources.GetObject("ImportMarginButton.Image"), System.Drawing.Image)
        Me.ImportMarginButton.Label = "Import Margins"
        Me.ImportMarginButton.Name = "ImportMarginButton"
        Me.ImportMarginButton.ShowImage = True
        '
        'Group2
        '
        Me.Group2.Items.Add(Me.BtnSyncToJira)
        Me.Group2.Items.Add(Me.BtnReviewFinishChanges)
        Me.Group2.Items.Add(Me.SendUpdates)
        Me.Group2.Items.Add(Me.SyncTimesheetsButton)
        Me.Group2.Items.Add(Me.UpdateStatus)
        Me.Group2.Items.Add(Me.UpdateProc)
        Me.Group2.Items.Add(Me.CheckSchedule)
        Me.Group2.Items.Add(Me.Archive)
        Me.Group2.Items.Add(Me.RestoreArchive)
        Me.Group2.Label = "Maintenance"
        Me.Group2.Name = "Group2"
        '
        'BtnSyncToJira
        '
        Me.BtnSyncToJira.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BtnSyncToJira.Description = "Push to primary provider"
        Me.BtnSyncToJira.Image = Global.GarbeBex.My.Resources.Resources.PushToProvider
        Me.BtnSyncToJira.Label = "Push to Provider"
        Me.BtnSyncToJira.Name = "BtnSyncToJira"
        Me.BtnSyncToJira.OfficeImageId = "PushToProvider"
        Me.BtnSyncToJira.ShowImage = True
        '
        'BtnReviewFinishChanges
        '
        Me.BtnReviewFinishChanges.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.BtnReviewFinishChanges.Image = Global.GarbeBex.My.Resources.Resources.ReviewAndFinish
        Me.BtnReviewFinishChanges.Label = "Review Finish Changes"
        Me.BtnReviewFinishChanges.Name = "BtnReviewFinishChanges"
        Me.BtnReviewFinishChanges.OfficeImageId = "TaskDialog"
        Me.BtnReviewFinishChanges.ShowImage = True
        '
        'SendUpdates
        '
        Me.SendUpdates.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SendUpdates.Image = CType(resources.GetObject("SendUpdates.Image"), System.Drawing.Image)
        Me.SendUpdates.Label = "Update Team"
        Me.SendUpdates.Name = "SendUpdates"
        Me.SendUpdates.ShowImage = True
        '
        'SyncTimesheetsButton
        '
        Me.SyncTimesheetsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SyncTimesheetsButton.Image = Global.GarbeBex.My.Resources.Resources.SyncTimeSheets
        Me.SyncTimesheetsButton.Label = "Sync Timesheets"
        Me.SyncTimesheetsButton.Name = "SyncTimesheetsButton"
        Me.SyncTimesheetsButton.OfficeImageId = "ImportFile"
        Me.SyncTimesheetsButton.ShowImage = True
        '
        'UpdateStatus
        '
        Me.UpdateStatus.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UpdateStatus.Image = CType(resources.GetObject("UpdateStatus.Image"), System.Drawing.Image)
        Me.UpdateStatus.Label = "Update Status"
        Me.UpdateStatus.Name = "UpdateStatus"
        Me.UpdateStatus.ShowImage = True
        '
        'UpdateProc
        '
        Me.UpdateProc.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UpdateProc.Image = CType(resources.GetObject("UpdateProc.Image"), System.Drawing.Image)
        Me.UpdateProc.Label = "Update Procurement"
        Me.UpdateProc.Name = "UpdateProc"
        Me.UpdateProc.ShowImage = True
        '
        'CheckSchedule
        '
        Me.CheckSchedule.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CheckSchedule.Image = CType(resources.GetObject("CheckSchedule.Image"), System.Drawing.Image)
        Me.CheckSchedule.Label = "Check Schedule"
        Me.CheckSchedule.Name = "CheckSchedule"
        Me.CheckSchedule.ShowImage = True
        '
        'Archive
        '
        Me.Archive.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Archive.Image = CType(resources.GetObject("Archive.Image"), System.Drawing.Image)
        Me.Archive.Label = "Archive"
        Me.Archive.Name = "Archive"
        Me.Archive.ShowImage = True
        '
        'RestoreArchive
        '
        Me.RestoreArchive.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.RestoreArchive.Image = Global.GarbeBex.My.Resources.Resources.RestoreArchive
        Me.RestoreArchive.Label = "Restore Archive"
        Me.RestoreArchive.Name = "RestoreArchive"
        Me.RestoreArchive.OfficeImageId = "Undo"
        Me.RestoreArchive.ShowImage = True
        '
        'Group5
        '
        Me.Group5.Items.Add(Me.ChangeManager)
        Me.Group5.Items.Add(Me.ChangeResource)
        Me.Group5.Items.Add(Me.SwapToAiExecutionButton)
        Me.Group5.Label = "Resource Changes"
        Me.Group5.Name = "Group5"
        '
        'ChangeManager
        '
        Me.ChangeManager.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ChangeManager.Image = CType(resources.GetObject("ChangeManager.Image"), System.Drawing.Image)
        Me.ChangeManager.Label = "Change Manager"
        Me.ChangeManager.Name = "ChangeManager"
        Me.ChangeManager.ShowImage = True
        '
        'ChangeResource
        '
        Me.ChangeResource.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ChangeResource.Enabled = False
        Me.ChangeResource.Image = CType(resources.GetObject("ChangeResource.Image"), System.Drawing.Image)
        Me.ChangeResource.Label = "Change Resource"
        Me.ChangeResource.Name = "ChangeResource"
        Me.ChangeResource.ShowImage = True
        Me.ChangeResource.Visible = False
        '
        'SwapToAiExecutionButton
        '
        Me.SwapToAiExecutionButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SwapToAiExecutionButton.Image = Global.GarbeBex.My.Resources.Resources.AI_Mode
        Me.SwapToAiExecutionButton.Label = "AI Managed"
        Me.SwapToAiExecutionButton.Name = "SwapToAiExecutionButton"
        Me.SwapToAiExecutionButton.OfficeImageId = "WorkflowTask"
        Me.SwapToAiExecutionButton.ShowImage = True
        '
        'Group7
        '
        Me.Group7.Items.Add(Me.TransferTask)
        Me.Group7.Label = "Project to Project"
        Me.Group7.Name = "Group7"
        Me.Group7.Visible = False
        '
        'TransferTask
        '
        Me.TransferTask.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TransferTask.Image = CType(resources.GetObject("TransferTask.Image"), System.Drawing.Image)
        Me.TransferTask.Label = "Transfer Task"
        Me.TransferTask.Name = "TransferTask"
        Me.TransferTask.ShowImage = True
        '
        'TabPmErp
        '
        Me.TabPmErp.Groups.Add(Me.Group8)
        Me.TabPmErp.Groups.Add(Me.Group10)
        Me.TabPmErp.Label = "PM ERP"
        Me.TabPmErp.Name = "TabPmErp"
        '
        'Group8
        '
        Me.Group8.Items.Add(Me.CreateTemplate)
        Me.Group8.Items.Add(Me.EditTemplate)
        Me.Group8.Items.Add(Me.SaveTemplate)
        Me.Group8.Label = "Custom Solutions"
        Me.Group8.Name = "Group8"
        '
        'CreateTemplate
        '
        Me.CreateTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CreateTemplate.Image = CType(resources.GetObject("CreateTemplate.Image"), System.Drawing.Image)
        Me.CreateTemplate.Label = "Create Custom Solution"
        Me.CreateTemplate.Name = "CreateTemplate"
        Me.CreateTemplate.ShowImage = True
        '
        'EditTemplate
        '
        Me.EditTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.EditTemplate.Image = CType(resources.GetObject("EditTemplate.Image"), System.Drawing.Image)
        Me.EditTemplate.Label = "Edit Custom Solution"
        Me.EditTemplate.Name = "EditTemplate"
        Me.EditTemplate.ShowImage = True
        '
        'SaveTemplate
        '
        Me.SaveTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SaveTemplate.Image = CType(resources.GetObject("SaveTemplate.Image"), System.Drawing.Image)
        Me.SaveTemplate.Label = "Save Custom Solution"
        Me.SaveTemplate.Name = "SaveTemplate"
        Me.SaveTemplate.ShowImage = True
        '
        'Group10
        '
        Me.Group10.Items.Add(Me.ManageComponentItemsButton)
        Me.Group10.Label = "Manage Components"
        Me.Group10.Name = "Group10"
        '
        'ManageComponentItemsButton
        '
        Me.ManageComponentItemsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ManageComponentItemsButton.Image = Global.GarbeBex.My.Resources.Resources.ManageComponents
        Me.ManageComponentItemsButton.Label = "Manage Components"
        Me.ManageComponentItemsButton.Name = "ManageComponentItemsButton"
        Me.ManageComponentItemsButton.OfficeImageId = "TableProperties"
        Me.ManageComponentItemsButton.ShowImage = True
        '
        'Group9
        '
        Me.Group9.Items.Add(Me.ImportComponentListButton)
        Me.Group9.Items.Add(Me.ImportCustomSolutionsButton)
        Me.Group9.Label = "Item Database"
        Me.Group9.Name = "Group9"
        '
        'ImportComponentListButton
        '
        Me.ImportComponentListButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImportComponentListButton.Image = Global.GarbeBex.My.Resources.Resources.ImportfromExcel
        Me.ImportComponentListButton.Label = "Import Catalog"
        Me.ImportComponentListButton.Name = "ImportComponentListButton"
        Me.ImportComponentListButton.OfficeImageId = "ImportExcel"
        Me.ImportComponentListButton.ShowImage = True
        '
        'ImportCustomSolutionsButton
        '
        Me.ImportCustomSolutionsButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImportCustomSolutionsButton.Image = Global.GarbeBex.My.Resources.Resources.ImportfromExcel
        Me.ImportCustomSolutionsButton.Label = "Import Solutions"
        Me.ImportCustomSolutionsButton.Name = "ImportCustomSolutionsButton"
        Me.ImportCustomSolutionsButton.OfficeImageId = "ImportXmlFile"
        Me.ImportCustomSolutionsButton.ShowImage = True
        '
        'TabAdmin
        '
        Me.TabAdmin.Groups.Add(Me.Group4)
        Me.TabAdmin.Groups.Add(Me.Group9)
        Me.TabAdmin.Groups.Add(Me.Group11)
        Me.TabAdmin.Label = "IBPM Admin"
        Me.TabAdmin.Name = "TabAdmin"
        '
        'Group4
        '
        Me.Group4.Items.Add(Me.AdminToggleButton)
        Me.Group4.Items.Add(Me.DebugToggleButton)
        Me.Group4.Items.Add(Me.VersionButton)
        Me.Group4.Items.Add(Me.Separator2)
        Me.Group4.Items.Add(Me.ManageLocksButton)
        Me.Group4.Items.Add(Me.Separator1)
        Me.Group4.Items.Add(Me.SetProvider)
        Me.Group4.Items.Add(Me.SetIntegratedProvider)
        Me.Group4.Label = "Ralrirex (C)"
        Me.Group4.Name = "Group4"
        '
        'AdminToggleButton
        '
        Me.AdminToggleButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AdminToggleButton.Image = CType(resources.GetObject("AdminToggleButton.Image"), System.Drawing.Image)
        Me.AdminToggleButton.Label = "Admin Mode"
        Me.AdminToggleButton.Name = "AdminToggleButton"
        Me.AdminToggleButton.ShowImage = True
        '
        'DebugToggleButton
        '
        Me.DebugToggleButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.DebugToggleButton.Image = CType(resources.GetObject("DebugToggleButton.Image"), System.Drawing.Image)
        Me.DebugToggleButton.Label = "Debug"
        Me.DebugToggleButton.Name = "DebugToggleButton"
        Me.DebugToggleButton.ShowImage = True
        '
        'VersionButton
        '
        Me.VersionButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.VersionButton.Image = CType(resources.GetObject("VersionButton.Image"), System.Drawing.Image)
        Me.VersionButton.Label = "Template Version"
        Me.VersionButton.Name = "VersionButton"
        Me.VersionButton.ShowImage = True
        '
        'Separator2
        '
        Me.Separator2.Name = "Separator2"
        '
        'ManageLocksButton
        '
        Me.ManageLocksButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ManageLocksButton.Image = Global.GarbeBex.My.Resources.Resources.ManageLocks
        Me.ManageLocksButton.Label = "Manage Locks"
        Me.ManageLocksButton.Name = "ManageLocksButton"
        Me.ManageLocksButton.ShowImage = True
        '
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        '
        'SetProvider
        '
        Me.SetProvider.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SetProvider.Image = Global.GarbeBex.My.Resources.Resources.DocumentProvider
        Me.SetProvider.Label = "Document Provider"
        Me.SetProvider.Name = "SetProvider"
        Me.SetProvider.ShowImage = True
        '
        'SetIntegratedProvider
        '
        Me.SetIntegratedProvider.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SetIntegratedProvider.Image = Global.GarbeBex.My.Resources.Resources.PushToProvider
        Me.SetIntegratedProvider.Label = "Integrated Provider"
        Me.SetIntegratedProvider.Name = "SetIntegratedProvider"
        Me.SetIntegratedProvider.ShowImage = True
        '
        'Group11
        '
        Me.Group11.Items.Add(Me.ProfileSummaryLabel)
        Me.Group11.Items.Add(Me.ProfileIntegratedProviderLabel)
        Me.Group11.Items.Add(Me.ProfileDocumentProviderLabel)
        Me.Group11.Label = "Active Connection"
        Me.Group11.Name = "Group11"
        '
        'ProfileSummaryLabel
        '
        Me.ProfileSummaryLabel.Label = "Profile: (none)"
        Me.ProfileSummaryLabel.Name = "ProfileSummaryLabel"
        '
        'ProfileIntegratedProviderLabel
        '
        Me.ProfileIntegratedProviderLabel.Label = "Integrated Provider: (none)"
        Me.ProfileIntegratedProviderLabel.Name = "ProfileIntegratedProviderLabel"
        '
        'ProfileDocumentProviderLabel
        '
        Me.ProfileDocumentProviderLabel.Label = "Document Provider: (none)"
        Me.ProfileDocumentProviderLabel.Name = "ProfileDocumentProviderLabel"
        '
        'CreatePWAProject
        '
        Me.CreatePWAProject.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CreatePWAProject.Image = CType(resources.GetObject("CreatePWAProject.Image"), System.Drawing.Image)
        Me.CreatePWAProject.Label = "Create Project"
        Me.CreatePWAProject.Name = "CreatePWAProject"
        Me.CreatePWAProject.ShowImage = True
        '
        'Ribbon1
        '
        Me.Name = "Ribbon1"
        Me.RibbonType = "Microsoft.Project.Project"
        Me.Tabs.Add(Me.Tab1)
        Me.Tabs.Add(Me.TabPmErp)
        Me.Tabs.Add(Me.TabAdmin)
        Me.Tab1.ResumeLayout(false)
        Me.Tab1.PerformLayout
        Me.Group1.ResumeLayout(false)
        Me.Group1.PerformLayout
        Me.Group3.ResumeLayout(false)
        Me.Group3.PerformLayout
        Me.Group2.ResumeLayout(false)
        Me.Group2.PerformLayout
        Me.Group5.ResumeLayout(false)
        Me.Group5.PerformLayout
        Me.Group7.ResumeLayout(false)
        Me.Group7.PerformLayout
        Me.TabPmErp.ResumeLayout(false)
        Me.TabPmErp.PerformLayout
        Me.Group8.ResumeLayout(false)
        Me.Group8.PerformLayout
        Me.Group10.ResumeLayout(false)
        Me.Group10.PerformLayout
        Me.Group9.ResumeLayout(false)
        Me.Group9.PerformLayout
        Me.TabAdmin.ResumeLayout(false)
        Me.TabAdmin.PerformLayout
        Me.Group4.ResumeLayout(false)
        Me.Group4.PerformLayout
        Me.Group11.ResumeLayout(false)
        Me.Group11.PerformLayout
        Me.ResumeLayout(false)

    End Sub

    Friend WithEvents TabPmErp As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents TabAdmin As Microsoft.Office.Tools.Ribbon.RibbonTab
End Class
