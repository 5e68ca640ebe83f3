<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Ribbon1))
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.Group4 = Me.Factory.CreateRibbonGroup
        Me.VersionButton = Me.Factory.CreateRibbonButton
        Me.DebugToggleButton = Me.Factory.CreateRibbonToggleButton
        Me.AdminToggleButton = Me.Factory.CreateRibbonToggleButton
        Me.GLVButton = Me.Factory.CreateRibbonButton
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.AddDeliverableButton = Me.Factory.CreateRibbonButton
        Me.CreatePWAProject = Me.Factory.CreateRibbonButton
        Me.Group3 = Me.Factory.CreateRibbonGroup
        Me.ImportMarginButton = Me.Factory.CreateRibbonButton
        Me.Group2 = Me.Factory.CreateRibbonGroup
        Me.SendUpdates = Me.Factory.CreateRibbonButton
        Me.UpdateStatus = Me.Factory.CreateRibbonButton
        Me.UpdateProc = Me.Factory.CreateRibbonButton
        Me.CheckSchedule = Me.Factory.CreateRibbonButton
        Me.Group5 = Me.Factory.CreateRibbonGroup
        Me.ChangeManager = Me.Factory.CreateRibbonButton
        Me.ChangeResource = Me.Factory.CreateRibbonButton
        Me.Group6 = Me.Factory.CreateRibbonGroup
        Me.Archive = Me.Factory.CreateRibbonButton
        Me.Group7 = Me.Factory.CreateRibbonGroup
        Me.TransferTask = Me.Factory.CreateRibbonButton
        Me.Group8 = Me.Factory.CreateRibbonGroup
        Me.CreateTemplate = Me.Factory.CreateRibbonButton
        Me.EditTemplate = Me.Factory.CreateRibbonButton
        Me.SaveTemplate = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.Group4.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Group3.SuspendLayout()
        Me.Group2.SuspendLayout()
        Me.Group5.SuspendLayout()
        Me.Group6.SuspendLayout()
        Me.Group7.SuspendLayout()
        Me.Group8.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Groups.Add(Me.Group4)
        Me.Tab1.Groups.Add(Me.Group1)
        Me.Tab1.Groups.Add(Me.Group3)
        Me.Tab1.Groups.Add(Me.Group2)
        Me.Tab1.Groups.Add(Me.Group5)
        Me.Tab1.Groups.Add(Me.Group6)
        Me.Tab1.Groups.Add(Me.Group7)
        Me.Tab1.Groups.Add(Me.Group8)
        Me.Tab1.Label = "IBPM"
        Me.Tab1.Name = "Tab1"
        '
        'Group4
        '
        Me.Group4.Items.Add(Me.VersionButton)
        Me.Group4.Items.Add(Me.DebugToggleButton)
        Me.Group4.Items.Add(Me.AdminToggleButton)
        Me.Group4.Items.Add(Me.GLVButton)
        Me.Group4.Label = "RalriRex (C)"
        Me.Group4.Name = "Group4"
        '
        'VersionButton
        '
        Me.VersionButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.VersionButton.Image = My.Resources.Resources.Version
        Me.VersionButton.Label = "Template Version"
        Me.VersionButton.Name = "VersionButton"
        Me.VersionButton.ShowImage = True
        '
        'DebugToggleButton
        '
        Me.DebugToggleButton.Image = My.Resources.Resources.Debug
        Me.DebugToggleButton.Label = "Debug"
        Me.DebugToggleButton.Name = "DebugToggleButton"
        Me.DebugToggleButton.ShowImage = True
        '
        'AdminToggleButton
        '
        Me.AdminToggleButton.Image = My.Resources.Resources.Admin
        Me.AdminToggleButton.Label = "Admin"
        Me.AdminToggleButton.Name = "AdminToggleButton"
        Me.AdminToggleButton.ShowImage = True
        '
        'GLVButton
        '
        Me.GLVButton.Label = "Get Latest"
        Me.GLVButton.Name = "GLVButton"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.AddDeliverableButton)
        Me.Group1.Items.Add(Me.CreatePWAProject)
        Me.Group1.Label = "Config"
        Me.Group1.Name = "Group1"
        '
        'AddDeliverableButton
        '
        Me.AddDeliverableButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AddDeliverableButton.Image = My.Resources.Resources.ItemToSchedule
        Me.AddDeliverableButton.Label = "Add Deliverable"
        Me.AddDeliverableButton.Name = "AddDeliverableButton"
        Me.AddDeliverableButton.ShowImage = True
        '
        'CreatePWAProject
        '
        Me.CreatePWAProject.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CreatePWAProject.Image = My.Resources.Resources.CRToSchedule
        Me.CreatePWAProject.Label = "Create Project"
        Me.CreatePWAProject.Name = "CreatePWAProject"
        Me.CreatePWAProject.ShowImage = True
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
        Me.ImportMarginButton.Image = My.Resources.Resources.QuoteToSchedule
        Me.ImportMarginButton.Label = "Import Margins"
        Me.ImportMarginButton.Name = "ImportMarginButton"
        Me.ImportMarginButton.ShowImage = True
        '
        'Group2
        '
        Me.Group2.Items.Add(Me.SendUpdates)
        Me.Group2.Items.Add(Me.UpdateStatus)
        Me.Group2.Items.Add(Me.UpdateProc)
        Me.Group2.Items.Add(Me.CheckSchedule)
        Me.Group2.Label = "Maintenance"
        Me.Group2.Name = "Group2"
        '
        'SendUpdates
        '
        Me.SendUpdates.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SendUpdates.Image = CType(resources.GetObject("SendUpdates.Image"), System.Drawing.Image)
        Me.SendUpdates.Label = "Update Team"
        Me.SendUpdates.Name = "SendUpdates"
        Me.SendUpdates.ShowImage = True
        '
        'UpdateStatus
        '
        Me.UpdateStatus.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UpdateStatus.Image = My.Resources.Resources.UpdateStatus
        Me.UpdateStatus.Label = "Update Status"
        Me.UpdateStatus.Name = "UpdateStatus"
        Me.UpdateStatus.ShowImage = True
        '
        'UpdateProc
        '
        Me.UpdateProc.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.UpdateProc.Image = My.Resources.Resources.UpdateProc
        Me.UpdateProc.Label = "Update Procurement"
        Me.UpdateProc.Name = "UpdateProc"
        Me.UpdateProc.ShowImage = True
        '
        'CheckSchedule
        '
        Me.CheckSchedule.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CheckSchedule.Image = My.Resources.Resources.CheckSchedule
        Me.CheckSchedule.Label = "Check Schedule"
        Me.CheckSchedule.Name = "CheckSchedule"
        Me.CheckSchedule.ShowImage = True
        '
        'Group5
        '
        Me.Group5.Items.Add(Me.ChangeManager)
        Me.Group5.Items.Add(Me.ChangeResource)
        Me.Group5.Label = "Resource Changes"
        Me.Group5.Name = "Group5"
        '
        'ChangeManager
        '
        Me.ChangeManager.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ChangeManager.Image = My.Resources.Resources.ChangePM
        Me.ChangeManager.Label = "Change Manager"
        Me.ChangeManager.Name = "ChangeManager"
        Me.ChangeManager.ShowImage = True
        '
        'ChangeResource
        '
        Me.ChangeResource.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ChangeResource.Enabled = False
        Me.ChangeResource.Image = My.Resources.Resources.ChangeResource
        Me.ChangeResource.Label = "Change Resource"
        Me.ChangeResource.Name = "ChangeResource"
        Me.ChangeResource.ShowImage = True
        Me.ChangeResource.Visible = False
        '
        'Group6
        '
        Me.Group6.Items.Add(Me.Archive)
        Me.Group6.Label = "Archive"
        Me.Group6.Name = "Group6"
        '
        'Archive
        '
        Me.Archive.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Archive.Image = My.Resources.Resources.ArchiveSchedule
        Me.Archive.Label = "Archive"
        Me.Archive.Name = "Archive"
        Me.Archive.ShowImage = True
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
        Me.TransferTask.Image = My.Resources.Resources.TransferTask
        Me.TransferTask.Label = "Transfer Task"
        Me.TransferTask.Name = "TransferTask"
        Me.TransferTask.ShowImage = True
        '
        'Group8
        '
        Me.Group8.Items.Add(Me.CreateTemplate)
        Me.Group8.Items.Add(Me.EditTemplate)
        Me.Group8.Items.Add(Me.SaveTemplate)
        Me.Group8.Label = "PM ERP"
        Me.Group8.Name = "Group8"
        '
        'CreateTemplate
        '
        Me.CreateTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.CreateTemplate.Image = CType(resources.GetObject("CreateTemplate.Image"), System.Drawing.Image)
        Me.CreateTemplate.Label = "Create Template"
        Me.CreateTemplate.Name = "CreateTemplate"
        Me.CreateTemplate.ShowImage = True
        '
        'EditTemplate
        '
        Me.EditTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.EditTemplate.Image = CType(resources.GetObject("EditTemplate.Image"), System.Drawing.Image)
        Me.EditTemplate.Label = "Edit Template"
        Me.EditTemplate.Name = "EditTemplate"
        Me.EditTemplate.ShowImage = True
        '
        'SaveTemplate
        '
        Me.SaveTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.SaveTemplate.Image = CType(resources.GetObject("SaveTemplate.Image"), System.Drawing.Image)
        Me.SaveTemplate.Label = "Save Template"
        Me.SaveTemplate.Name = "SaveTemplate"
        Me.SaveTemplate.ShowImage = True
        '
        'Ribbon1
        '
        Me.Name = "Ribbon1"
        Me.RibbonType = "Microsoft.Project.Project"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.Group4.ResumeLayout(False)
        Me.Group4.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()
        Me.Group3.ResumeLayout(False)
        Me.Group3.PerformLayout()
        Me.Group2.ResumeLayout(False)
        Me.Group2.PerformLayout()
        Me.Group5.ResumeLayout(False)
        Me.Group5.PerformLayout()
        Me.Group6.ResumeLayout(False)
        Me.Group6.PerformLayout()
        Me.Group7.ResumeLayout(False)
        Me.Group7.PerformLayout()
        Me.Group8.ResumeLayout(False)
        Me.Group8.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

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
    Friend WithEvents Group6 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Archive As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group7 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents TransferTask As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CreateTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group8 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents SaveTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents EditTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents SendUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AdminToggleButton As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents GLVButton As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

Partial Class ThisRibbonCollection

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As Ribbon1
        Get
            Return Me.GetRibbon(Of Ribbon1)()
        End Get
    End Property
End Class
