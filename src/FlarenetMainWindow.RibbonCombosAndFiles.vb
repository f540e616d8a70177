' Ties the ribbon's calculation-mode, units and scenario combos and the pane toggle buttons to the
' solver and the current case, and handles saving and opening case files. When a combo value
' changes, the new value goes into the application model, and the change is then echoed onto
' matching combos on the PFD and profile screens and published through the EventAggregator, so
' other screens refresh themselves. Saving picks a target path, by dialog or from the open case,
' before writing and updating the title and recent-file list. Opening first tears down the current
' case and events, then loads either synchronously or on a BackgroundWorker, and re-registers
' events only after the new case is set up.
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.CommonShell.Wpf
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetInfrastructure
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Documents
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Ribbon
Imports Infragistics.Windows.Tiles
Imports Lassalle.Flow
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows

Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

#Region "Handle of Value Changed"

    ''' <summary>
    ''' Writes the mode to the solver first, so that the sync routine reads the new mode back from
    ''' the solver rather than from any control.
    ''' </summary>
    Private Sub SetCalculationMode(calculationMode As en_CalculationMode)
        FlarenetApplication.Instance.GetSolver().CalculationMode = calculationMode
        HandleCalculationModeValueChangedEvent()
    End Sub

    ''' <summary>
    ''' Makes the three mode buttons act as a radio group, with exactly one checked. A mode other
    ''' than these three leaves the buttons as they were.
    ''' </summary>
    Private Sub CalculationModeCheckState(calculationMode As en_CalculationMode)
        If calculationMode = en_CalculationMode.Rating Then
            btnRating.IsChecked = True
            btnDesign.IsChecked = False
            btnDebottleneck.IsChecked = False
        ElseIf calculationMode = en_CalculationMode.Design Then
            btnRating.IsChecked = False
            btnDesign.IsChecked = True
            btnDebottleneck.IsChecked = False
        ElseIf calculationMode = en_CalculationMode.Debottleneck Then
            btnRating.IsChecked = False
            btnDesign.IsChecked = False
            btnDebottleneck.IsChecked = True
        End If
    End Sub

#Region "ComboBoxToolCalculationMode_ValueChanged"

    <SuppressMessage("Microsoft.Performance", "CA1811: AvoidUncalledPrivateCode")>
    Private Sub CaculationModeValueChanged(sender As Object, e As EventArgs)
        ' The combo value is used directly as the solver's mode. The sync call that follows then
        ' pushes it out to the buttons and the PFD combo.
        FlarenetApplication.Instance.GetSolver().CalculationMode = ComboBoxToolCalculationMode.Value
        HandleCalculationModeValueChangedEvent()
    End Sub

#End Region

#Region "ComboBoxToolUnits_ValueChanged"

    <SuppressMessage("Microsoft.Performance", "CA1811: AvoidUncalledPrivateCode")>
    Private Sub UnitsValueChanged(sender As Object, e As EventArgs)
        ' Units are stored on the current case's preferences. Publishing PreferencesEditedEvent
        ' lets open screens redraw in the new units.
        FlarenetApplication.Instance.CurrentCase.Preferences.Units = ComboBoxToolUnits.Value
        EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(New PreferencesEditedEventArgs)
    End Sub
#End Region

