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
End Class
