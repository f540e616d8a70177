Imports System.Windows
Imports System.Runtime.ExceptionServices
Imports System.Security
Imports System.Windows.Media.Animation
Imports System.Deployment.Application
Imports System.Drawing.Printing
Imports System.Windows.Controls
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.CommonShell.Infrastructure
Imports QuickType
Imports UnitsNet
Imports UnitsNet.Units
Imports System.Windows.Threading
Imports FnetAppResources = FlareNetAppResources.Properties
Imports Fnet
Imports Views
Imports FnetApplication.CustomCommands
Imports FlareNetAppResources
Imports AspenTech.HtmlHelp
Imports WebCore.WebAddress
Imports Microsoft.Practices.Unity
Imports Infragistics.Windows.Ribbon

Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

    ''' <summary>
    ''' Declaring these fields WithEvents lets methods bind with a Handles clause. Assigning a new
    ''' instance to a field moves those handlers to it, and assigning Nothing detaches them. Because
    ''' the fields are Friend, any code in the assembly can replace them.
    ''' </summary>
    Friend WithEvents contentHost As AspenTech.Visualisation.CommonShell.CommonShellContentHost
    Friend WithEvents XamRibbon1 As XamRibbon
    Friend WithEvents applicationMenu As ApplicationMenu
    Friend WithEvents btnNew As ButtonTool
    Friend WithEvents btnOpen As ButtonTool
    Friend WithEvents btnSave As ButtonTool
    Friend WithEvents importSources As MenuTool
    Friend WithEvents importSimulatorReliefValve As ButtonTool
    Friend WithEvents importHysysStream As ButtonTool
    Friend WithEvents importHysysDepressuringUtility As ButtonTool
    Friend WithEvents importAspenPlus As ButtonTool
    Friend WithEvents importAspenPlusDynamics As ButtonTool
    Friend WithEvents importText As ButtonTool
    Friend WithEvents btnImportWizard As ButtonTool
    Friend WithEvents Export As MenuTool
    Friend WithEvents btnPrint As ButtonTool
    Friend WithEvents btnPrinterSetup As ButtonTool
    Friend WithEvents btnVersionCompare As ButtonTool
    Friend WithEvents btnAbout As ButtonTool
    Friend WithEvents btnPreferences As ButtonTool
    Friend WithEvents btnClose As ButtonTool
    Friend WithEvents btnPipeClass As ButtonTool
    Friend WithEvents GetStarted As RibbonTabItem
    Friend WithEvents btnWhatsnew As ButtonTool
    Friend WithEvents btnOpenHelp As ButtonTool
    Friend WithEvents btnGroup As ButtonTool
    Friend WithEvents btnSupport As ButtonTool
    Friend WithEvents btnHomepage As ButtonTool
    Friend WithEvents btnChat As ButtonTool
    Friend WithEvents btnTosupport As ButtonTool
    Friend WithEvents btnDocumentation As ButtonTool
    Friend WithEvents btnCheckforUpdates As ButtonTool
    Friend WithEvents grid1 As System.Windows.Controls.Grid
    ''' <summary>
    ''' These are plain WPF controls, so code running off the UI thread must marshal updates through
    ''' the Dispatcher before setting any label text or the ProgressBar value.
    ''' </summary>
    Friend WithEvents lblStatus As System.Windows.Controls.Label
    Friend WithEvents ProgressBar As System.Windows.Controls.ProgressBar
    Friend WithEvents lblMode As System.Windows.Controls.Label
    Friend WithEvents lblCurrentAction As System.Windows.Controls.Label
    Friend WithEvents lblInnerLoopStatus As System.Windows.Controls.Label
    Friend WithEvents lblOuterLoopStatus As System.Windows.Controls.Label
    Friend WithEvents lblSizingStatus As System.Windows.Controls.Label
    Friend WithEvents lblTime As System.Windows.Controls.Label

End Class