#Region "HandleCalculationModeValueChangedEvent"

    ''' <summary>
    ''' Treats the solver's mode as the source of truth and copies it onto every mode control. Each
    ''' write happens only when the value differs, so if a combo's change event is wired to
    ''' CaculationModeValueChanged, echoing the value back does not start another round.
    ''' </summary>
    Public Sub HandleCalculationModeValueChangedEvent()
        If Not Equals(ComboBoxToolCalculationMode.Value, FlarenetApplication.Instance.GetSolver().CalculationMode) Then
            ComboBoxToolCalculationMode.Value = FlarenetApplication.Instance.GetSolver().CalculationMode
        End If

        ' The buttons are reset every time, even when the combo already matched, so they cannot
        ' drift from the solver.
        CalculationModeCheckState(FlarenetApplication.Instance.GetSolver().CalculationMode)

        ' The PFD screen holds its own combo with the same name. It is looked up by name and
        ' skipped when that screen or control is absent.
        Dim pfdScreen = FindScreen(Function(s) TypeOf s Is PFDScreen)
        If pfdScreen IsNot Nothing Then
            Dim tool = DirectCast(pfdScreen.FindName("ComboBoxToolCalculationMode"), ComboEditorTool)
            If tool IsNot Nothing Then
                If Not Equals(tool.Value, FlarenetApplication.Instance.GetSolver().CalculationMode) Then
                    tool.Value = FlarenetApplication.Instance.GetSolver().CalculationMode
                End If
            End If
        End If
        ' The Bravilio engine also disables pipe nodes in the tree.
        If FlarenetApplication.Instance.GetSolver().SolverEngine = en_SolverOption.Bravilio Then
            ' Subscribers are told to disable pipe nodes. Any open pipe detail result screens are
            ' closed so they do not keep showing results from another engine.
            Dim disablePipeNodesEventArgs As New DisablePipeNodesEventArgs()
            EventAggregator.GetEvent(Of DisablePipeNodesEvent).Publish(disablePipeNodesEventArgs)

            CloseScreens(Function(p) TypeOf p Is PipeDetailResultScreen) '' Should close the pipe detailed result screen when solver engine changes.
        End If

        ' Unit-operation labels on the PFD may depend on the mode, so they are refreshed after
        ' every mode change.
        Call PFDRefreshTextForUnitOperation()
    End Sub

#End Region

#Region "Refresh Scenarios Combobox"

    ''' <summary>
    ''' Rebuilds the scenario list from the application and selects the current scenario. With no
    ''' current scenario, the first scenario returned is selected.
    ''' </summary>
    Private Sub RefreshScenariosTool()
        ComboBoxToolScenarios.ItemsSource = FlarenetApplication.Instance.GetScenarios()

        If FlarenetApplication.Instance.CurrentCase.CurrentScenario Is Nothing Then
            ComboBoxToolScenarios.SelectedItem = FlarenetApplication.Instance.GetScenarios()(0)
        Else
            ' Selection is reassigned only when it differs, which keeps the combo's change handler
            ' from running again for the same scenario.
            If Not Equals(ComboBoxToolScenarios.SelectedItem, FlarenetApplication.Instance.CurrentCase.CurrentScenario) Then
                ComboBoxToolScenarios.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            End If
        End If

        ' Above setting ItemsSource and SelectedItem updated the value in Scenario tool of PFD Screen
        ' This routine updates the scenario tools on the other screens
        Dim pfdScreen = FindScreen(Function(s) TypeOf s Is PFDScreen)
        ' The PFD and profile screens each carry their own scenario combo. Both get a fresh list
        ' and the current selection, so all three combos show the same scenario.
        If pfdScreen IsNot Nothing Then
            Dim tool = DirectCast(pfdScreen.FindName("ComboBoxToolScenarios"), ComboEditorTool)
            tool.ItemsSource = FlarenetApplication.Instance.GetScenarios()

            If tool IsNot Nothing Then
                If Not Equals(tool.SelectedItem, FlarenetApplication.Instance.CurrentCase.CurrentScenario) Then
                    tool.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
                End If
            End If
        End If


        Dim ProfileScreen = FindScreen(Function(s) TypeOf s Is ProfileScreen)

        If ProfileScreen IsNot Nothing Then
            Dim tool = DirectCast(ProfileScreen.FindName("ComboBoxToolScenarios"), ComboEditorTool)
            tool.ItemsSource = FlarenetApplication.Instance.GetScenarios()
            If tool IsNot Nothing Then
                If Not Equals(tool.SelectedItem, FlarenetApplication.Instance.CurrentCase.CurrentScenario) Then
                    tool.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
                End If
            End If
        End If

    End Sub

#End Region

#Region "Refresh Calculation Mode Tools"

    ''' <summary>
    ''' Sets each pane toggle button to checked when its pane is currently open and unchecked
    ''' otherwise. An open pane also gets the PaneClosing handler hooked to its Closing event, so
    ''' the button can be cleared later.
    ''' </summary>
    Private Sub RefreshToggleButtons()

        'PFDScreen handles this controls but Mainwindow handles close event to un-check it.
        'Moved back to MainWindow from PFD PalettePane as Pane is now opened as part of MainWindow Screen
        Dim screen = FindScreen(Function(s) TypeOf s Is PFDPalettePanel)
        ' The toggles mirror which panes are open. PaneClosing unchecks them when a pane closes.
        If screen IsNot Nothing Then
            AddHandler screen.Closing, AddressOf PaneClosing
            btnModelPalette.IsChecked = True
        Else
            btnModelPalette.IsChecked = False
        End If

        screen = FindScreen(Function(s) TypeOf s Is ErrorListPanel)
        If screen IsNot Nothing Then
            AddHandler screen.Closing, AddressOf PaneClosing
            errorListToolItem.IsChecked = True
        Else
            errorListToolItem.IsChecked = False
        End If

        screen = FindScreen(Function(s) TypeOf s Is TracePanel)
        If screen IsNot Nothing Then
            AddHandler screen.Closing, AddressOf PaneClosing
            traceListToolItem.IsChecked = True
        Else
            traceListToolItem.IsChecked = False
        End If

    End Sub

