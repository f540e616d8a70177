' Finishes a background case load and keeps the main window in step with the open case. It also
' turns editor, grid, import and message activity into aggregator events that panes and screens
' react to. LoadingCompleted checks the loaded case with CaseOpened, makes it current, restores
' the layout, registers case handlers and may offer an update prompt. Many other methods only
' publish an event through EventAggregator. RegisterEvents and UnregisterEvents must be paired
' around any change of handlers, as ShowPFDAfterImport does. The error helpers write into the
' current case's message manager.
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetInfrastructure.PubSubEvents
Imports FnetResources
Imports WpfDialogs
Imports FnetUtilities
Imports FlarenetInfrastructure
Imports System.Windows.Threading
Imports AspenTech.Visualisation.CommonShell
Imports System.Windows.Markup
Imports System.ComponentModel
Imports BelneLia.Windows.WaitAndWorkingLib
Imports System.IO
Imports InfragisticsWPF.Controls
Imports WpfDialogs.Dialog

Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

#Region "File Open Completed"
    ''' <summary>The file that the background load opens.</summary>
    Private m_LoadingFile As String

    ''' <summary>
    ''' After an open: True when the file gave a case and its password, if it has one, was given. A file that gave no
    ''' case is reported; a cancelled password leaves no case open.
    ''' </summary>
    Private Function CaseOpened(filePath As String) As Boolean
        ' No current case after the load means the file gave nothing usable, so the user is told
        ' which path failed before the close below.
        If FlarenetApplication.Instance.CurrentCase Is Nothing Then
            System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Unable_Load & """" & filePath & """", My.Application.Info.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        ElseIf PasswordEditor.Unlock(Me) Then
            Return True
        End If
        ' Reached on both failure branches, so a failed or locked open never leaves a half-opened
        ' case as current.
        FlarenetApplication.Instance.CloseFile()
        Return False
    End Function

    ''' <summary>
    ''' Runs when the background worker ends. All work is inside the success branch, so when e.Error
    ''' is set this handler changes nothing in the window.
    ''' </summary>
    Private Sub LoadingCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Error Is Nothing Then
            ' The load is over, so the shared transmitter no longer points at the worker that just
            ' finished.
            BackgroundWorkerMessageTransmitter.Worker = Nothing
            Dim theFlareCase As FlarenetCase = CType(e.Result, FlarenetCase)
            ' CaseOpened closes the file on failure. The window is then reset to its no-case
            ' state: menus disabled except the special ones, status back to initial, an empty
            ' title and a normal cursor.
            If Not CaseOpened(m_LoadingFile) Then
                EnableAllMenus(False)
                EnableSomeSpecialMenus()
                PrepareEditStatus()
                Me.UpdateTitle(Nothing)
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                Exit Sub
            End If
            ' The worker's result becomes the current case only after the password check passed.
            FlarenetApplication.Instance.CurrentCase = theFlareCase
            Me.UpdateTitle(FlarenetApplication.Instance.CurrentCase.CaseFileName)
            Me.InitializeCalculationMode()
            Me.InitializeUnits()
            ' The calculation mode check state is taken from the solver of the newly current case,
            ' after the mode and units are initialised from it.
            Me.CalculationModeCheckState(FlarenetApplication.Instance.GetSolver().CalculationMode)
            Me.InitializeDynamicModeButton()

            ' Native files restore the last saved layout. Automation and exchange files, compressed
            ' or not, open the PFD.
            Select Case CaseFileUtility.GetFileFormat(FlarenetApplication.Instance.CurrentCase.CaseFileName)
                ' A format not named in this Select neither shows the PFD nor restores the last
                ' layout.
                Case FileFormatOption.FlarenetAutomation, FileFormatOption.XMLZ
                    ShowPFD()
                Case FileFormatOption.FlarenetNativeFile
                    GoBackToLastStatus()
                Case FileFormatOption.FlarenetExchange, FileFormatOption.BinaryZ
                    ShowPFD()
            End Select
            RefreshScenariosTool()
            RefreshToggleButtons()

            ' The recent-file list is updated with the opened case's path and then rebuilt, so the
            ' new file is listed at once.
            DoneStatus()
            UpdateRecentFile(FlarenetApplication.Instance.CurrentCase.CaseFileName)
            PopulateRecentDocuments()
            FlarenetPaneNames.ShowPipeSubNodes(EventAggregator)
            ' Pipe result nodes are disabled when the dynamic engine is selected or the current
            ' scenario does not collect detailed results; otherwise they stay as ShowPipeSubNodes
            ' left them.
            If FlarenetApplication.Instance.GetSolver().SolverEngine = en_SolverOption.Dynamic OrElse Not FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults Then
                Dim disablePipeNodes As New DisablePipeNodesEventArgs()
                Me.EventAggregator.GetEvent(Of DisablePipeNodesEvent).Publish(disablePipeNodes)
            End If
            Me.EnableAllMenus(True)
            ' The ribbon is reset to its first visible tab on every successful open.
            contentHost.Ribbon.SelectedTab = contentHost.Ribbon.TabsInView(0)
            Me.SavePhasePropertiesChanged(FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties)
            ' Case and status-bar handlers are added here, after the case is current, since
            ' RegisterEvents attaches to whatever case is current at the time of the call.
            RegisterEvents()
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            Dim myCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
            ' The update prompt appears only when the case asks for it. Four Ask flags go into the
            ' dialog and five choices are copied back before ProcessUpdateDialogResults applies
            ' them.
            If myCase.ShowUpdatePrompt Then
                Dim updateDialog As FlareUpdateDialog = New FlareUpdateDialog(FlarenetApplication.Instance.CurrentCase.AskUpdateAPIRatingCode,
                                                                FlarenetApplication.Instance.CurrentCase.AskRecalculateSources,
                                                                FlarenetApplication.Instance.CurrentCase.AskRecalculateNetwork,
                                                                FlarenetApplication.Instance.CurrentCase.AskUpdateComponentDB)
                updateDialog.Owner = Me
                updateDialog.ShowDialog()
                FlarenetApplication.Instance.CurrentCase.UpdateAPIRatingCode = updateDialog.IsUpdateAPIRatingCode
                FlarenetApplication.Instance.CurrentCase.UpdateAPILiquidMethod = updateDialog.IsUpdateAPILiquidMethod
                FlarenetApplication.Instance.CurrentCase.RecalculateSources = updateDialog.IsRecalculateSources
                FlarenetApplication.Instance.CurrentCase.UpdateComponentDB = updateDialog.IsUpdateComponentDB
                FlarenetApplication.Instance.CurrentCase.RecalculateNetwork = updateDialog.IsRecalculateNetwork
                myCase.ProcessUpdateDialogResults()
                ' RecalculateNetwork is read after ProcessUpdateDialogResults, so a full solve
                ' runs only when the user's choice survives that processing.
                If (myCase.RecalculateNetwork) Then
                    Solve(True)
                End If
            End If
            myCase = Nothing

            ' To display the data logger nodes in the PFD tree view
            Dim mySolver As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic
            ' One child node is published for each data logger the dynamic solver holds, so the
            ' PFD tree lists every logger from the file.
            For Each dataLogger As DataLoggerObject In mySolver.ListDataLoggerObjects
                Dim myAddDataLoggerChildNodeEventArg As New AddDataLoggerChildNodeEventArgs
                myAddDataLoggerChildNodeEventArg.MyDataLogger = dataLogger
                Me.EventAggregator.GetEvent(Of AddDataLoggerChildNodeWhenLoadEvent).Publish(myAddDataLoggerChildNodeEventArg)
            Next
            Dim myCurrentScreen As ScreenContentControl = ActiveScreen()
            If myCurrentScreen IsNot Nothing Then
                ' The exact type is compared, so a subclass of StripChartScreen would not take
                ' this branch.
                If myCurrentScreen.GetType Is GetType(StripChartScreen) Then
                    Dim myDataLoggerObject As DataLoggerObject = CType(myCurrentScreen, StripChartScreen).myData
                    ' The data logger is already open when load from file, so we need to show at the selected node in the PFD tree
                    For Each datalogger As DataLoggerObject In mySolver.ListDataLoggerObjects
                        ' Loggers are matched by name. Each match republishes the strip chart
                        ' screen with that logger, expands the logger nodes and selects the
                        ' logger's node.
                        If datalogger.Name = myDataLoggerObject.Name Then
                            Dim screenEventArgs = New ShowScreenEventArgs()
                            screenEventArgs.ScreenFactoryKey = FlarenetScreenFactoryKeys.StripChartScreenKey
                            screenEventArgs.InitialLocation = ScreenLocation.Default
                            Dim screenSubject = New FlarenetScreenSubject()
                            screenSubject.MyDataLogger = datalogger
                            screenEventArgs.ScreenSubject = screenSubject
                            EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(screenEventArgs)
                            Me.EventAggregator.GetEvent(Of ExpendDataLoggerNodesEvent).Publish(New EventArgs())
                            Me.EventAggregator.GetEvent(Of SelectDataLoggerChildNodeEvent).Publish(datalogger.Name)
                        End If
                    Next
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Each call adds another copy of every handler, so UnregisterEvents must run before
    ''' registering again. ScenariosChanged hears whichever scenario is current.
    ''' </summary>
    Private Sub RegisterEvents()
        If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
            AddHandler FlarenetApplication.Instance.CurrentCase.CurrentScenarioChanged, AddressOf HandleCurrentScenarioChangedEvent
            AddHandler FlarenetApplication.Instance.CurrentCase.Preferences.ResultsFormatChanged, AddressOf ResultsFormatChanged
            AddHandler FlarenetApplication.Instance.CurrentCase.Preferences.PropertyChanged, AddressOf PreferencesPropertyChanged
            AddHandler FlarenetApplication.Instance.CurrentCase.ScenarioChangedEvent, AddressOf ScenariosChanged
            AddHandler FlarenetApplication.Instance.CurrentCase.Preferences.PreferenceDatabaseUpdated, AddressOf HandlePreferenceDatabaseUpdated
        End If

        AddHandler ChangeStatusBar.GoEditStatus, AddressOf UpdateStatus
        AddHandler ChangeStatusBar.GoInitialStatus, AddressOf PrepareEditStatus
    End Sub

    ''' <summary>
    ''' Mirrors RegisterEvents. It detaches from the case that is current at call time, so it must
    ''' run before the current case is replaced, or the old case keeps its handlers.
    ''' </summary>
    Private Sub UnregisterEvents()
        If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
            RemoveHandler FlarenetApplication.Instance.CurrentCase.CurrentScenarioChanged, AddressOf HandleCurrentScenarioChangedEvent
            RemoveHandler FlarenetApplication.Instance.CurrentCase.Preferences.ResultsFormatChanged, AddressOf ResultsFormatChanged
            RemoveHandler FlarenetApplication.Instance.CurrentCase.Preferences.PropertyChanged, AddressOf PreferencesPropertyChanged
            RemoveHandler FlarenetApplication.Instance.CurrentCase.ScenarioChangedEvent, AddressOf ScenariosChanged
            RemoveHandler FlarenetApplication.Instance.CurrentCase.Preferences.PreferenceDatabaseUpdated, AddressOf HandlePreferenceDatabaseUpdated
        End If

        RemoveHandler ChangeStatusBar.GoEditStatus, AddressOf UpdateStatus
        RemoveHandler ChangeStatusBar.GoInitialStatus, AddressOf PrepareEditStatus
    End Sub

    ''' <summary>
    ''' Refreshes the window after an import. Handlers are removed first and re-added last, so the
    ''' scenario reset and mode setup in between fire no handlers and no handler is doubled.
    ''' </summary>
    Private Sub ShowPFDAfterImport(isNewCase As Boolean)
        If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
            EnableAllMenus(True)
            SavePhasePropertiesChanged(FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties)
            ' False closes every screen, PFD included, before ShowPFD reopens it below.
            RemoveInvalidInfo(False)
            FlarenetPaneNames.ShowPipeSubNodes(EventAggregator)
            UnregisterEvents()

            ResetScenarios()
            ShowPFD()
            If isNewCase Then
                ' Only a new case gets the Untitled title; otherwise the title is left as it was.
                UpdateTitle("Untitled")
            End If

            InitializeCalculationMode()
            InitializeUnits()
            CalculationModeCheckState(FlarenetApplication.Instance.GetSolver().CalculationMode)
            InitializeDynamicModeButton()

            PrepareEditStatus()
            RegisterEvents()
        End If
    End Sub

    ''' <summary>
    ''' When keepPFDScreens is True, PFD screens stay open and every other screen closes. When it is
    ''' False, all screens close.
    ''' </summary>
    Private Sub RemoveInvalidInfo(Optional ByVal keepPFDScreens As Boolean = False)
        ' A visible time label is swapped for the mode label; if the time label is already hidden,
        ' neither label is touched.
        If lblTime.Visibility = System.Windows.Visibility.Visible Then
            lblTime.Visibility = System.Windows.Visibility.Hidden
            lblMode.Visibility = System.Windows.Visibility.Visible
        End If
        Dim deletePipeNodes As DeletePipeNodesEventArgs = New DeletePipeNodesEventArgs()
        Me.EventAggregator.GetEvent(Of DeletePipeNodesEvent).Publish(deletePipeNodes)

        Dim deleteAllDataLoggerNodes As New EventArgs()
        Me.EventAggregator.GetEvent(Of DeleteAllDataLoggerNodesEvent).Publish(deleteAllDataLoggerNodes)

        btnToggleDynamic.IsChecked = False
        ClearAllFormObjects()

        If keepPFDScreens Then
            CloseScreens(Function(s As ScreenContentControl) Not (TypeOf s Is PFDScreen))
        Else
            CloseAllScreens()
        End If
        ' The message list is cleared only when a case is open; with no case the rest of the
        ' cleanup still runs.
        If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
            FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.Clear()
        End If
    End Sub

    Private Sub PreferencesPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        ' Only events from the current case's preferences are acted on, so events from any other
        ' preferences object are ignored.
        If sender Is FlarenetApplication.Instance.CurrentCase.Preferences Then
            Select Case e.PropertyName
                ' Only ViewPhaseProperties reaches the window; every other property name is
                ' ignored.
                Case "ViewPhaseProperties"
                    SavePhasePropertiesChanged(FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties)
                Case Else
            End Select
        End If
    End Sub

    Private Sub ResetScenarios()
        ' With no scenarios, the current scenario and the scenarios tool are left unchanged.
        ' Otherwise the first scenario becomes current.
        If FlarenetApplication.Instance.CurrentCase.GetScenarios().Count > 0 Then
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = FlarenetApplication.Instance.CurrentCase.GetScenarios()(0)
            RefreshScenariosTool()
        End If
    End Sub
#Region "Handle Menu, ToolButton or ContextMenu Event"

    ''' <summary>
    ''' Asks the screen factory for the screen under screenKey, with a subject that places it in the
    ''' input and results navigation group.
    ''' </summary>
    Private Sub ShowFormScreen(ByVal screenKey As String)
        Dim formEventArgs = New ShowScreenEventArgs
        formEventArgs.ScreenFactoryKey = screenKey
        formEventArgs.ScreenSubject = New FlarenetScreenSubject(FlarenetNavigationGroupKeys.InputAndResultsGroup)
        Me.EventAggregator.GetEvent(Of ShowScreenEvent).Publish(formEventArgs)
    End Sub

    ''' <summary>
    ''' Both the palette pane and the PFD pane are requested. Only when a palette panel is then
    ''' found is the palette button checked and PaneClosing attached to its Closing event.
    ''' </summary>
    Private Sub ShowPFD()
        FlarenetPaneNames.ShowPFDPalettePane(EventAggregator)
        FlarenetPaneNames.ShowPFDPane(EventAggregator)
        Dim screen = FindScreen(Function(s As ScreenContentControl) TypeOf (s) Is PFDPalettePanel)
        If Not screen Is Nothing Then
            btnModelPalette.IsChecked = True
            AddHandler screen.Closing, New EventHandler(Of CancelEventArgs)(AddressOf PaneClosing)
        End If
    End Sub

    ''' <summary>
    ''' The editor class is found by naming convention, using only the first operation's type; the
    ''' whole list goes to its constructor. For a node of type Pipe, the lookup string would be
    ''' "WpfDialogs.PipeEditor". An empty list, or no matching type, shows nothing.
    ''' </summary>
    Private Sub ShowUnitOperationEditor(ByVal operations As List(Of UnitOperationBase), Optional ByVal isDynamic As String = "")

        If operations.Count > 0 Then
            Dim node As UnitOperationBase = operations(0)
            Dim editorName As String = "WpfDialogs." + node.GetType().Name + "Editor"
            ' SingleOrDefault returns Nothing when no type in the dialogs assembly has that full
            ' name, and it throws if more than one does.
            Dim editorType As Type = Reflection.Assembly.GetAssembly(GetType(WpfDialogs.FlarenetEditBox)).GetTypes().SingleOrDefault(Function(t) t.ToString() = editorName)
            Dim editor As WpfDialogs.FormEditorBase = Nothing
            If Not editorType Is Nothing Then
                editor = CType(Activator.CreateInstance(editorType, operations), WpfDialogs.FormEditorBase)
            End If
            If editor IsNot Nothing Then
                ' The modal editor's NodeUpdated is forwarded through NodeUpdatedFromEditor as a
                ' Modified event.
                AddHandler editor.NodeUpdated, AddressOf NodeUpdatedFromEditor
                editor.Title = node.GetTypeDisplayName() + " Editor"
                editor.Owner = Me
                editor.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                editor.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the sender's type is defined in the same assembly as PFD.PFDMainForm. A
    ''' Nothing sender gives False.
    ''' </summary>
    Private Function IsEventSenderFromPFD(ByVal sender As Object) As Boolean

        If sender IsNot Nothing AndAlso sender.[GetType]().Assembly.Equals(GetType(PFD.PFDMainForm).Assembly) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test as IsEventSenderFromPFD, against the assembly that defines PipeManager.
    ''' </summary>
    Private Function IsEventSenderFromDialog(ByVal sender As Object) As Boolean

        If sender IsNot Nothing AndAlso sender.[GetType]().Assembly.Equals(GetType(PipeManager).Assembly) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Publishes the list as one Modified event, with the sender recorded as the editor.
    ''' </summary>
    Private Sub NodeUpdatedFromEditor(sender As Object, nodes As List(Of UnitOperationBase))
        Dim updatedEventArgs As NodeUpdatedFromEditorEventArgs = New NodeUpdatedFromEditorEventArgs()
        updatedEventArgs.Editor = sender
        updatedEventArgs.Nodes = nodes
        updatedEventArgs.Operation = NodeEditOperation.Modified
        Me.EventAggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Publish(updatedEventArgs)
    End Sub

    ''' <summary>
    ''' Publishes a Created event carrying just this node, then lets the navigator add result nodes
    ''' if the node is a pipe.
    ''' </summary>
    Private Sub NodeAdded(ByVal sender As Object, node As UnitOperationBase)
        Dim updatedEventArgs As NodeUpdatedFromEditorEventArgs = New NodeUpdatedFromEditorEventArgs()
        updatedEventArgs.Editor = sender
        updatedEventArgs.Nodes.Add(node)
        updatedEventArgs.Operation = NodeEditOperation.Created
        Me.EventAggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Publish(updatedEventArgs)
        UpdatePipeNodes(node, en_NodeOperator.Add)
    End Sub

    ''' <summary>
    ''' Same as NodeAdded but with Deleted, so a deleted pipe's navigator nodes are removed.
    ''' </summary>
    Private Sub NodeDeleted(ByVal sender As Object, node As UnitOperationBase)
        Dim updatedEventArgs As NodeUpdatedFromEditorEventArgs = New NodeUpdatedFromEditorEventArgs()
        updatedEventArgs.Editor = sender
        updatedEventArgs.Nodes.Add(node)
        updatedEventArgs.Operation = NodeEditOperation.Deleted
        Me.EventAggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Publish(updatedEventArgs)
        UpdatePipeNodes(node, en_NodeOperator.Delete)
    End Sub

    ''' <summary>
    ''' A pipe's result nodes in the navigator follow its addition, deletion or renaming.
    ''' </summary>
    Private Sub UpdatePipeNodes(node As UnitOperationBase, operation As en_NodeOperator, Optional oldName As String = Nothing)
        ' Other unit operation types publish nothing. OldName stays Nothing unless a caller passes
        ' the previous name, as a rename would need.
        If TypeOf node Is Pipe Then
            Me.EventAggregator.GetEvent(Of UpdateNavigationPaneNodeEvent).Publish(New UpdateNavigationPaneNodeEventArgs With {.PipeName = node.Name, .OldName = oldName, .NodeOperation = operation})
        End If
    End Sub

    Private Sub ScheduleDataBaseUpdated()
        ' Tells subscribers that only the schedule database changed.
        Dim scheduleDataBaseUpdatedEventArgs As DataBaseUpdatedEventArgs = New DataBaseUpdatedEventArgs(FlarenetDataBase.ScheduleDataBase)
        Me.EventAggregator.GetEvent(Of DataBaseUpdatedEvent).Publish(scheduleDataBaseUpdatedEventArgs)
    End Sub

    ''' <summary>
    ''' Carries the nominal size and material of the changed pipe class to subscribers.
    ''' </summary>
    Private Sub PipeClassUpdated(ByVal nominal As String, ByVal material As Common.en_Material)
        Dim classEventArgs As PipeClassUpdatedEventArgs = New PipeClassUpdatedEventArgs(nominal, material)
        Me.EventAggregator.GetEvent(Of PipeClassUpdatedEvent).Publish(classEventArgs)
    End Sub

#End Region

#Region "Message Event Handler"

    ''' <summary>
    ''' Uses the exception's own message as the text of the error entry.
    ''' </summary>
    Private Sub SolveFailure(ByVal ex As Exception)
        SolveFailure(ex.Message, ex)
    End Sub

    Private Sub SolveFailure(ByVal msg As String, ByVal ex As Exception)
        ' Errors and warnings go into the current case's message manager.
        Dim myError As New ErrorMessage(en_ErrorType.ERROR, msg, ex, "")
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(myError)
    End Sub

    Private Sub SolveWarning(ByVal msg As String)
        Dim myError As New ErrorMessage(en_ErrorType.WARNING, msg, Nothing, "")
        FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.AddErrorMessage(myError)
    End Sub

