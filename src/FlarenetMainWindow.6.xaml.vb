Imports System.Windows
Imports System
Imports System.Windows.Controls
Imports Infragistics.Windows.DataPresenter



Imports Infragistics.Windows.Ribbon.Events

Imports FnetApplication.Constants
Imports FnetApplication.Functions
Imports FnetApplication.Views
Imports FnetApplication.DeconCollection
Imports FnetProject1


Imports FnetApplication.UserControls
Imports AspenTech.HtmlHelp.HelpIntegration


Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

End Class