#End Region

#Region "ComboBoxToolScenarios_ValueChanged"

    <SuppressMessage("Microsoft.Performance", "CA1811: AvoidUncalledPrivateCode")>
    Private Sub ScenariosToolValueChanged(sender As Object, e As EventArgs)
        ' A Nothing selection is ignored, so the current scenario is never cleared from here.
        If ComboBoxToolScenarios.SelectedItem IsNot Nothing Then
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = DirectCast(ComboBoxToolScenarios.SelectedItem, Scenario)
            ' With dynamic mode toggled on, the scenario is made to collect detailed results.
            ' Without detailed results, pipe detail screens have nothing to show and are closed.
            If btnToggleDynamic.IsChecked.Value Then
                FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults = True
            End If
            If FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults = False Then
                CloseScreens(Function(p) TypeOf p Is PipeDetailResultScreen)
            End If

            ' The status bar is reset to done only when no solve is running, so a running solve's
            ' progress display is left alone.
            If FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning = False Then
                DoneStatus()
            End If

            ' Reruns RefreshScenariosTool so the PFD and profile combos follow the ribbon
            ' selection, then notifies subscribers.
            HandleCurrentScenarioChangedEvent()
        End If
    End Sub

#End Region

#Region "HandleCurrentScenarioChangedEvent"

    ''' <summary>
    ''' The refresh comes before the publish, so subscribers see the combos already pointing at the
    ''' new scenario.
    ''' </summary>
    Public Sub HandleCurrentScenarioChangedEvent()
        RefreshScenariosTool()
        EventAggregator.GetEvent(Of CurrentScenarioChangedEvent).Publish(New CurrentScenarioChangedEventArgs)
    End Sub

#End Region

#Region "HandlePreferenceDatabaseUpdated"

    ''' <summary>
    ''' Preference database changes reuse the preferences-edited event, so subscribers refresh
    ''' exactly as they do after a units change.
    ''' </summary>
    Public Sub HandlePreferenceDatabaseUpdated()
        EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(New PreferencesEditedEventArgs)
    End Sub

#End Region

    Private Sub PFDRefreshTextForUnitOperation()
        Dim eventArgs = New PFDRefreshUnitOperationTextEventArgs()
        EventAggregator.GetEvent(Of PFDRefreshUnitOperationTextEvent).Publish(eventArgs)
    End Sub

    Private Sub DisablePFDButton()
        EventAggregator.GetEvent(Of DisablePFDButtonEvent).Publish(New EventArgs)
    End Sub

#Region "Handle show/hide phase properties"

    ''' <summary>
    ''' Broadcasts whether phase properties are shown. When they are turned off, any open
    ''' composition and physical-property screens are closed, because they display that data.
    ''' </summary>
    Private Sub SavePhasePropertiesChanged(status As Boolean)
        Dim eventArgs = New SavePhasePropertiesChangedEventArgs(status)
        EventAggregator.GetEvent(Of SavePhasePropertiesChangedEvent).Publish(eventArgs)
        If status = False Then
            CloseScreens(Function(p) p.ScreenFactoryKey = CompositionsScreen.FactoryKey _
                  OrElse p.ScreenFactoryKey = PhysicalPropertiesScreen.FactoryKey)
        End If
    End Sub

#End Region

#Region "Handle refresh unit changed"

    Private Sub UnitChanged()
        Dim eventArgs = New PreferencesEditedEventArgs()
        EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(eventArgs)
    End Sub

#End Region