#End Region

#Region "Component Change"
    ''' <summary>
    ''' Both the separate component window and a docked components screen are refreshed, whichever
    ''' of them exist; the sources screens follow the changed composition columns.
    ''' </summary>
    Private Sub RefreshComponentWindow()
        NodeUpdatedFromEditor(Me, New List(Of UnitOperationBase)(FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of SourceBase)()))
        If Not m_ComponentWindow Is Nothing Then
            m_ComponentWindow.RefreshData()
        End If
        Dim screen = FindScreen(Function(s As ScreenContentControl) TypeOf (s) Is ComponentsScreen)
        If Not screen Is Nothing Then
            CType(screen, ComponentsScreen).RunCommand("Update", Nothing)
        End If
    End Sub

#End Region
#Region "New Dialog"
    ''' <summary>
    ''' Modal dialogs block until closed and return at once afterwards; non-modal ones are shown and
    ''' control returns immediately. Either way the form stays off the taskbar.
    ''' </summary>
    Private Sub ShowNewDialog(child As System.Windows.Forms.Form, Optional isModal As Boolean = False)
        child.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent

        child.ShowInTaskbar = False
        If isModal Then
            child.ShowDialog()
            Return
        End If
        child.Show()
    End Sub

    ''' <summary>
    ''' Always modal, owned by this window and centred on it.
    ''' </summary>
    Private Sub ShowNewDialog(dialog As System.Windows.Window)
        dialog.Owner = Me
        dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        dialog.ShowDialog()
    End Sub
#End Region

#Region "Imported Valves on PFD"
    ''' <summary>
    ''' A type of 0 adds a control valve; any other value, such as 1 or -1, adds a relief valve. The
    ''' name and icon travel with the drag data to the PFD.
    ''' </summary>
    Private Sub AddUOToPFD(ByVal type As Integer, ByVal valveName As String)
        Dim importEventArgs As FlarenetInfrastructure.PFDAddSourceFromImportEventArgs = New FlarenetInfrastructure.PFDAddSourceFromImportEventArgs()
        importEventArgs.Name = valveName
        If type = 0 Then
            importEventArgs.DragDataType = GetType(ControlValve)
            importEventArgs.DragDataIcon = ResourcePFDImages.ControlValve0
        Else
            importEventArgs.DragDataType = GetType(ReliefValve)
            importEventArgs.DragDataIcon = ResourcePFDImages.ReliefValve0
        End If

        Me.EventAggregator.GetEvent(Of PFDAddSourceFromImportEvent).Publish(importEventArgs)

    End Sub

    ''' <summary>
    ''' Asks the PFD to remove the shape for this imported unit operation.
    ''' </summary>
    Private Sub DeleteUOFromPFD(ByVal uo As UnitOperationBase)
        Dim pfdDeleteSourceFromImportEventArgs As FlarenetInfrastructure.PFDDeleteSouceFromImportEventArgs = New FlarenetInfrastructure.PFDDeleteSouceFromImportEventArgs()
        pfdDeleteSourceFromImportEventArgs.UO = uo
        Me.EventAggregator.GetEvent(Of PFDDeleteSouceFromImportEvent).Publish(pfdDeleteSourceFromImportEventArgs)
    End Sub
