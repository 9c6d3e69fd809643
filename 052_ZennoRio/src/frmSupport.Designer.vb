<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSupport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSupport))
        Me.LstPick = New System.Windows.Forms.ListView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.HandyLinksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.AASHTOWebsiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MUTCDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ADAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AccessibilityGuidelinesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NOAAATLAS14ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ECSOCADDResourcesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CADDProductionCriteriaHandbookCPCHToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PELTELINCivil3DWorkFlowsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BRIRINIXPublicationsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.PELTELINStandardPlansToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StateOfFloridaCountyMApsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.PlansPreparationManualPPMToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExploreFDOTC3DInstallDirectoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PELTELINBasisOfEstimatesManualBOEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OfficeOfDesignHomePageToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OfficeOfDesignsPublicationListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BRIRINIXGoToMeetingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CADDWebSiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ServiceNowPELTELINToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ServiceNowNonPELTELINToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CmdExit = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LstPick
        '
        Me.LstPick.AllowDrop = True
        Me.LstPick.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.LstPick.Cursor = System.Windows.Forms.Cursors.Hand
        resources.ApplyResources(Me.LstPick, "LstPick")
        Me.LstPick.ForeColor = System.Drawing.SystemColors.MenuText
        Me.LstPick.HideSelection = False
        Me.LstPick.LargeImageList = Me.ImageList1
        Me.LstPick.MultiSelect = False
        Me.LstPick.Name = "LstPick"
        Me.LstPick.UseCompatibleStateImageBehavior = False
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        resources.ApplyResources(Me.ImageList1, "ImageList1")
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.RichTextBox1, "RichTextBox1")
        Me.RichTextBox1.ForeColor = System.Drawing.SystemColors.MenuText
        Me.RichTextBox1.Name = "RichTextBox1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.Transparent
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HandyLinksToolStripMenuItem, Me.ECSOCADDResourcesToolStripMenuItem, Me.BRIRINIXGoToMeetingToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'HandyLinksToolStripMenuItem
        '
        Me.HandyLinksToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.HandyLinksToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator3, Me.AASHTOWebsiteToolStripMenuItem, Me.MUTCDToolStripMenuItem, Me.ADAToolStripMenuItem, Me.NOAAATLAS14ToolStripMenuItem})
        resources.ApplyResources(Me.HandyLinksToolStripMenuItem, "HandyLinksToolStripMenuItem")
        Me.HandyLinksToolStripMenuItem.Name = "HandyLinksToolStripMenuItem"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'AASHTOWebsiteToolStripMenuItem
        '
        Me.AASHTOWebsiteToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.AASHTOWebsiteToolStripMenuItem, "AASHTOWebsiteToolStripMenuItem")
        Me.AASHTOWebsiteToolStripMenuItem.Name = "AASHTOWebsiteToolStripMenuItem"
        '
        'MUTCDToolStripMenuItem
        '
        Me.MUTCDToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.MUTCDToolStripMenuItem, "MUTCDToolStripMenuItem")
        Me.MUTCDToolStripMenuItem.Name = "MUTCDToolStripMenuItem"
        '
        'ADAToolStripMenuItem
        '
        Me.ADAToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.ADAToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AccessibilityGuidelinesToolStripMenuItem})
        resources.ApplyResources(Me.ADAToolStripMenuItem, "ADAToolStripMenuItem")
        Me.ADAToolStripMenuItem.Name = "ADAToolStripMenuItem"
        '
        'AccessibilityGuidelinesToolStripMenuItem
        '
        Me.AccessibilityGuidelinesToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.AccessibilityGuidelinesToolStripMenuItem, "AccessibilityGuidelinesToolStripMenuItem")
        Me.AccessibilityGuidelinesToolStripMenuItem.Name = "AccessibilityGuidelinesToolStripMenuItem"
        '
        'NOAAATLAS14ToolStripMenuItem
        '
        Me.NOAAATLAS14ToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.NOAAATLAS14ToolStripMenuItem, "NOAAATLAS14ToolStripMenuItem")
        Me.NOAAATLAS14ToolStripMenuItem.Name = "NOAAATLAS14ToolStripMenuItem"
        '
        'ECSOCADDResourcesToolStripMenuItem
        '
        Me.ECSOCADDResourcesToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.ECSOCADDResourcesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CADDProductionCriteriaHandbookCPCHToolStripMenuItem, Me.PELTELINCivil3DWorkFlowsToolStripMenuItem, Me.BRIRINIXPublicationsToolStripMenuItem1, Me.PELTELINStandardPlansToolStripMenuItem, Me.StateOfFloridaCountyMApsToolStripMenuItem1, Me.PlansPreparationManualPPMToolStripMenuItem, Me.ExploreFDOTC3DInstallDirectoryToolStripMenuItem, Me.PELTELINBasisOfEstimatesManualBOEToolStripMenuItem, Me.PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1, Me.OfficeOfDesignHomePageToolStripMenuItem1, Me.OfficeOfDesignsPublicationListToolStripMenuItem})
        resources.ApplyResources(Me.ECSOCADDResourcesToolStripMenuItem, "ECSOCADDResourcesToolStripMenuItem")
        Me.ECSOCADDResourcesToolStripMenuItem.Name = "ECSOCADDResourcesToolStripMenuItem"
        '
        'CADDProductionCriteriaHandbookCPCHToolStripMenuItem
        '
        Me.CADDProductionCriteriaHandbookCPCHToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.CADDProductionCriteriaHandbookCPCHToolStripMenuItem, "CADDProductionCriteriaHandbookCPCHToolStripMenuItem")
        Me.CADDProductionCriteriaHandbookCPCHToolStripMenuItem.Name = "CADDProductionCriteriaHandbookCPCHToolStripMenuItem"
        '
        'PELTELINCivil3DWorkFlowsToolStripMenuItem
        '
        Me.PELTELINCivil3DWorkFlowsToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.PELTELINCivil3DWorkFlowsToolStripMenuItem, "PELTELINCivil3DWorkFlowsToolStripMenuItem")
        Me.PELTELINCivil3DWorkFlowsToolStripMenuItem.Name = "PELTELINCivil3DWorkFlowsToolStripMenuItem"
        '
        'BRIRINIXPublicationsToolStripMenuItem1
        '
        Me.BRIRINIXPublicationsToolStripMenuItem1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.BRIRINIXPublicationsToolStripMenuItem1, "BRIRINIXPublicationsToolStripMenuItem1")
        Me.BRIRINIXPublicationsToolStripMenuItem1.Name = "BRIRINIXPublicationsToolStripMenuItem1"
        '
        'PELTELINStandardPlansToolStripMenuItem
        '
        Me.PELTELINStandardPlansToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.PELTELINStandardPlansToolStripMenuItem, "PELTELINStandardPlansToolStripMenuItem")
        Me.PELTELINStandardPlansToolStripMenuItem.Name = "PELTELINStandardPlansToolStripMenuItem"
        '
        'StateOfFloridaCountyMApsToolStripMenuItem1
        '
        Me.StateOfFloridaCountyMApsToolStripMenuItem1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.StateOfFloridaCountyMApsToolStripMenuItem1, "StateOfFloridaCountyMApsToolStripMenuItem1")
        Me.StateOfFloridaCountyMApsToolStripMenuItem1.Name = "StateOfFloridaCountyMApsToolStripMenuItem1"
        '
        'PlansPreparationManualPPMToolStripMenuItem
        '
        Me.PlansPreparationManualPPMToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.PlansPreparationManualPPMToolStripMenuItem, "PlansPreparationManualPPMToolStripMenuItem")
        Me.PlansPreparationManualPPMToolStripMenuItem.Name = "PlansPreparationManualPPMToolStripMenuItem"
        '
        'ExploreFDOTC3DInstallDirectoryToolStripMenuItem
        '
        Me.ExploreFDOTC3DInstallDirectoryToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.ExploreFDOTC3DInstallDirectoryToolStripMenuItem, "ExploreFDOTC3DInstallDirectoryToolStripMenuItem")
        Me.ExploreFDOTC3DInstallDirectoryToolStripMenuItem.Name = "ExploreFDOTC3DInstallDirectoryToolStripMenuItem"
        '
        'PELTELINBasisOfEstimatesManualBOEToolStripMenuItem
        '
        Me.PELTELINBasisOfEstimatesManualBOEToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.PELTELINBasisOfEstimatesManualBOEToolStripMenuItem, "PELTELINBasisOfEstimatesManualBOEToolStripMenuItem")
        Me.PELTELINBasisOfEstimatesManualBOEToolStripMenuItem.Name = "PELTELINBasisOfEstimatesManualBOEToolStripMenuItem"
        '
        'PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1
        '
        Me.PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1, "PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1")
        Me.PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1.Name = "PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1"
        '
        'OfficeOfDesignHomePageToolStripMenuItem1
        '
        Me.OfficeOfDesignHomePageToolStripMenuItem1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.OfficeOfDesignHomePageToolStripMenuItem1, "OfficeOfDesignHomePageToolStripMenuItem1")
        Me.OfficeOfDesignHomePageToolStripMenuItem1.Name = "OfficeOfDesignHomePageToolStripMenuItem1"
        '
        'OfficeOfDesignsPublicationListToolStripMenuItem
        '
        Me.OfficeOfDesignsPublicationListToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.OfficeOfDesignsPublicationListToolStripMenuItem, "OfficeOfDesignsPublicationListToolStripMenuItem")
        Me.OfficeOfDesignsPublicationListToolStripMenuItem.Name = "OfficeOfDesignsPublicationListToolStripMenuItem"
        '
        'BRIRINIXGoToMeetingToolStripMenuItem
        '
        Me.BRIRINIXGoToMeetingToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.BRIRINIXGoToMeetingToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CADDWebSiteToolStripMenuItem, Me.ServiceNowPELTELINToolStripMenuItem, Me.ServiceNowNonPELTELINToolStripMenuItem})
        resources.ApplyResources(Me.BRIRINIXGoToMeetingToolStripMenuItem, "BRIRINIXGoToMeetingToolStripMenuItem")
        Me.BRIRINIXGoToMeetingToolStripMenuItem.Name = "BRIRINIXGoToMeetingToolStripMenuItem"
        '
        'CADDWebSiteToolStripMenuItem
        '
        Me.CADDWebSiteToolStripMenuItem.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.CADDWebSiteToolStripMenuItem, "CADDWebSiteToolStripMenuItem")
        Me.CADDWebSiteToolStripMenuItem.Name = "CADDWebSiteToolStripMenuItem"
        '
        'ServiceNowPELTELINToolStripMenuItem
        '
        Me.ServiceNowPELTELINToolStripMenuItem.Image = My.Resources.Resources.CustomerPortal
        Me.ServiceNowPELTELINToolStripMenuItem.Name = "ServiceNowPELTELINToolStripMenuItem"
        resources.ApplyResources(Me.ServiceNowPELTELINToolStripMenuItem, "ServiceNowPELTELINToolStripMenuItem")
        '
        'ServiceNowNonPELTELINToolStripMenuItem
        '
        Me.ServiceNowNonPELTELINToolStripMenuItem.Image = My.Resources.Resources.RequestCADDSupport
        Me.ServiceNowNonPELTELINToolStripMenuItem.Name = "ServiceNowNonPELTELINToolStripMenuItem"
        resources.ApplyResources(Me.ServiceNowNonPELTELINToolStripMenuItem, "ServiceNowNonPELTELINToolStripMenuItem")
        '
        'CmdExit
        '
        resources.ApplyResources(Me.CmdExit, "CmdExit")
        Me.CmdExit.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.CmdExit.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.CmdExit.Name = "CmdExit"
        Me.CmdExit.UseVisualStyleBackColor = False
        '
        'TextBox1
        '
        resources.ApplyResources(Me.TextBox1, "TextBox1")
        Me.TextBox1.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.ForeColor = System.Drawing.SystemColors.InfoText
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'frmSupport
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.CmdExit)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.LstPick)
        Me.Controls.Add(Me.MenuStrip1)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.SystemColors.Desktop
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSupport"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LstPick As ListView
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents HandyLinksToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents CmdExit As Button
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ECSOCADDResourcesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BRIRINIXPublicationsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents CADDProductionCriteriaHandbookCPCHToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BRIRINIXGoToMeetingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StateOfFloridaCountyMApsToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents PELTELINCivil3DWorkFlowsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AASHTOWebsiteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MUTCDToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents CADDWebSiteToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PELTELINStandardPlansToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PlansPreparationManualPPMToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExploreFDOTC3DInstallDirectoryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PELTELINBasisOfEstimatesManualBOEToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PELTELINTrafficEngineeringAndOperationsOfficeToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents OfficeOfDesignHomePageToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents OfficeOfDesignsPublicationListToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ADAToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AccessibilityGuidelinesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NOAAATLAS14ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ServiceNowPELTELINToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ServiceNowNonPELTELINToolStripMenuItem As ToolStripMenuItem
End Class
