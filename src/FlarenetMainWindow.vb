' Runs the main shell window of the flare-network application, turning application, solver and
' wizard events into ribbon, status bar and pane updates. OnInitialized subscribes the handlers,
' disables the menus and then re-enables the file and import subset, binds Save and rebuilds the
' recent-file list. That list is kept in twenty numbered settings slots shared by
' PopulateRecentDocuments and UpdateRecentFile. CreateNewCase enables the menus and swaps cases
' between UnregisterEvents and RegisterEvents. Closing stores the quick access toolbar and may
' cancel while a case is solving or its abandonment is refused.
Imports FlarenetFramework
Imports System.ComponentModel
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports System.Globalization
Imports System.IO
Imports System.Windows.Markup
Imports Infragistics.Windows
Imports Infragistics.Windows.Ribbon
Imports Infragistics.Windows.Ribbon.Events
Imports Infragistics.Windows.Ribbon.Internal
Imports Infragistics.Windows.Editors
Imports FnetResources.HTMLHelp
Imports FlarenetInfrastructure
Imports Infragistics.Windows.Data
Imports DataServices
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports Infragistics.Windows.Editors.Events
Imports System.Windows.Threading
Imports WpfDialogs
Imports System
Imports Infragistics.Windows.DataPresenter
Imports FnetApplication.Constants
Imports FnetApplication.Functions
Imports FnetApplication.Views
Imports FnetApplication.DeconCollection
Imports FnetProject1
Imports FnetApplication.UserControls
Imports AspenTech.HtmlHelp.HelpIntegration

Partial Public Class FlarenetMainWindow
    Inherits CommonShellWindow

    Public Event PFDZoomOut As PFDZoomOutEventHandler
    Public Event PFDZoomAll As PFDZoomAllEventHandler
    Public Event PFDDragZoom As PFDDragZoomEventHandler

    ''' <summary>
    ''' Sets the window's references to its editor, manager and import/export wizard windows to
    ''' Nothing; it does not close those windows, it only drops the fields.
    ''' </summary>
    Private Sub ClearAllFormObjects()
        m_ComponentWindow = Nothing
        m_PipeManagerWindow = Nothing
        m_NodeManagerWindow = Nothing
        m_ComponentManagerWindow = Nothing
        m_ImportWizardWindow = Nothing
        m_ExportWizardWindow = Nothing
        m_ImportHysysWindow = Nothing
        m_ImportAspenPlusWindow = Nothing
        m_ImportAspenDynamicsWindow = Nothing
    End Sub