#End Region
#Region "Source and Node Updates"
    ''' <summary>
    ''' The sender is not passed on; subscribers get an empty argument object.
    ''' </summary>
    Public Sub SourceIgnoredChanged(ByVal sender As Object)
        Dim sourceUOIgnoredChanged As SourceUOIgnoredChangedEventArgs = New SourceUOIgnoredChangedEventArgs()
        Me.EventAggregator.GetEvent(Of SourceUOIgnoredChangedEvent).Publish(sourceUOIgnoredChanged)
    End Sub

    ''' <summary>
    ''' Like SourceIgnoredChanged, the sender is dropped and an empty argument object is published.
    ''' </summary>
    Public Sub SourceChanged(ByVal sender As Object)
        Dim gridOrManagerEventArgs As NodeUpdatedFromGridOrManagerEventArgs = New NodeUpdatedFromGridOrManagerEventArgs()
        Me.EventAggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent).Publish(gridOrManagerEventArgs)
    End Sub


    ''' <summary>
    ''' A Scenarios sender both refreshes the scenarios tool and publishes an ignored-source change.
    ''' A ScenarioManager sender only refreshes the tool. Sources, Pipes and Nodes senders publish a
    ''' source change. Every sender ends with a refresh of the unit operation text on the PFD.
    ''' </summary>
    Public Sub NodeUpdatedFromGridOrManager(ByVal sender As Object)
        If TypeOf sender Is WpfDialogs.Scenarios OrElse TypeOf sender Is WpfDialogs.ScenarioManager Then
            Me.RefreshScenariosTool()
        End If
        If TypeOf sender Is WpfDialogs.Scenarios Then
            Me.SourceIgnoredChanged(sender)
        End If
        If TypeOf sender Is WpfDialogs.Sources Then
            Me.SourceChanged(sender)
        End If
        If TypeOf sender Is WpfDialogs.Pipes Then
            Me.SourceChanged(sender)
        End If
        If TypeOf sender Is WpfDialogs.Nodes Then
            Me.SourceChanged(sender)
        End If
        Me.PFDRefreshTextForUnitOperation()
    End Sub
#End Region

#Region "Help About"

    Public Sub PopupHelpAbout()
        Dim aboutBox As New ASPENABOUTBOXLib.AspenAboutBox
        aboutBox.AppName = "NorneRex"
        aboutBox.AppVersion = "38.0.0.380"
        aboutBox.ExternalVersion = "V12"
        aboutBox.BeginCopyDate = 1998.ToString(System.Globalization.CultureInfo.InvariantCulture)
        aboutBox.EndCopyDate = 2020.ToString(System.Globalization.CultureInfo.InvariantCulture)
        aboutBox.Show()
    End Sub

#End Region

    ''' <summary>
    ''' Returns True when it is fine to drop the case: no case is open, the case is unchanged, the
    ''' user chose No, or a Yes save succeeded. It returns Nothing to cancel, for a Cancel answer, a
    ''' failed save or any other result. It never returns False.
    ''' </summary>
    Private Function ConfirmAbandonCurrentCase() As Boolean?
        If FlarenetApplication.Instance.CurrentCase Is Nothing Then
            Return True
        End If
        If Not FlarenetApplication.Instance.CurrentCase.IsDirty Then
            Return True
        End If
        ' Cancel is the default button, so pressing Enter keeps the case open.
        Select Case System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_ConfirmDiscardChange, FnetResources.Resources.Wizard_NorneRex, System.Windows.Forms.MessageBoxButtons.YesNoCancel, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button3)
            Case System.Windows.Forms.DialogResult.Yes
                If SaveFile(Nothing, False, False) Then
                    Return True
                Else
                    Return Nothing
                End If
            Case System.Windows.Forms.DialogResult.No
                Return True
            Case System.Windows.Forms.DialogResult.Cancel
                Return Nothing
        End Select
        Return Nothing
    End Function

