Imports System.Threading.Thread
Imports System.Threading

Imports FnetControls
Imports System.Windows.Controls.Ribbon
Imports System.Windows
Imports FlarenetFramework

Imports FnetGlobals
Imports System.Drawing

Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports System.Windows.Baml2006
Imports System.Windows.Markup

Imports AspenTech.Flare
Imports FlarenetInfrastructure


Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

#Region "Member Data"
    ' Keep track of if dialogs are opened
    ''' <summary>
    ''' The open flag and the dialog reference are separate fields, so code that sets or clears one
    ''' has to update the other to keep them in step. The same applies to every flag and window pair
    ''' below.
    ''' </summary>
    Private m_ComponentWindow As WpfDialogs.Components

    Private m_ComponentManagerWindow As WpfDialogs.ComponentManager

    Private m_PipeManagerWindow As WpfDialogs.PipeManager

    Private m_NodeManagerWindow As WpfDialogs.NodeManager

    Private m_ScenarioManagerWindow As WpfDialogs.ScenarioManager

    Private m_ImportWizardWindow As WpfDialogs.ImportWizard

    Private m_ExportWizardWindow As WpfDialogs.ExportWizard

    Private m_ImportHysysWindow As WpfDialogs.ImportHysys

    Private m_ImportTextWindow As WpfDialogs.ImportText

    Private m_ImportAspenPlusWindow As WpfDialogs.ImportAspenPlus

    Private m_ImportAspenDynamicsWindow As WpfDialogs.ImportAspenDynamics

    Private design As FlarenetFramework.NetworkSolver.Design

    ''' <summary>
    ''' Imports System.Threading.Thread puts Thread's shared members, such as Sleep and
    ''' CurrentThread, in scope without qualification. Code running on this thread must not touch
    ''' the window's WPF elements directly, because they belong to the thread that created them. It
    ''' has to go through the Dispatcher instead.
    ''' </summary>
    Private solverThread As System.Threading.Thread

#End Region



    ''' <summary>
    ''' This field is Shared, so there is one value for the whole application domain rather than one
    ''' per window. Being Public, it can be changed from anywhere, and it starts at 0.
    ''' </summary>
    Public Shared theNo As Integer = 0

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so raising these events needs no null
    ''' check. The window holds each subscriber's delegate, which keeps that subscriber alive until
    ''' it removes its handler or the window itself is released.
    ''' </summary>
    Public Event DynamicModeChanged As DynamicModeChangedEventHandler


End Class
