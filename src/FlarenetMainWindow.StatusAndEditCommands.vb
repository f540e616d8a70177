' Drives the main window's status bar and its edit, print and compare commands. Solver state and
' the current case's error messages are reduced to a six-entry string list, and one routine maps
' that list onto a coloured status label, a progress bar and five text labels. Clipboard commands
' go to the active document screen, either through its own clipboard interface or through the
' standard WPF copy command. A finished solve runs a fixed sequence: stop the timer, log the
' elapsed time, refresh the status, re-enable controls, publish an end-of-solve event, then
' refresh the wizard's grid if it is open.
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls
Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports FnetResources
Imports Flowsheeting
Imports Infragistics.Windows.DataPresenter
Imports Lassalle.PFD
Imports Lassalle.PFD.LassalleUtilities
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Data
Imports System.Deployment.Application
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports WpfDialogs
Imports System.Windows.Ink
Imports System.Reflection
Imports Microsoft.Win32.SafeHandles
Imports Microsoft.Practices.Composite.Modularity
Imports Microsoft.Practices.Composite.Regions
Imports Microsoft.Practices.Composite.Events
Imports FlarenetFramework.UnitOps

Partial Public Class FlarenetMainWindow
    Inherits CommonShellWindow

#Region "Dynamic Assistant Wizard"

    ''' <summary>
    ''' When this is not Nothing after a solve, its scenario results grid is regenerated at the end
    ''' of UpdateAfterFinishSolve.
    ''' </summary>
    Private dynamicAssistantWizardWindow As DynamicAssistantWizard

#End Region