#Region "Standard Shell Window Events Overrides"

    ''' <summary>
    ''' Subscribes to the unit-operations editor request on each new aggregator; a Nothing
    ''' aggregator is skipped.
    ''' </summary>
    Protected Overrides Sub OnEventAggregatorChanged(oldValue As Microsoft.Practices.Composite.Events.IEventAggregator, newValue As Microsoft.Practices.Composite.Events.IEventAggregator)
        MyBase.OnEventAggregatorChanged(oldValue, newValue)

        If newValue IsNot Nothing Then
            newValue.GetEvent(Of ShowUnitOperationsEditorEvent).Subscribe(AddressOf OnShowUnitOperationsEditorEvent)
        End If

    End Sub

    Private Sub OnShowUnitOperationsEditorEvent(args As ShowUnitOperationsEditorEventArgs)
        ' Only the exact text "DynamicSource" is passed through; any other value, including
        ' Nothing, reaches the editor as an empty string.
        If args.IsDynamicSource = "DynamicSource" Then
            ShowUnitOperationEditor(args.Operations, args.IsDynamicSource)
        Else
            ShowUnitOperationEditor(args.Operations, "")
        End If
    End Sub

    Protected Overrides Sub OnActivated(e As System.EventArgs)
        MyBase.OnActivated(e)

        ' Any Topmost flag set on the window is cleared once it is activated, so it then stacks
        ' like an ordinary window.
        If Me.Topmost = True Then
            Me.Topmost = False
        End If
    End Sub

    Protected Overrides Sub OnActiveDocumentScreenChanged(oldScreen As ScreenContentControl, newScreen As ScreenContentControl)
        MyBase.OnActiveDocumentScreenChanged(oldScreen, newScreen)

        ' The test uses ActiveScreen rather than newScreen; a Trace or Error List panel only keeps
        ' the zoom tools when it replaces a PFD screen. For example, PFD to Trace keeps them
        ' enabled, while Trace to Error List disables and collapses them.
        If TypeOf ActiveScreen Is PFDScreen Then
            SetZoomRibbonGroupItemStatus(True, Windows.Visibility.Visible)
        Else
            If (TypeOf newScreen Is TracePanel OrElse TypeOf newScreen Is ErrorListPanel) AndAlso TypeOf oldScreen Is PFDScreen Then
                ' If Trace File or Error List is switched from PFD Screen, dont hide the ZoomFit buttons.
                SetZoomRibbonGroupItemStatus(True, Windows.Visibility.Visible)
            Else
                SetZoomRibbonGroupItemStatus(False, Windows.Visibility.Collapsed)
            End If
        End If

        RefreshToggleButtons()
    End Sub

    ''' <summary>
    ''' Depends on the item order in PFDZoomGroup: item 5 is a ButtonTool and item 6 a
    ''' ToggleButtonTool whose enabled state follows the argument. Items 1/3 and 2/4 form two pairs,
    ''' and vis picks which pair is shown. Item 0 is never touched.
    ''' </summary>
    Private Sub SetZoomRibbonGroupItemStatus(enabled As Boolean, vis As Visibility)
        Dim zoomAllButton As ButtonTool =
            DirectCast(Me.PFDZoomGroup.Items.Item(5), ButtonTool)
        If zoomAllButton IsNot Nothing Then
            zoomAllButton.IsEnabled = enabled
        End If

        Dim dragZoomButton As ToggleButtonTool =
            DirectCast(Me.PFDZoomGroup.Items.Item(6), ToggleButtonTool)
        If dragZoomButton IsNot Nothing Then
            dragZoomButton.IsEnabled = enabled
        End If

        ' Visible shows items 2 and 4 and collapses 1 and 3; any other value does the reverse, so
        ' exactly one pair is visible after each call.
        If vis = Visibility.Visible Then
            DirectCast(PFDZoomGroup.Items(1), ButtonTool).Visibility = Visibility.Collapsed
            DirectCast(PFDZoomGroup.Items(3), ButtonTool).Visibility = Visibility.Collapsed

            DirectCast(PFDZoomGroup.Items(2), ButtonTool).Visibility = Visibility.Visible
            DirectCast(PFDZoomGroup.Items(4), ButtonTool).Visibility = Visibility.Visible
        Else
            DirectCast(PFDZoomGroup.Items(1), ButtonTool).Visibility =
                Visibility.Visible
            DirectCast(PFDZoomGroup.Items(3), ButtonTool).Visibility =
                Visibility.Visible

            DirectCast(PFDZoomGroup.Items(2), ButtonTool).Visibility = Visibility.Collapsed
            DirectCast(PFDZoomGroup.Items(4), ButtonTool).Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Order matters: EnableAllMenus(False) also disables the New/Open/Exit entries in the
    ''' application menu, and EnableSomeSpecialMenus must run after it to turn them back on.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        ' Initialize the main window with an empty workspace status.
        ' Note: When OpenFile() is processed, the workspace status will be set to contain
        '       at least one PFD screen (which, in turn, requires a fully-constructed container).
        BindSomeEvents()
        ' Set the status bar elapsed time textblock label invisible
        lblTime.Visibility = Windows.Visibility.Collapsed

        EnableAllMenus(False)
        EnableSomeSpecialMenus()


        BindCommands()
        PopulateRecentDocuments()

        UpdateTitle(Nothing)

        ' A saved list replaces the toolbar's default items with placeholders looked up by ID; a
        ' Nothing or empty list keeps the default items.
        Dim qats As List(Of String)
        qats = FlarenetApplication.Instance().GetQATList()
        If qats IsNot Nothing AndAlso qats.Count > 0 Then
            Me.quickaccesstoolbar.Items.Clear()
            For Each strID As String In qats
                Me.quickaccesstoolbar.Items.Add(New QatPlaceholderTool(strID))
            Next
        End If
    End Sub


    ''' <summary>
    ''' The toolbar and label settings are written before the close decision, so they are saved even
    ''' when the close is cancelled below.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        MyBase.OnClosing(e)

        Dim qats As New List(Of String)
        For Each objTool As QatPlaceholderTool In Me.quickaccesstoolbar.Items
            ' Only placeholders that still resolve to a target whose name the ribbon can find are
            ' kept, so stale IDs drop out of the saved list.
            If objTool.Target IsNot Nothing AndAlso (Me.Ribbon.FindName(objTool.Target.Name) IsNot Nothing) Then
                qats.Add(objTool.TargetId)
            End If
        Next
        'update qat config file
        FlarenetApplication.Instance().UpdateQATConfigFile(qats)

        If Not FlarenetApplication.Instance.CurrentCase Is Nothing Then
            FlarenetApplication.Instance.UpdateLabelConfigFile()
        End If

        ' The close is cancelled while the current case's solver is running, or when
        ' ConfirmAbandonCurrentCase returns Nothing; with no case open the window always closes.
        Dim bClosing As Boolean = True

        If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then
            If FlarenetApplication.Instance.CurrentCase.CurrentSolver().IsRunning Then
                bClosing = False
                e.Cancel = True
            Else

                If ConfirmAbandonCurrentCase() Is Nothing Then
                    bClosing = False
                    e.Cancel = True
                End If

            End If
        End If
        ' The help system is shut down only when the close goes ahead, so a cancelled close leaves
        ' help usable.
        If bClosing Then
            closeHelpSystem()
        End If
    End Sub

    Protected Overrides Sub OnFirstLoad()
        MyBase.OnFirstLoad()
        ' Help is initialised with the shell container on first load, and the topic for the given
        ' id opens when ShowWhatsNewOnLoad returns True.
        initHelpSystem(Container)

        If (ShowWhatsNewOnLoad() = True) Then
            HtmlHelpExecuted(200)
        End If

    End Sub


    ''' <summary>
    ''' Keeps the ribbon toggle in step with a pane closed by the user: the matching toggle is
    ''' unchecked. Senders of other types are ignored.
    ''' </summary>
    Public Sub PaneClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

        If TypeOf sender Is PFDPalettePanel Then
            Me.btnModelPalette.IsChecked = False
        ElseIf TypeOf sender Is ErrorListPanel Then
            Me.errorListToolItem.IsChecked = False
        ElseIf TypeOf sender Is TracePanel Then
            Me.traceListToolItem.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Called once from OnInitialized; a second call would add every handler again and each event
    ''' would be handled twice.
    ''' </summary>
    Public Sub BindSomeEvents()

        AddHandler FlarenetApplication.Instance().NodeAdded, AddressOf Me.NodeAdded
        AddHandler FlarenetApplication.Instance().NodeDeleted, AddressOf Me.NodeDeleted
        ' Rename events carry the old name, which the lambda forwards to UpdatePipeNodes together
        ' with the Rename operator.
        AddHandler FlarenetApplication.Instance().NodeRenamed, Sub(node, oldName) UpdatePipeNodes(node, Common.en_NodeOperator.Rename, oldName)
        AddHandler FlarenetApplication.Instance().NodeUpdated, AddressOf Me.NodeUpdatedFromEditor
        AddHandler FlarenetApplication.Instance().InitialAndShowPFD, AddressOf ShowPFD
        AddHandler ImportWizard.ShowPFDAfterImport, AddressOf ShowPFDAfterImport
        AddHandler ErrorMessageManager.MessageUpdated, AddressOf UpdateMessage
        AddHandler ChangeStatusBar.GoDoneStatus, AddressOf UpdateAfterFinishSolve
        AddHandler PipeSizeList.PipeSizeListUpdatedEvent, AddressOf PipeClassUpdated
        AddHandler PipeDataService.ScheduleDataBaseUpdated, AddressOf ScheduleDataBaseUpdated

        ' calling display data watch when updating the dynamic data

        AddHandler Solver.DynamicDataUpdated, AddressOf UpdateDynamicData
        ' Solver.DynamicDataUpdated has two handlers: UpdateDynamicData for the displayed data and
        ' StatusTipChange for the status bar time.
        AddHandler Solver.DynamicDataUpdated, AddressOf StatusTipChange

        AddHandler DynamicAssistantWizard.DynamicAssistantWizardCanceled, AddressOf OnDynamicAssistantWizardCancel


        AddHandler NavigatorBar.LayoutUpdated, AddressOf NavigatorBarLayoutUpdated
    End Sub

    ''' <summary>
    ''' Runs on every layout pass until the template part "PART_NavigationArea" exists, then
    ''' collapses it and unsubscribes itself, so the search stops after the first success.
    ''' </summary>
    Protected Sub NavigatorBarLayoutUpdated(sender As Object, e As EventArgs)

        If NavigatorBar IsNot Nothing And
           Utilities.GetDescendantFromName(NavigatorBar, "PART_NavigationArea") IsNot Nothing Then
            Utilities.GetDescendantFromName(NavigatorBar, "PART_NavigationArea").Visibility = Windows.Visibility.Collapsed
            RemoveHandler NavigatorBar.LayoutUpdated, AddressOf NavigatorBarLayoutUpdated
        End If

    End Sub


    Public Sub StatusTipChange()
        ' Queues RefreshData on the window's dispatcher at ApplicationIdle priority, so the status
        ' bar is updated on the UI thread after pending work and the raising code does not wait
        ' for it.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub

    Public Sub RefreshData()
        ' The fractional part is dropped by splitting the text on '.', e.g. 12.75 becomes "12"; in
        ' a culture that formats with a comma, no '.' is found and the full text is kept.
        Dim timeParts() As String = FlarenetApplication.Instance.GetSolver.Dynamic.Integrator.CurrentTime.ToString().Split("."c)
        statusBarTime.CurrentTime = "Current Time:" & timeParts(0) & " seconds"
    End Sub

#End Region

#Region "File"
    ''' <summary>
    ''' Binds ApplicationCommands.Save so the Save command, including its standard gesture, runs
    ''' SaveFile, and is allowed only while btnSave is enabled.
    ''' </summary>
    Private Sub BindCommands()
        Dim cb As New CommandBinding(ApplicationCommands.Save)
        AddHandler cb.CanExecute, AddressOf CheckCanExecute
        AddHandler cb.Executed, AddressOf btnSave_Click
        Me.CommandBindings.Add(cb)
    End Sub

    Private Sub CheckCanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = btnSave.IsEnabled
    End Sub

    Private Sub btnSave_Click(sender As Object, e As ExecutedRoutedEventArgs)
        SaveFile()
    End Sub

    ''' <summary>
    ''' The first two recent items are kept; the ButtonTool entries after them are removed before
    ''' the list is rebuilt from settings.
    ''' </summary>
    Private Sub PopulateRecentDocuments()
        Dim settings As MySettings = MySettings.Default
        ' first delete the old config recent file item
        While (applicationMenu.RecentItems.Count > 2)
            If TypeOf applicationMenu.RecentItems.Item(2) Is ButtonTool Then
                applicationMenu.RecentItems.RemoveAt(2)
            End If
        End While

        ' slot numbers the settings RecentFile1 to RecentFile20. Empty slots are skipped,
        ' so key tips can have gaps, e.g. "01", "03".
        Dim slot As Integer = 1
        Dim fileName As String
        Do
            ' A missing or non-string setting gives Nothing through TryCast, and that slot is
            ' skipped like an empty one.
            fileName = TryCast(settings(String.Format(CultureInfo.InvariantCulture, "RecentFile{0}", slot)), String)
            If Not String.IsNullOrEmpty(fileName) Then
                ' Underscores are doubled so WPF shows them literally instead of as access-key
                ' markers, e.g. "flare_a.fnw". The full path is kept in ToolTip, where the click
                ' handler reads it back, and slot 5 gets KeyTip "05".
                Dim recentFile As New ButtonTool() With { _
                    .Caption = Path.GetFileName(fileName).Replace("_", "__"), _
                    .ToolTip = fileName, _
                    .KeyTip = slot.ToString("00", CultureInfo.InvariantCulture)}
                AddHandler recentFile.Click, AddressOf recentFileButton_Click
                applicationMenu.RecentItems.Add(recentFile)
            End If
            slot = slot + 1
        Loop While slot <= 20
    End Sub

    Private Sub recentFileButton_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing is loaded unless ConfirmAbandonCurrentCase returns a value. A file that no
        ' longer exists shows an error and stays in the recent list.
        If ConfirmAbandonCurrentCase() IsNot Nothing Then
            ' load that file
            Dim clickedFilePath As String = CStr(DirectCast(sender, ButtonTool).ToolTip)
            If System.IO.File.Exists(clickedFilePath) Then
                OpenFile(clickedFilePath)
            Else
                System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_Unable_Load & """" & clickedFilePath & """", My.Application.Info.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
        End If
    End Sub

    Private Sub UpdateRecentFile(filePath As String)
        ' The path is made absolute so the same file opened by a relative path matches its
        ' existing entry; Contains is case-sensitive, so paths differing only in case still count
        ' as two entries.
        filePath = Path.GetFullPath(filePath)
        Dim settings As MySettings = MySettings.Default
        Dim recentFiles As New List(Of String)(20)
        Dim readSlot As Integer = 1
        Do
            recentFiles.Add(TryCast(settings(String.Format(CultureInfo.InvariantCulture, "RecentFile{0}", readSlot)), String))
            readSlot = readSlot + 1
        Loop While readSlot <= 20
        ' Always 20 entries: a known path is moved to the front. A new path is inserted first and
        ' the value of the last entry is removed, by its first occurrence. With slots 1-3 holding
        ' A,B,C, opening X gives X,A,B,C, and the first Nothing is removed, leaving 20 entries.
        If recentFiles.Contains(filePath) Then
            ' if it's already in the list, move it to the top
            recentFiles.Remove(filePath)
            recentFiles.Insert(0, filePath)
        Else
            recentFiles.Insert(0, filePath)
            recentFiles.Remove(recentFiles.LastOrDefault())
        End If
        Dim writeSlot As Integer = 1
        Do
            settings(String.Format(CultureInfo.InvariantCulture, "RecentFile{0}", writeSlot)) = recentFiles(writeSlot - 1)
            writeSlot = writeSlot + 1
        Loop While writeSlot <= 20
        ' Save persists the rewritten slots, so the order survives a restart and is read by
        ' PopulateRecentDocuments.
        settings.Save()
    End Sub
#End Region

#Region "Enable/Disable Menus to handle new/opened model"
    ''' <summary>
    ''' The Run tooltip is set only when enabling. Disabling leaves it as it was.
    ''' </summary>
    Private Sub EnableAllMenus(state As Boolean)
        Dim vis As Visibility
        If state Then
            vis = Windows.Visibility.Visible
            ToolTipRun.Content = ResourcesXaml.ToolTip_Active_Run
        Else
            vis = Windows.Visibility.Collapsed
        End If

        ' Enable or disable Run menu and PFD tab
        btnRun.IsEnabled = state
        Me.PFD.IsEnabled = state
        ' Enable or disable “Error List” and “Trace List"
        errorListToolItem.IsEnabled = state
        traceListToolItem.IsEnabled = state

        ' Enable or disable file menu except for New, Open, Exit, and Preference tabs
        NavigatorBar.Visibility = vis
        For Each ctl As Windows.Controls.Control In XamRibbon1.ApplicationMenu.Items
            ctl.IsEnabled = state
        Next


        For Each rt As RibbonTabItem In Me.XamRibbon1.Tabs
            ' The tab with KeyTip "G" is left alone. The H, V and C tabs are shown or hidden, and
            ' every other tab stays visible with its groups enabled or disabled.
            If rt.KeyTip <> "G" Then
                If rt.KeyTip = "H" Or rt.KeyTip = "V" Or rt.KeyTip = "C" Then
                    rt.Visibility = vis
                End If

                For Each rg As Infragistics.Windows.Ribbon.RibbonGroup In rt.RibbonGroups
                    rg.IsEnabled = state
                Next
            End If
        Next

        ' Disable Running on New Case
        btnStop.IsEnabled = False
        ToolTipStop.Content = ResourcesXaml.ToolTip_Disabled_Stop
    End Sub

    ''' <summary>
    ''' Turns back on the file, import and recent-file entries that EnableAllMenus(False) disabled,
    ''' so they work with no case open.
    ''' </summary>
    Private Sub EnableSomeSpecialMenus()
        ' Enable some special menus from File tab - New, Open, Exit, and Preference tabs
        btnNew.IsEnabled = True
        btnOpen.IsEnabled = True
        btnExit.IsEnabled = True
        btnImportWizard.IsEnabled = True
        btnPreferences.IsEnabled = True
        btnAbout.IsEnabled = True

        importSources.IsEnabled = True
        importSimulatorReliefValve.IsEnabled = True
        importHysysStream.IsEnabled = True
        importHysysDepressuringUtility.IsEnabled = True
        importText.IsEnabled = True
        importAspenPlus.IsEnabled = True
        importAspenPlusDynamics.IsEnabled = True
        For Each itemObj As Object In applicationMenu.RecentItems
            Dim item As ButtonTool = TryCast(itemObj, ButtonTool)
            If item IsNot Nothing Then
                item.IsEnabled = True
            End If
        Next
    End Sub

