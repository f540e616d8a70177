Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents btnExit As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents quickaccesstoolbar As Infragistics.Windows.Ribbon.QuickAccessToolbar

    Friend WithEvents ribbongroupClipboard As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents btCopy As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPaste As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ComboBoxToolUnits As Infragistics.Windows.Ribbon.ComboEditorTool

    Friend WithEvents btnUnitOptions As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnRun As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ToolTipRun As Infragistics.Windows.Ribbon.XamRibbonScreenTip

    Friend WithEvents btnStop As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ToolTipStop As Infragistics.Windows.Ribbon.XamRibbonScreenTip

    Friend WithEvents btnModelCheck As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnOptions As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ComboBoxToolScenarios As Infragistics.Windows.Ribbon.ComboEditorTool

    Friend WithEvents ComboBoxToolCalculationMode As Infragistics.Windows.Ribbon.ComboEditorTool

    Friend WithEvents btnRating As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents btnDesign As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents btnDebottleneck As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents menuImportSources As Infragistics.Windows.Ribbon.MenuTool

    Friend WithEvents btnImportSimulatorReliefValve As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportHysysStream As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportHysysDepressuringUtility As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportAspenPlus As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportAspenPlusDynamics As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportText As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnImportSetup As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnExportSetup As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnToggleDynamic As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents btnIntegrator As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnSOptions As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btDynamicAssistantWizard As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ribbongroupTool As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents menuSourceTools As Infragistics.Windows.Ribbon.MenuTool

    Friend WithEvents btnAddSingleSS As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnRefreshST As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnIgnoreZFS As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnRestoreZFS As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnSizeInletLines As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnUpdateRatedFlow As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents menuSupportTools As Infragistics.Windows.Ribbon.MenuTool

    Friend WithEvents btnUpdateHypoProperties As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnAPI2000Method As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ribbongroupBuild As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents btnComponentManager As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnScenarioManager As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPipeManager As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnNodeManager As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents ribbongroupSummaries As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents menuSummaries As Infragistics.Windows.Ribbon.MenuTool

    Friend WithEvents View As Infragistics.Windows.Ribbon.RibbonTabItem

    Friend WithEvents PFD As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnModelPalette As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents errorListToolItem As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents traceListToolItem As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents PFDZoomGroup As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents dlgZoom As AspenTech.Visualisation.CommonShell.RibbonTools.ZoomDialogTool

    Friend WithEvents btnZoomIn As AspenTech.Visualisation.CommonShell.RibbonTools.ZoomInTool

    Friend WithEvents btnPFDZoomIn As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnZoomOut As AspenTech.Visualisation.CommonShell.RibbonTools.ZoomOutTool

    Friend WithEvents btnPFDZoomOut As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPFDZoomAll As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPFDZoomAll_ToolTip As Infragistics.Windows.Ribbon.XamRibbonScreenTip

    Friend WithEvents btnDragZoom As Infragistics.Windows.Ribbon.ToggleButtonTool

    Friend WithEvents Layout As Infragistics.Windows.Ribbon.RibbonGroup

    Friend WithEvents btnContents As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents Customize As Infragistics.Windows.Ribbon.RibbonTabItem

    Friend WithEvents btnComponentsDataBaseScreen As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPipeScheduleDataBaseScreen As Infragistics.Windows.Ribbon.ButtonTool

    Friend WithEvents btnPipeFittingsDataBaseScreen As Infragistics.Windows.Ribbon.ButtonTool

End Class