#Region "Status Bar and Edit Commands"


    ''' <summary>
    ''' Updates the dynamic data.
    ''' </summary>
    Private Sub UpdateDynamicData()

        ' Publishes a new, empty argument object through the shared event aggregator; subscribers
        ' decide what to refresh.
        EventAggregator.GetEvent(Of UpdateDynamicDataEvent)().Publish(New UpdateDynamicDataEventArgs())

    End Sub


    ''' <summary>
    ''' Technical Support
    ''' </summary>
    Private Sub TechnicalSupport()

        Try
            ' Shell execution lets the operating system choose the handler; any exception from
            ' starting the process is caught and dropped, so nothing is reported.
            Process.Start(New ProcessStartInfo("https://support.example") With {.WindowStyle = ProcessWindowStyle.Normal, .UseShellExecute = True})

        Catch ex As System.Exception

        End Try

    End Sub


    ''' <summary>
    ''' Updates the status.
    ''' </summary>
    ''' <param name="values">The values.</param>
    Private Sub UpdateStatus(ByVal values As List(Of String))

        ' The list must hold at least six entries. Entry 0 is compared with enum member names as
        ' text: the OK name gives a green label and a full bar, the warning name gives yellow and
        ' full, and anything else, including the Undef name used for edit mode, gives red with an
        ' empty bar.
        If values(0) = Solver.en_BackgroundProgressBar.IMA_OK.ToString Then
            Me.lblStatus.Background = Brushes.Lime
            Me.ProgressBar.Value = 100
        ElseIf values(0) = Solver.en_BackgroundProgressBar.IMA_Warning.ToString Then
            Me.lblStatus.Background = Brushes.Yellow
            Me.ProgressBar.Value = 100
        Else
            Me.lblStatus.Background = Brushes.Red
            Me.ProgressBar.Value = 0
        End If

        ' Entries 1 to 5 go straight to the mode, current action, inner loop, outer loop and
        ' sizing labels, so callers that pass empty strings clear those labels.
        Me.lblMode.Content = values(1)
        Me.lblCurrentAction.Content = values(2)
        Me.lblInnerLoopStatus.Content = values(3)
        Me.lblOuterLoopStatus.Content = values(4)
        Me.lblSizingStatus.Content = values(5)

    End Sub


    ''' <summary>
    ''' Prepare Edit Status
    ''' </summary>
    Private Sub PrepareEditStatus()

        ' Unit-operation text on the flowsheet is refreshed before the bar switches to edit mode;
        ' state Undef with the edit text shows as red with a zero bar.
        Me.PFDRefreshTextForUnitOperation()

        Dim lValue As New List(Of String) From {Solver.en_BackgroundProgressBar.Undef.ToString, FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}
        Me.UpdateStatus(lValue)

    End Sub


    ''' <summary>
    ''' Done Status
    ''' </summary>
    Private Sub DoneStatus()

        Dim lValue As List(Of String)
        ' Check if solve failed
        Dim lHasWarning As Boolean = False
        Dim lHasNormal As Boolean = False

        ' One pass over the case's messages notes whether any are Normal or Warning; other types
        ' are ignored.
        For Each lError As ErrorMessage In FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.ErrorMessages

            Select Case lError.ErrorType
                Case en_ErrorType.Normal
                    lHasNormal = True

                Case en_ErrorType.Warning
                    lHasWarning = True

            End Select

        Next

        ' Priority order: a dirty scenario or any Normal message shows edit mode, otherwise
        ' warnings show yellow Done, otherwise green Done. For example, a clean scenario with one
        ' warning and no Normal messages gives the warning state.
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.Dirty Or lHasNormal Then
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.Undef.ToString, FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}
        ElseIf lHasWarning Then
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.IMA_Warning.ToString, FnetResources.Resources.Status_Done, String.Empty, String.Empty, String.Empty, String.Empty}
        Else
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.IMA_OK.ToString, FnetResources.Resources.Status_Done, String.Empty, String.Empty, String.Empty, String.Empty}
        End If

        Me.UpdateStatus(lValue)

    End Sub


    ''' <summary>
    ''' Finishes the status solver.
    ''' </summary>
    Private Sub SolverFinishStatus()

        Dim lValue As List(Of String)
        Dim lHasWarning As Boolean
        ' Unlike DoneStatus, only warnings are collected here, so Normal messages do not force
        ' edit mode after a solve.
        For Each lError As ErrorMessage In FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.ErrorMessages

            Select Case lError.ErrorType
                Case en_ErrorType.Warning
                    lHasWarning = True

            End Select

        Next
        ' Edit mode is shown when the scenario is dirty or the solver reports
        ' NumberOfIterationNotAsk; otherwise warnings decide between yellow and green Done.
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.Dirty Or FlarenetApplication.Instance.GetSolver.SimulationStatus = FlarenetFramework.Common.en_EngineStatus.NumberOfIterationNotAsk Then
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.Undef.ToString, FnetResources.Resources.Status_Edit, String.Empty, String.Empty, String.Empty, String.Empty}
        ElseIf lHasWarning Then
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.IMA_Warning.ToString, FnetResources.Resources.Status_Done, String.Empty, String.Empty, String.Empty, String.Empty}
        Else
            lValue = New List(Of String) From {Solver.en_BackgroundProgressBar.IMA_OK.ToString, FnetResources.Resources.Status_Done, String.Empty, String.Empty, String.Empty, String.Empty}
        End If
        Me.UpdateStatus(lValue)

    End Sub


    ''' <summary>
    ''' Updates the after finish solve.
    ''' </summary>
    Private Sub UpdateAfterFinishSolve()

        ' The stopwatch stops first so the elapsed time read next is final. Adding that time to
        ' DateTime.MinValue turns it into a time of day for formatting, so 1 hour 2 minutes 3
        ' seconds prints as "1:02:03".
        Me.m_SolveTimer.Stop()
        Dim lTime As TimeSpan = Me.m_SolveTimer.Elapsed
        Dim lResultTime As DateTime = DateTime.MinValue.Add(lTime)
        Dim lCalculationTimeString As String = String.Format(FnetResources.Resources.CalculationTime, lResultTime.ToString("H:mm:ss"))
        ' The same text goes to the solver's message list as information and to the case's trace
        ' messages.
        FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(FlarenetFramework.Messages.MessageCategory.Information, "Solver", lCalculationTimeString)

        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddTraceMessage(lCalculationTimeString)

        'Update Status
        Me.PFDRefreshTextForUnitOperation()
        ' Status is set after the flowsheet text refresh and before controls are re-enabled and
        ' the end-of-solve event goes out, so subscribers see the final status.
        Me.SolverFinishStatus()

        Me.EnableControlsDuringRunning(True)
        Me.EventAggregator.GetEvent(Of OnSolveMethodEndEvent)().Publish(New EventArgs())

        If dynamicAssistantWizardWindow IsNot Nothing Then
            dynamicAssistantWizardWindow.GenerateScenariosFinalDataGrid()
        End If


    End Sub


    ''' <summary>
    ''' Execute cut.
    ''' </summary>
    Private Sub ExecuteCut()

        ' Does nothing when no document screen is active or the screen lacks the clipboard
        ' interface.
        Dim lScreen As ScreenContentControl = Me.ActiveDocumentScreen

        If lScreen IsNot Nothing Then
            ' If there is a selected screen, we try to execute the cut feature.
            Dim lClipboardCommands As IClipboardCommands = TryCast(lScreen, IClipboardCommands)

            If lClipboardCommands IsNot Nothing Then

                lClipboardCommands.Cut()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Execute paste.
    ''' </summary>
    Private Sub ExecutePaste()

        Dim lScreen As ScreenContentControl = Me.ActiveDocumentScreen

        If lScreen IsNot Nothing Then
            ' If there is a selected screen, we try to execute the paste feature.
            Dim lClipboardCommands As IClipboardCommands = TryCast(lScreen, IClipboardCommands)

            If lClipboardCommands IsNot Nothing Then

                lClipboardCommands.Paste()
            End If
        End If
    End Sub

    Private Sub SetupPrinter()
        ' The dialog starts from the current printer settings, which are written back only on OK;
        ' cancelling keeps the previous settings.
        Dim printDiag As New Forms.PrintDialog
        printDiag.PrinterSettings = FormPrint.Printer.PrinterSettings
        If printDiag.ShowDialog = Forms.DialogResult.OK Then
            FormPrint.Printer.PrinterSettings = printDiag.PrinterSettings
        End If
    End Sub

    ''' <summary>
    ''' Execute copy.
    ''' </summary>
    Private Sub ExecuteCopy()

        Dim lScreen As ScreenContentControl = Me.ActiveDocumentScreen

        If lScreen IsNot Nothing Then


            ' Only the flowsheet screen uses its own clipboard implementation. Every other screen
            ' gets the standard WPF copy command, aimed at the element with keyboard focus in this
            ' window.
            If lScreen.ScreenFactoryKey = FlarenetScreenFactoryKeys.PFDScreenKey Then
                ' If there is a selected screen, we try to execute the copy feature.
                Dim lClipboardCommands As IClipboardCommands = TryCast(lScreen, IClipboardCommands)

                If lClipboardCommands IsNot Nothing Then

                    lClipboardCommands.Copy()
                End If
            Else
                ApplicationCommands.Copy.Execute(FocusManager.GetFocusedElement(Me), Nothing)
            End If
        End If
    End Sub

    ''' <summary> 
    ''' Executes the Version Case compare 
    ''' </summary> 
    Private Sub ExecuteVersionCompare()

        ' Nothing happens when no case is open.
        If FlarenetApplication.Instance.IsCaseExists Then
            If (FlarenetApplication.Instance.CurrentCase.IsDirty) Then
                ' The Windows Forms result is cast to the WPF enum. Yes, No and Cancel have the
                ' same numeric values in both, so the comparisons below hold.
                Dim lResult As MessageBoxResult = CType(Forms.MessageBox.Show(ResourcesMessage.Message_Case_Not_Saved, "Flare System Analyzer V12", Forms.MessageBoxButtons.YesNoCancel, Forms.MessageBoxIcon.Question), MessageBoxResult)
                If lResult = MessageBoxResult.Cancel Then
                    Return

                ElseIf lResult = MessageBoxResult.No Then
                    ' Declining to save is allowed only for a case that is not new. A new case
                    ' shows an error and stops.
                    If FlarenetApplication.Instance.IsNewCase Then
                        Forms.MessageBox.Show(ResourcesMessage.Message_Cannot_Compare_Without_Save, "Flare System Analyzer V12", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Error)
                        Return
                    End If
                ElseIf lResult = MessageBoxResult.Yes Then
                    Me.SaveFile(Nothing, False, False)
                End If
            End If

            Try

                ' The COM class is looked up by its class ID. If that lookup gives Nothing, the
                ' method ends without doing anything.
                Dim lType As Type = Type.GetTypeFromCLSID(New Guid("17AAF0C1-9254-4C1E-9B9C-3629BB482F95"))

                If lType IsNot Nothing Then
                    Dim myObject As Object = Activator.CreateInstance(lType)
                    Dim name As String = FlarenetApplication.Instance.GetCaseName


                    ' Called by late binding with two strings, a fixed tag and the current case
                    ' name, and only when HasComMethod reports the method on the created object.
                    If HasComMethod(myObject, "StartGivenPath") Then
                        lType.InvokeMember("StartGivenPath", BindingFlags.InvokeMethod, Nothing, myObject, New Object() {"AFSA", name})
                    End If

                End If
            Catch ex As Exception
                ' Any failure while creating or invoking the component is replaced by one
                ' exception that carries a resource message and propagates to the caller.
                Throw New Exception(ResourcesMessage.Message_Cannot_Load_AVCA_RemoteLauncher)
            End Try
        End If

    End Sub


#End Region


End Class