#Region "Update Message"
    Private Sub UpdateMessage()
        ' The error list check is queued at ApplicationIdle, so it runs after the current work on
        ' the dispatcher. The messages event itself is published straight away.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf OpenErrorListIfNecessary), DispatcherPriority.ApplicationIdle)
        Dim messagesEventArgs As UpdateMessagesEventArgs = New UpdateMessagesEventArgs()
        Me.EventAggregator.GetEvent(Of UpdateMessagesEvent).Publish(messagesEventArgs)
    End Sub

    Private Sub OpenErrorListIfNecessary()
        Dim myflarenetCase As FlarenetCase = FlarenetApplication.Instance.CurrentCase
        If myflarenetCase IsNot Nothing AndAlso myflarenetCase.ErrorMessageManager.ShouldOpenAutomatically() Then
            ' The pane is opened only when no error list panel exists, so repeated updates do not
            ' open a second pane or attach PaneClosing twice.
            If FindScreen(Function(s As ScreenContentControl) TypeOf (s) Is ErrorListPanel) Is Nothing Then
                FlarenetPaneNames.ShowErrorListPane(EventAggregator)
                AddHandler FindScreen(Function(s As ScreenContentControl) TypeOf (s) Is ErrorListPanel).Closing, New EventHandler(Of CancelEventArgs)(AddressOf PaneClosing)
            End If
        End If
    End Sub
#End Region

End Class