#Region "Handle current scenario changed"

    ''' <summary>
    ''' Unlike HandleCurrentScenarioChangedEvent, this publishes the change without refreshing any
    ''' scenario combo. It closes pipe detail screens when the current scenario does not collect
    ''' detailed results.
    ''' </summary>
    Private Sub ScenariosChanged()
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults = False Then
            CloseScreens(Function(p) TypeOf p Is PipeDetailResultScreen)
        End If
        Dim eventArgs = New CurrentScenarioChangedEventArgs()
        EventAggregator.GetEvent(Of CurrentScenarioChangedEvent).Publish(eventArgs)
    End Sub

#End Region

    ''' <summary>
    ''' A results-format change is reported as a preferences edit, so the same subscribers refresh.
    ''' </summary>
    Private Sub ResultsFormatChanged()
        Dim preferencesEditedEventArgs As New PreferencesEditedEventArgs
        EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(preferencesEditedEventArgs)
    End Sub

#End Region

#Region "Save file"

    ''' <summary>
    ''' With no path, the title is the fixed product text alone. With a path, the bare file name
    ''' goes in front, for example "C:\cases\a.fnwx" gives "a.fnwx - " followed by that text.
    ''' GetFullPath runs first, so a relative path is resolved before the name is taken.
    ''' </summary>
    Private Sub UpdateTitle(Optional filePath As String = Nothing)
        Dim windowTitle As String

        windowTitle = "NorneRex V12 - bravilioONE"
        If Not String.IsNullOrEmpty(filePath) Then
            windowTitle = System.IO.Path.GetFileName(System.IO.Path.GetFullPath(filePath)) + " - " + windowTitle
        End If
        Me.Title = windowTitle

    End Sub


    ''' <summary>
    ''' Returns the chosen path, or Nothing if the dialog is cancelled. Callers treat Nothing as "do
    ''' not save".
    ''' </summary>
    Private Function GetSaveAsPath(Optional defaultFilePath As String = Nothing, Optional preferCompressed As Boolean = False) As String
        Dim path As String

        Dim dlg = New System.Windows.Forms.SaveFileDialog() With {.Title = FnetResources.Resources.Flarent_All_Files
                                                                  }
        ' Filter indexes are 1-based: 1 is *.fnwx, 2 is *.fnwxml and 3 is *.fnwxz.
        dlg.Filter = String.Format(CultureInfo.InvariantCulture, "{0} (*.fnwx)|*.fnwx|{1} (*.fnwxml)|*.fnwxml|{0} (*.fnwxz)|*.fnwxz", FnetResources.Resources.Flarent_Binary_Files, FnetResources.Resources.Flarent_XML_Files)

        dlg.RestoreDirectory = True

        If Not String.IsNullOrEmpty(defaultFilePath) Then
            'Below code is added to reset file extension to original extension.fnwxml or fnwx when save as option is chosen
            Dim format = CaseFileUtility.GetFileFormat(defaultFilePath)
            ' Chooses the starting filter from the format of the existing file. Compressed and
            ' Binary both land on index 1, XMLZ on index 2 and BinaryZ on index 3. Any other
            ' format keeps the dialog's default index.
            Select Case format
                Case FileFormatOption.Compressed
                    dlg.FilterIndex = 1
                Case FileFormatOption.Binary
                    dlg.FilterIndex = 1
                Case FileFormatOption.XMLZ
                    dlg.FilterIndex = 2
                Case FileFormatOption.BinaryZ
                    dlg.FilterIndex = 3
            End Select

            ' Starts the dialog in the existing file's folder with its name filled in, so Save As
            ' defaults to overwriting in place.
            dlg.InitialDirectory = System.IO.Path.GetDirectoryName(defaultFilePath)
            dlg.FileName = System.IO.Path.GetFileName(defaultFilePath)
        Else
            ' With no existing file, the compressed filter (3) is preselected when requested, and
            ' *.fnwx (1) otherwise.
            dlg.FilterIndex = If(preferCompressed, 3, 1)
        End If

        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            path = dlg.FileName
        Else
            path = Nothing
        End If

        Return path
    End Function

    ''' <summary>
    ''' Save case file
    ''' </summary>
    ''' <param name="preferCompressed">When the new file is created, this parameter is used to set the default format</param>
    Private Function SaveFile(Optional filePath As String = Nothing, Optional forceSaveAs As Boolean = False, Optional preferCompressed As Boolean = False) As Boolean
        ' The path is chosen by priority. A forced Save As always asks. A new case always asks,
        ' preferring compressed when either the caller or the FileCompression preference requests
        ' it. Otherwise the given path is used, falling back to the open case's own name.
        If forceSaveAs Then
            filePath = GetSaveAsPath(Nothing, preferCompressed)
        ElseIf FlarenetApplication.Instance.IsNewCase Then
            '' use preference option to decide if use xml/binary format  if is new file
            filePath = GetSaveAsPath(Nothing, preferCompressed Or (FlarenetApplication.Instance.GetPreferences.FileCompression = en_FileCompression.True))
        Else
            If String.IsNullOrEmpty(filePath) Then
                filePath = FlarenetApplication.Instance.GetCaseName()
            End If

            ' Handle the case of old version old Case file 
            If Not String.IsNullOrEmpty(filePath) AndAlso CaseFileUtility.IsOldCase(filePath) Then
                If System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_OldFileFormatNotSupported, "NorneRex", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.OK Then
                    '' use preference to decide if use xml/binary format.
                    filePath = GetSaveAsPath(System.IO.Path.ChangeExtension(FlarenetApplication.Instance.GetCaseName(), If(FlarenetApplication.Instance.GetPreferences.FileCompression = en_FileCompression.True, "fnwxz", ".fnwx")), False)
                Else
                    filePath = Nothing
                End If
            End If
        End If

        ' Reaching this point with an empty path, whether from a cancelled dialog or a declined
        ' prompt, returns False without touching the case.
        If Not String.IsNullOrEmpty(filePath) Then

            ' The current UI status is captured before writing, so it can be saved with the case.
            SaveCurrentStatus()
            FlarenetApplication.Instance.SaveToFile(filePath)
            FlarenetApplication.Instance.UpdateFormatFile()
            FlarenetApplication.Instance.UpdateLabelConfigFile()

            UpdateTitle(filePath)
            UpdateRecentFile(filePath)
            PopulateRecentDocuments()
            Return True
        End If
        Return False

    End Function

#End Region

#Region "Open file"

    ''' <summary>
    ''' Loads on a background worker when the application's LoadAsync flag is set, and on the UI
    ''' thread otherwise. Both paths start the same way: clear invalid info, unregister events, then
    ''' close the current case before loading.
    ''' </summary>
    Friend Sub OpenFile(filePath As String)
        If DirectCast(System.Windows.Application.Current, Global.FnetApplication.Application).LoadAsync Then
            OpenFileAsync(filePath)
            Return
        End If


        RemoveInvalidInfo(False)

        ' Events are unhooked before the old case closes, so handlers do not fire against a case
        ' being torn down. They are hooked again only at the end of a successful open.
        UnregisterEvents()
        FlarenetApplication.Instance.CloseFile()
        EnableAllMenus(False)
        FlarenetApplication.Instance.OpenFile(filePath)

        ' A failed open, or a case whose password is not given, leaves no case. Menus stay off except the special ones,
        ' and the title goes back to the product name alone.
        If Not CaseOpened(filePath) Then
            EnableAllMenus(False)
            EnableSomeSpecialMenus()

            PrepareEditStatus()

            UpdateTitle()
            Cursor = System.Windows.Input.Cursors.Arrow
            Return
        End If

        ' The mode and unit controls are set up from the new case before the mode buttons are
        ' synced, so all of them reflect the loaded solver.
        UpdateTitle(FlarenetApplication.Instance.CurrentCase.CaseFileName)
        InitializeCalculationMode()
        InitializeUnits()
        CalculationModeCheckState(FlarenetApplication.Instance.GetSolver().CalculationMode)
        InitializeDynamicModeButton()


        ' XML and Binary, compressed or not, open the PFD, and only Compressed restores the last status.
        Select Case CaseFileUtility.GetFileFormat(FlarenetApplication.Instance.CurrentCase.CaseFileName)
            Case FileFormatOption.XML, FileFormatOption.XMLZ 'New version XML format
                ShowPFD()
            Case FileFormatOption.Compressed 'Old version binary format
                GoBackToLastStatus()
            Case FileFormatOption.Binary, FileFormatOption.BinaryZ 'New version binary format
                ShowPFD()
        End Select

        ' Runs after the PFD is shown, so the PFD screen's scenario combo exists and is filled as
        ' well.
        RefreshScenariosTool()
        DoneStatus()

        UpdateRecentFile(FlarenetApplication.Instance.CurrentCase.CaseFileName)
        PopulateRecentDocuments()

        FlarenetPaneNames.ShowPipeSubNodes(EventAggregator)

        'Run through the results , and disable pipe nodes in tree view if results not solved for a scenario


        Dim disablePipeNodesEventArgs As New DisablePipeNodesEventArgs()
        ' Pipe nodes are disabled after the tree's sub-nodes are shown, so the disabling applies
        ' to nodes that already exist.
        EventAggregator.GetEvent(Of DisablePipeNodesEvent).Publish(disablePipeNodesEventArgs)

        EnableAllMenus(True)

        ' Every successful open lands on the first visible ribbon tab.
        contentHost.Ribbon.SelectedTab = contentHost.Ribbon.TabsInView(0)

        ' Phase-property screens follow the loaded preferences. A No_View setting closes any that
        ' are still open.
        SavePhasePropertiesChanged(FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties <> en_ViewPhaseProperties.No_View)

        RegisterEvents()

        ' For old-format cases that contain relief valves, the user is offered a recalculation of
        ' rated flow. Declining leaves the loaded values unchanged.
        If CaseFileUtility.IsOldCase(FlarenetApplication.Instance.CurrentCase) _
            AndAlso FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of ReliefValve).Count > 0 Then
            'Promote to finish update the Rated Flow in RV
            If MessageBox.Show(FnetResources.ResourcesMessage.Message_PromptRecalculateRatedFlow, "NorneRex V12", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                UpdateRatedFlowOnLoad()
            End If
        End If

        If CaseFileUtility.IsOldCase(FlarenetApplication.Instance.CurrentCase) _
            AndAlso FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of SourceBase).Count > 0 Then
            ' Old cases with any sources also offer a full solve. Solve is called with True.
            If MessageBox.Show(FnetResources.ResourcesMessage.Message_PromptRecalculate, "NorneRex V12", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Solve(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets up a BackgroundWorker whose handlers load the file, report progress and finish the
    ''' open. Menus stay disabled while it runs.
    ''' </summary>
    Friend Sub OpenFileAsync(filePath As String)
        Cursor = System.Windows.Input.Cursors.Wait

        RemoveInvalidInfo(False)

        UnregisterEvents()
        FlarenetApplication.Instance.CloseFile()

        ' The path is kept in a field as well as passed to the worker.
        m_LoadingFile = filePath
        Dim worker = New BackgroundWorker() With {.WorkerReportsProgress = True}
        AddHandler worker.DoWork, AddressOf OnLoading
        AddHandler worker.ProgressChanged, AddressOf LoadingProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf LoadingCompleted

        EnableAllMenus(False)

        ' The worker is registered with BackgroundWorkerMessageTransmitter before it starts, so it
        ' is already in place when OnLoading runs.
        BackgroundWorkerMessageTransmitter.Worker = worker

        worker.RunWorkerAsync(filePath)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and does only the model load. The loaded case goes into e.Result,
    ''' which BackgroundWorker hands to LoadingCompleted on the UI side.
    ''' </summary>
    Private Sub OnLoading(sender As Object, e As DoWorkEventArgs)
        Dim filePath = DirectCast(e.Argument, String)

        FlarenetApplication.Instance.OpenFile(filePath)
        e.Result = FlarenetApplication.Instance.CurrentCase
    End Sub

    ''' <summary>
    ''' Builds a six-entry status list: a fixed progress label first, then the reported strings,
    ''' padded with empty strings up to five entries. For example, two reported strings get three
    ''' blanks, giving 1 + 2 + 3 = 6. Five or more reported strings get no padding.
    ''' </summary>
    Private Sub LoadingProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        Dim userState = DirectCast(e.UserState, String())

        Dim statusInfo = New List(Of String)(6)
        statusInfo.Add(Solver.en_BackgroundProgressBar.Progressitem2.ToString())
        For Each item In userState
            statusInfo.Add(item)
        Next
        For index = userState.Length To 5 - 1
            statusInfo.Add(String.Empty)
        Next
        UpdateStatus(statusInfo)
    End Sub




#End Region

End Class
