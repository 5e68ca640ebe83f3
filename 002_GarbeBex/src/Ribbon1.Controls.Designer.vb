Partial Public Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Friend WithEvents Group11 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents RestoreArchive As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AddReqButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BtnSyncToJira As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SetProvider As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SetIntegratedProvider As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ManageLocksButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents BtnReviewFinishChanges As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SyncTimesheetsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ProfileSummaryLabel As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents ProfileIntegratedProviderLabel As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents ProfileDocumentProviderLabel As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents EditWorkTypesButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents EditSkillsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group9 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Group10 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ImportComponentListButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ManageComponentItemsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ImportCustomSolutionsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SwapToAiExecutionButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    'Fields of the controls that InitializeComponent creates, from the older designer (Ribbon1.Designer.vb)
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents VersionButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents DebugToggleButton As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents AddDeliverableButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CreatePWAProject As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group3 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ImportMarginButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group4 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Group2 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents UpdateStatus As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents UpdateProc As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ChangeResource As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CheckSchedule As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ChangeManager As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group5 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Archive As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group7 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TransferTask As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CreateTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group8 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents SaveTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents EditTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SendUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AdminToggleButton As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
End Class
