' Ribbon command handlers for the main window: switching between steady-state and dynamic mode,
' opening manager and editor dialogs, bulk updates across scenarios, opening and closing cases,
' and starting or stopping solver runs. Each handler works on the case and solver held by
' FlarenetApplication.Instance and tells other views about changes through EventAggregator. Solve,
' RateSelectedScenarios and DynamicRun share the solverThread and m_SolveTimer fields, and Abort
' acts on whichever thread was started last. Entering dynamic mode goes through
' OpenDynamicAssistantWizard, and leaving it goes through ReturnToSteadyStateMode, which is also
' what a cancelled wizard calls.
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls.Common.Enums
Imports AspenTech.Visualisation.Controls.Pfd
Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports System.Threading
Imports System.Windows.Markup
Imports System.Windows.Forms
Imports System.Globalization
Imports WpfDialogs
Imports System.Windows.Controls
Imports System.IO
Imports AspenTech.Visualisation.Shapes.Wpf
Imports Microsoft.Practices.Composite.Events

Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

#Region "Ribbon Events"
    ''' <summary>
    ''' Handle Dynamics button clicked
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnDynamicsToggleClick()
        ' The button's current check state decides the direction: checked enters dynamic mode
        ' through the wizard, and unchecked asks for confirmation before leaving it.
        If btnToggleDynamic.IsChecked.Value Then
            OpenDynamicAssistantWizard()
        Else
            If MessageBox.Show(FnetResources.Resources.Dynamics_VerifyReturnSteadyState,
                       FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer,
                       MessageBoxButtons.YesNo,
                       MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                ' Declining puts the check back, so the button keeps matching the case, which is
                ' still in dynamic mode because nothing else was changed.
                btnToggleDynamic.IsChecked = True
            Else
                ReturnToSteadyStateMode()
            End If
        End If
    End Sub
    Private Sub OnDynamicAssistantClick()
        ' The toggle is checked first so the button agrees with the dynamic status that
        ' OpenDynamicAssistantWizard sets on the case.
        btnToggleDynamic.IsChecked = True
        OpenDynamicAssistantWizard()
    End Sub

    ''' <summary>
    ''' Cancelling the wizard undoes the mode switch made when it opened, then unchecks the toggle
    ''' to match.
    ''' </summary>
    Private Sub OnDynamicAssistantWizardCancel(sender As Object)
        ReturnToSteadyStateMode()
        btnToggleDynamic.IsChecked = False
    End Sub

    ''' <summary>
    ''' Steps back out of dynamic mode: it clears the case's dynamic flag, re-enables the
    ''' calculation mode combo, closes pipe detail screens, switches the property system back to
    ''' component source, and resets the integrator clock.
    ''' </summary>
    Private Sub ReturnToSteadyStateMode()
        UpdateDynamicStatus(False)
        ComboBoxToolCalculationMode.IsEnabled = True
        'Bug ID: 346555 - PFD Does Not Update On Options Tab After Changing To And From Dynamic  [Gen,R37.1 ZI 3,Win7 64bit]
        'Temporary solution: Close Pipe detail and strip chart
        CloseScreens(Function(s) TypeOf s Is PipeDetailResultScreen)

        ' Return to steady-state mode
        FlarenetApplication.Instance.GetSolver.SwitchPropertySystem(en_PropertySource.PS_COMPONENT)
        ' Marking scenarios dirty means Solve's count of enabled, dirty scenarios is nonzero, so
        ' the next steady-state Solve runs without the "calculate again" prompt.
        FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)

        ' The integrator clock restarts at zero, so a later dynamic run starts from the beginning.
        FlarenetApplication.Instance.GetSolver.Dynamic.Integrator.CurrentTime.Value = 0.0

        ' Only when data loggers exist are the strip chart and historical screens closed, and this
        ' happens before the logged data they display is cleared.
        If FlarenetApplication.Instance.GetSolver.Dynamic.ListDataLoggerObjects.Count > 0 Then
            CloseScreens(Function(s) TypeOf s Is StripChartScreen)
            CloseScreens(Function(s) TypeOf s Is HistoricalScreen)
            DeleteDataLoggerData()
        End If
        ' Swaps the status labels back to the mode display if the time display was showing.
        If lblMode.Visibility = Windows.Visibility.Collapsed Then
            lblMode.Visibility = Windows.Visibility.Visible
            lblTime.Visibility = Windows.Visibility.Collapsed
        End If
        EventAggregator.GetEvent(Of DisablePipeNodesEvent).Publish(New DisablePipeNodesEventArgs())

    End Sub

    ''' <summary>
    ''' Open Dynamic Assistant Wizard help user setup dynamics scenario to solve
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenDynamicAssistantWizard()
        ' The dynamic flag is set before the wizard opens, and the wizard's UpdateScenarioEvent is
        ' routed to RateSelectedScenarios, so the scenarios it hands back are rated on the solver
        ' thread.
        UpdateDynamicStatus(True)
        dynamicAssistantWizardWindow = New WpfDialogs.DynamicAssistantWizard(Me)
        AddHandler dynamicAssistantWizardWindow.UpdateScenarioEvent, New DynamicAssistantWizard.UpdateScenarioEventEventHandler(AddressOf RateSelectedScenarios)
        ShowNewDialog(dynamicAssistantWizardWindow)
    End Sub
    ''' <summary>
    ''' Writes the flag on the current case before publishing UpdateDynamicStatusEvent with empty
    ''' arguments, so subscribers must read the new state from the case itself.
    ''' </summary>
    Private Sub UpdateDynamicStatus(dynamicstatus As Boolean)
        FlarenetApplication.Instance.CurrentCase.IsDynamicMode = dynamicstatus
        EventAggregator.GetEvent(Of UpdateDynamicStatusEvent).Publish(New FlarenetInfrastructure.UpdateDynamicStatusEventArgs())
    End Sub
    ''' <summary>
    ''' Delete all stored data to save memory
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteDataLoggerData()
        ' Empties each logger's time array and variable histories in place, keeping the logger
        ' objects and their variable lists so logging can resume on a later run.
        For Each datalog As DataLoggerObject In FlarenetApplication.Instance.GetSolver.Dynamic.ListDataLoggerObjects
            'Delete time
            datalog.TimeArray.Clear()

            'delete history
            For Each history As VariableHistory In datalog.VariableHistoryList
                history.History.Clear()
            Next
        Next
    End Sub
#End Region

#Region "Ribbon Command Actions"


    ''' <summary>
    ''' Like the other manager handlers, this creates a new dialog, wires one of its events back to
    ''' a handler on this window, and shows it through ShowNewDialog.
    ''' </summary>
    Private Sub ScenarioManager()
        Dim manager As WpfDialogs.ScenarioManager = New WpfDialogs.ScenarioManager()
        AddHandler manager.NodeUpdatedFromManager, AddressOf NodeUpdatedFromGridOrManager
        ShowNewDialog(manager)

    End Sub

    Private Sub PipeManager()
        Dim manager = New WpfDialogs.PipeManager()
        AddHandler manager.UnitOperationEditorOpening, AddressOf ShowUnitOperationEditor
        ShowNewDialog(manager)

    End Sub
    Private Sub NodeManager()
        Dim manager = New WpfDialogs.NodeManager()
        AddHandler manager.UnitOperationEditorOpening, AddressOf ShowUnitOperationEditor
        ShowNewDialog(manager)

    End Sub

    Private Sub ComponentManager()
        Dim manager As New WpfDialogs.ComponentManager()
        AddHandler manager.NodeUpdatedFromManager, AddressOf RefreshComponentWindow
        ShowNewDialog(manager)

    End Sub
    Private Sub Options()

        Dim _dialog As New CalculationOptionsEditor(FlarenetApplication.Instance.GetSolver)
        AddHandler _dialog.UpdateCalculationModeEvent, AddressOf HandleCalculationModeValueChangedEvent
        ShowNewDialog(_dialog)

    End Sub

    Private Sub PipeClass()
        Dim _dialog As New WpfDialogs.PipeClassWindow()

        ' The view model is built over the case's pipe sizes, and its CloseWindowRequest is bound
        ' to the dialog's Close, so the view model can close its own window.
        Dim context As PipeClassWindowViewModel = New PipeClassWindowViewModel(FlarenetApplication.Instance.CurrentCase.PipeSizes)
        _dialog.DataContext = context
        AddHandler context.CloseWindowRequest, New PipeClassWindowViewModel.CloseWindowRequestEventHandler(AddressOf _dialog.Close)
        ShowNewDialog(_dialog)

    End Sub

    ''' <summary>
    ''' Dirty tracking is suspended around the bulk update, so recalculating rated flow on load does
    ''' not leave scenarios marked dirty; DoneStatus follows.
    ''' </summary>
    Private Sub UpdateRatedFlowOnLoad()
        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()
        FlarenetApplication.Instance.CurrentCase.UpdateRatedFlowForAllSourcesAllScenarios(False, False)
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
        DoneStatus()
    End Sub
    Private Sub UpdateRatedFlow()
        ' Yes passes True as the second argument and No passes False; Cancel skips the update, but
        ' dirty tracking is still switched off and back on.
        Dim r As Windows.MessageBoxResult = Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_UpdateRatedFlow, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Windows.MessageBoxButton.YesNoCancel, Windows.MessageBoxImage.Question)
        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()
        If r = Windows.MessageBoxResult.Yes Then
            FlarenetApplication.Instance.CurrentCase.UpdateRatedFlowForAllSourcesAllScenarios(False, True)
        ElseIf r = Windows.MessageBoxResult.No Then
            FlarenetApplication.Instance.CurrentCase.UpdateRatedFlowForAllSourcesAllScenarios(False, False)
        End If
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
    End Sub
    Private Sub AddSingleSS()
        If Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_AddSingleSS, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Windows.MessageBoxButton.OKCancel, Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.OK Then
            FlarenetApplication.Instance.CreateAllPossibleSingleSourceScenarios(False)
        End If
    End Sub
    Private Sub RefreshSourceOutletTemperature()
        If Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_RefreshST, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Windows.MessageBoxButton.OKCancel, Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.OK Then
            FlarenetApplication.Instance.CurrentCase.UpdateSrcOutTempForAllSourcesAllScenarios()
        End If
    End Sub
    Private Sub IgnoreZFS()
        ' AndAlso short-circuits: the scenario is changed only after OK, and the PFD text refresh
        ' and scenario-changed event follow only when IgnoreZeroFlowSources returns True.
        If Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_IgnoreZFS, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Windows.MessageBoxButton.OKCancel, Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.OK AndAlso FlarenetApplication.Instance.GetCurrentScenario.IgnoreZeroFlowSources() Then
            PFDRefreshTextForUnitOperation()
            FlarenetApplication.Instance.GetCurrentScenario.RaiseScenarioChangedEvent()
        End If
    End Sub
    Private Sub RestoreZFS()
        ' Same pattern as IgnoreZFS: the refresh and event happen only after OK and a True result
        ' from RestoreZeroFlowSources.
        If Windows.MessageBox.Show(FnetResources.ResourcesMessage.Message_RestoreZFS, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Windows.MessageBoxButton.OKCancel, Windows.MessageBoxImage.Question) = Windows.MessageBoxResult.OK AndAlso FlarenetApplication.Instance.GetCurrentScenario.RestoreZeroFlowSources() Then
            PFDRefreshTextForUnitOperation()
            FlarenetApplication.Instance.GetCurrentScenario.RaiseScenarioChangedEvent()
        End If
    End Sub
    Private Sub UpdateHypoProperties()
        ' Only hypothetical components have their critical properties re-estimated; the scenario
        ' manager is then marked dirty so results are recalculated.
        For Each comp In FlarenetApplication.Instance.GetComponents
            If comp.Hypothetical Then
                comp.EstimateCritical()
            End If
        Next
        FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
    End Sub
    Private Sub API2000Method()
        ' Every relief valve in every scenario gets the API 520 air rating code before all valves
        ' are rated; for example, 3 scenarios with 4 valves set 12 source entries.
        For Each scen In FlarenetApplication.Instance.GetScenarios()
            For Each psv In FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of ReliefValve)()
                scen.GetSourceData(psv.UID).RatingCode = en_PSVRatingCode.PSV_RATING_API520_AIR
            Next
        Next
        Sizing.RateAllReliefValvesForAllScenarios(True, Nothing)
    End Sub


    Private Sub OpenCase(Optional initPath As String = "")

        ' Any value from ConfirmAbandonCurrentCase lets the open go ahead; only a result with no
        ' value stops it.
        If ConfirmAbandonCurrentCase.HasValue Then

            Dim ofd = New OpenFileDialog
            ofd.Title = FnetResources.Resources.Title_Open_File
            ' The starting folder is used only when a path is given and the folder exists;
            ' otherwise the dialog's own default applies.
            If Not String.IsNullOrEmpty(initPath) And Directory.Exists(initPath) Then
                ofd.InitialDirectory = initPath
            End If
            ' The first filter entry combines all the extensions and is the default selection.
            ofd.Filter = String.Format(CultureInfo.InvariantCulture, "{0} (*.fnw,*.fnwx,*.fnwxz,*.fnwxml)|*.fnw;*.fnwx;*.fnwxz;*.fnwxml|{1} (*.fnw)|*.fnw|{2} (*.fnwx)|*.fnwx|{3} (*.fnwxml)|*.fnwxml",
                FnetResources.Resources.Flarent_All_Files, FnetResources.Resources.Flarent_Binary_Files, FnetResources.Resources.Flarent_Binary_Files, FnetResources.Resources.Flarent_XML_Files)
            ' RestoreDirectory makes the dialog put the process's current directory back after it
            ' closes.
            ofd.RestoreDirectory = True
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                OpenFile(ofd.FileName)
            End If

        End If

    End Sub

    Private Sub CloseCase()

        ' Menus are reset and events unregistered before the application closes the file, and the
        ' title is cleared last.
        If ConfirmAbandonCurrentCase.HasValue Then
            EnableAllMenus(False)
            EnableSomeSpecialMenus()
            RemoveInvalidInfo(False)
            UnregisterEvents()
            FlarenetApplication.Instance.UpdateLabelConfigFile()
            FlarenetApplication.Instance.CloseFile()
            UpdateTitle(Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Solve whole case
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Solve(Optional forceSolve As Boolean = False)
        FlarenetApplication.Instance.GetScenarios()
        ' Unless forced, the run first counts scenarios that are enabled and dirty; when none are,
        ' the user must confirm, and No leaves before any control is disabled.
        If Not forceSolve Then
            Dim count = FlarenetApplication.Instance.GetScenarios().Where(Function(scen) scen.DoMe() And scen.Dirty).Count()
            If count = 0 Then
                If MessageBox.Show(FnetResources.ResourcesMessage.Message_CalculationAgain_Confirmation_Part1 & vbCrLf & FnetResources.ResourcesMessage.Message_CalculationAgain_Confirmation_Part2,
                               FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer,
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End If
        End If

        'Bug fix TFS 453112: [FLARENET_18.2]. Flare Net did not calculate the model (sent message 'sensible to start')
        EnableControlsDuringRunning(False)
        ' Errors and messages from the previous run are cleared so the message list shows only
        ' this run.
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()
        FlarenetApplication.Instance.CurrentCase.Messages.ClearMessages()

        FlarenetApplication.Instance.GetSolver.MustFlagWarningsBeforeSolving()

        Dim pvSolver As Solver = FlarenetApplication.Instance.GetSolver
        ' The solver gets the UI thread's SynchronizationContext, captured here on the UI thread,
        ' before the worker thread starts.
        pvSolver.SynchronizationContext = SynchronizationContext.Current

        ' Reset then Start times the run from zero; DynamicRun does the same with Restart.
        m_SolveTimer.Reset()
        m_SolveTimer.Start()

        Dim message = String.Format(FnetResources.Resources.CalculationStarted, Date.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern))
        FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(FlarenetFramework.Messages.MessageCategory.Status, "Solver", message)
        ' When the start check fails, whatever message holds after the call is shown, and
        ' UpdateAfterFinishSolve restores the controls disabled above.
        If pvSolver.SensibleToStart(message, Nothing) Then
            ' Design and debottleneck modes mark the scenario manager dirty before starting;
            ' rating leaves the dirty flags as they are.
            Select Case pvSolver.CalculationMode
                Case Common.en_CalculationMode.RATING
                    solverThread = New Thread(AddressOf FlarenetApplication.Instance.CurrentCase.CurrentSolver.RunRating)
                Case Common.en_CalculationMode.Design
                    FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                    solverThread = New Thread(AddressOf FlarenetApplication.Instance.CurrentCase.CurrentSolver.RunDesign)
                Case Common.en_CalculationMode.DEBOTTLENECK
                    FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                    solverThread = New Thread(AddressOf FlarenetApplication.Instance.CurrentCase.CurrentSolver.RunDeBottleneck)
            End Select
            solverThread.Priority = ThreadPriority.Highest
            solverThread.Start()
        Else
            MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateAfterFinishSolve()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same start sequence as Solve but without the recalculate prompt and clearing
    ''' only the error manager; the scenario list goes both to SensibleToStart and, through
    ''' Thread.Start, to RunRate as its argument.
    ''' </summary>
    Public Sub RateSelectedScenarios(scenarios As System.Collections.Generic.List(Of Scenario))
        EnableControlsDuringRunning(False)
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()

        Dim pvSolver As Solver = FlarenetApplication.Instance.GetSolver
        pvSolver.SynchronizationContext = SynchronizationContext.Current

        m_SolveTimer.Reset()
        m_SolveTimer.Start()

        Dim message = String.Format(FnetResources.Resources.CalculationStarted, Date.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern))
        FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(FlarenetFramework.Messages.MessageCategory.Status, "Solver", message)

        If pvSolver.SensibleToStart(message, scenarios) Then
            solverThread = New Thread(AddressOf FlarenetApplication.Instance.CurrentCase.CurrentSolver.RunRate)
            solverThread.Priority = ThreadPriority.Highest
            solverThread.Start(scenarios)
        Else
            MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateAfterFinishSolve()
        End If

    End Sub

    ''' <summary>
    ''' The solver is asked to abort first, and then the worker thread from the most recent run is
    ''' aborted.
    ''' </summary>
    Public Sub Abort()

        FlarenetApplication.Instance.GetSolver.Abort()
        solverThread.Abort()

    End Sub


    ''' <summary>
    ''' Solve in Dynamic
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DynamicRun()
        ' With no sources in the case the run stops here, before any ribbon control is changed.
        If FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of SourceBase).Count <= 0 Then
            MessageBox.Show(FnetResources.ResourcesMessage.Message_CalculationDisable_Part1 & vbCrLf & FnetResources.ResourcesMessage.Message_CalculationDisable_Part2,
                        FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The Stop button and Run menu are looked up by name in the PFD; DynamicStop enables the
        ' Run menu again.
        DirectCast(PFD.FindName("btnStop"), Infragistics.Windows.Ribbon.ButtonTool).IsEnabled = True
        DirectCast(PFD.FindName("menuRun"), Infragistics.Windows.Ribbon.MenuTool).IsEnabled = False

        DisablePFDButton()
        EnableDynamicRibbonGroup(False)
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()

        Dim pvSolver As Solver = FlarenetApplication.Instance.GetSolver
        pvSolver.SynchronizationContext = SynchronizationContext.Current
        m_SolveTimer.Restart()

        Dim message = String.Format(FnetResources.Resources.CalculationStarted, Date.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern))
        FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(FlarenetFramework.Messages.MessageCategory.Status, "Solver", message)

        If pvSolver.SensibleToStart(message, Nothing) Then
            solverThread = New Thread(AddressOf FlarenetApplication.Instance.CurrentCase.CurrentSolver.RunDynamics)
            solverThread.Priority = ThreadPriority.Highest
            solverThread.Start()
        Else
            MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateAfterFinishSolve()
        End If
    End Sub
    ''' <summary>
    ''' Stop dynamic mode
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DynamicStop()
        ' The Run menu and dynamic ribbon group are enabled again before the solver is told to
        ' stop, and subscribers then receive OnDynamicStopClicked.
        Dim pvSolver As Solver = FlarenetApplication.Instance.GetSolver

        DirectCast(PFD.FindName("menuRun"), Infragistics.Windows.Ribbon.MenuTool).IsEnabled = True

        EnableDynamicRibbonGroup(True)
        pvSolver.StopDynamics()
        EventAggregator.GetEvent(Of OnDynamicStopClicked).Publish(New EventArgs())
    End Sub


    Private Sub Preference()
        Dim pref As Preference = FlarenetApplication.Instance.GetPreferences()
        Dim caseLoaded As Boolean = FlarenetApplication.Instance.IsCaseExists
        ' The editor is given the preferences and whether a case is loaded; the lines below run
        ' once ShowNewDialog returns.
        Dim prefwindow = New WpfDialogs.PreferenceEditor(pref, caseLoaded, Me)
        ShowNewDialog(prefwindow)
        ' With no case open the edits are the application's, which new cases start from.
        If Not caseLoaded Then FlarenetApplication.Instance.UpdateFormatFile()

        If caseLoaded Then
            ' With a case loaded, the ribbon units combo is updated from the case's units and
            ' PreferencesEditedEvent is published.
            ComboBoxToolUnits.Value = FlarenetApplication.Instance.CurrentCase.Preferences.Units

            EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(New PreferencesEditedEventArgs())
            ' Enable following code to notify ComboBoxUnit in PFDScreen when user click the OK.
            Dim pfdscreen As ScreenContentControl = FindScreen(Function(s) TypeOf s Is PFDScreen)

            If pfdscreen IsNot Nothing Then
                Dim unitComboBox = DirectCast(pfdscreen.FindName("ComboBoxUnits"), Infragistics.Windows.Ribbon.ComboEditorTool)
                If unitComboBox IsNot Nothing Then
                    ' Object.Equals also copes with a null selection, and the combo is set only
                    ' when it differs, so no selection change is raised when it already matches.
                    If Not Object.Equals(unitComboBox.SelectedItem, FlarenetApplication.Instance.CurrentCase.Preferences.Units) Then
                        unitComboBox.SelectedItem = FlarenetApplication.Instance.CurrentCase.Preferences.Units
                    End If
                End If
            End If
        End If

    End Sub

#End Region

End Class