#End Region

#Region "Zoom All Tooltip"

    ''' <summary>
    ''' Matches the Zoom All tooltip text to the button's current enabled state.
    ''' </summary>
    Private Sub btnPFDZoomAllEnabledChanged()
        If Me.btnPFDZoomAll.IsEnabled Then
            btnPFDZoomAll_ToolTip.Content = ResourcesXaml.ToolTip_Active_ZoomAll
        Else
            btnPFDZoomAll_ToolTip.Content = ResourcesXaml.ToolTip_Disabled_ZoomAll
        End If
    End Sub

#End Region

#Region "Ribbon Button View Click"
    ''' <summary>
    ''' Runs the command named by the tool that raised the click, checked in order: ButtonTool,
    ''' ToggleButtonTool, MenuToolBase, then a gallery item's Key. Any other source does nothing.
    ''' </summary>
    Private Sub OnButtonToolClick(sender As Object, e As RoutedEventArgs)
        Dim btn As ButtonTool = TryCast(e.OriginalSource, ButtonTool)
        Dim toggleBtn As ToggleButtonTool = TryCast(e.OriginalSource, ToggleButtonTool)
        Dim menuTool As MenuToolBase = TryCast(e.OriginalSource, MenuToolBase)
        Dim gItem As GalleryItem = Nothing
        Dim gItemArgs As GalleryItemEventArgs = TryCast(e, GalleryItemEventArgs)
        If gItemArgs IsNot Nothing Then
            gItem = gItemArgs.Item
        End If
        If btn IsNot Nothing Then
            ExecuteCommand(btn.Id)
        ElseIf toggleBtn IsNot Nothing Then
            ExecuteCommand(toggleBtn.Id)
        ElseIf menuTool IsNot Nothing Then
            ExecuteCommand(menuTool.Id)
        ElseIf gItem IsNot Nothing Then
            ExecuteCommand(gItem.Key)
        End If
    End Sub

#Region "Case Password"
    Private Sub LauncherShow_Click(sender As Object, e As RoutedEventArgs)
        ExecuteCommand("SetPassword")
    End Sub

#End Region

#Region "helper function for menu item"
    ''' <summary>
    ''' Events are unregistered before the old case is closed and registered again only after the
    ''' new case, its combos and its dialogs are set up, so the handlers stay detached during the
    ''' switch. Finally the first visible ribbon tab is selected.
    ''' </summary>
    Private Sub CreateNewCase()
        EnableAllMenus(True)
        SavePhasePropertiesChanged(
            FlarenetApplication.Instance().GetPreferences().ViewPhaseProperties _
                <> Common.en_ViewPhaseProperties.No_View)
        RemoveInvalidInfo(False)
        UnregisterEvents()
        FlarenetApplication.Instance().CloseFile()
        UpdateTitle(FnetResources.Resources.Default_File_Name)
        FlarenetApplication.Instance().CreateNewCase(True)
        InitializeCalculationMode()
        InitializeUnits()
        CalculationModeCheckState(FlarenetApplication.Instance().GetSolver().CalculationMode)
        ShowNewDialog(New DocumentationEditor(True))
        RefreshScenariosTool()
        PrepareEditStatus()

        RegisterEvents()
        Me.contentHost.Ribbon.SelectedTab = Me.contentHost.Ribbon.TabsInView(0)
    End Sub

    Private Sub SaveCurrentStatus()
        ' Stores the shell layout as XAML on the current case; a current case must exist or the
        ' assignment fails.
        Dim wsXaml As String = CType(Me.Application, FlarenetShellApplication).SaveShellSettings()

        FlarenetApplication.Instance().CurrentCase().WorkspaceXaml = wsXaml
    End Sub

    Private Sub GoBackToLastStatus()
        Dim wsXaml As String = String.Empty
        wsXaml = FlarenetApplication.Instance().CurrentCase().WorkspaceXaml

        ' An empty or Nothing layout leaves the workspace as it is. After a restore, the first PFD
        ' screen found is bound to the palette panel again.
        If Not String.IsNullOrEmpty(wsXaml) Then
            CType(Me.Application, FlarenetShellApplication).RestoreShellSettings(wsXaml)
            Dim screen As PFDScreen = DirectCast(FindScreen(
                Function(s) TypeOf s Is PFDScreen), PFDScreen)
            If screen IsNot Nothing Then
                screen.BindToPalettePanel()
            End If
        End If
    End Sub

    Private Sub InitializeCalculationMode()
        ' The enum items are loaded once. Value is refreshed on every call from the current
        ' solver, so each new case shows its own mode.
        If Me.ComboBoxToolCalculationMode.ItemsSource Is Nothing Then
            Me.ComboBoxToolCalculationMode.ItemsSource =
                Common.GetEnumItems(GetType(Common.en_CalculationMode))
            Me.ComboBoxToolCalculationMode.DisplayMemberPath = "Description"
            Me.ComboBoxToolCalculationMode.ValuePath = "Value"
        End If

        Me.ComboBoxToolCalculationMode.Value = FlarenetApplication.Instance() _
                .GetSolver().CalculationMode

    End Sub

    Private Sub InitializeUnits()
        ' Same pattern as the calculation mode combo. The unit value comes from the current case's
        ' preferences, so a case must be open.
        If Me.ComboBoxToolUnits.ItemsSource Is Nothing Then
            Me.ComboBoxToolUnits.ItemsSource = Common.GetEnumItems(GetType(Common.en_Units))
            Me.ComboBoxToolUnits.DisplayMemberPath = "Description"
            Me.ComboBoxToolUnits.ValuePath = "Value"
        End If

        Me.ComboBoxToolUnits.Value = FlarenetApplication.Instance().CurrentCase.Preferences().Units
    End Sub


#End Region


#End Region


End Class
