' Hosts a Windows Forms flowsheet diagram inside a WPF screen and connects it to the ribbon, the
' keyboard, the mouse and the event aggregator. The constructor creates the diagram form before
' anything else, because the MainWindow setter passes the window on to it. It then hooks the
' form's events. OnInitialized fills the ribbon selectors from the preferences and the current
' case, and applies the first saved view port. Ribbon clicks reach ExecuteCommand by button id,
' and aggregator events are subscribed when EventAggregator is injected and removed on close.
' Legend, unit-operation text and print-preview strings are all rebuilt through
' RefreshUnitOperationTextByFlowsheetLabel, and the two shared view port fields are common to
' every instance of the screen.
Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel

Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation
Imports AspenTech.Visualisation.CommonShell.Wpf

Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework
Imports FlarenetInfrastructure

Partial Public Class PFDScreen
    Inherits ScreenContentControl
    Implements IClipboardCommands

#Region "Ribbon Commands"

    ''' <summary>
    ''' Key under which the screen factory finds this screen type; it returns the shared key
    ''' constant and holds no state of its own.
    ''' </summary>
    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PFDScreenKey
        End Get
    End Property
    ''' <summary>
    ''' Label names of the current flowsheet label joined with slashes. RefreshLabelLegend builds it
    ''' and the PrintPreview command passes it to the form.
    ''' </summary>
    Dim LabelTextForPrintPreview As String
    ''' <summary>
    ''' Unit strings for the same labels, in the same order as LabelTextForPrintPreview, joined with
    ''' colons. RefreshLabelLegend builds it too.
    ''' </summary>
    Dim UnitStrForPrintPreview As String
    ''' <summary>
    ''' The hosted diagram form. It is assigned only in the constructor, and almost every handler
    ''' below reads it without a null check.
    ''' </summary>
    Private _Form As PFD.PFDMainForm = Nothing
    ''' <summary>
    ''' Creates and hosts the form, then subscribes to the form's events and to the main window's
    ''' zoom and key events. The form must exist before MainWindow is assigned, because the setter
    ''' writes the window into _Form.ParentWindow.
    ''' </summary>
    Public Sub New()

        Try
            _Form = New PFD.PFDMainForm
            Me.InitializeComponent()
            ' Goes through the MainWindow setter, which also makes the window the form's parent.
            ' DirectCast throws if the application's main window is of another type.
            Me.MainWindow = DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow)
            _Form.BackColor = System.Drawing.Color.White
            _Form.AutoScroll = True

            ' Puts the Windows Forms control into the WPF host element declared in XAML, so this
            ' must follow InitializeComponent.
            Me._formHost.Child = _Form
            ' Clicks feed the annotation font group and the editor request, and zoom changes are
            ' copied into the screen's Zoom. A drag-in opens an editor, and label-type and
            ' pan-mode changes update the ribbon. UnregisterEvents removes the first four of these
            ' again.
            AddHandler _Form.PFDSingleClick, AddressOf OnPFDSingleClick
            AddHandler _Form.PFDDoubleClick, AddressOf OnPFDDoubleClick
            AddHandler _Form.PFDZoomFactorChanged, AddressOf OnPFDZoomChanged
            AddHandler _Form.UnitOperationDraggedIn, AddressOf OnUnitOperationDraggedIn
            AddHandler _Form.DisplayLabelTypeChanged, AddressOf OnLabelTypeChanged
            AddHandler _Form.PanModeChanged, AddressOf OnPanModeChanged
            Me.Header = FnetResources.Resources.Title_PFD

            ' These two combo handlers are attached in code. The results combo writes the
            ' display-label preference and the units combo writes the case unit set.
            AddHandler ComboBoxResult.SelectedItemChanged, AddressOf ComboBoxResults_SelectedItemChanged
            AddHandler ComboBoxUnits.SelectedItemChanged, AddressOf ComboBoxUnits_SelectedItemChanged
            ' The Scroll event binds to the parameterless PFD_ScrollChanged overload through
            ' relaxed delegate conversion. The overload taking two integers is the one the
            ' keyboard handler calls.
            AddHandler _Form.m_PFDManager.AddFlow1.Scroll, AddressOf PFD_ScrollChanged
            AddHandler _Form.m_PFDManager.AddFlow1.MouseWheel, AddressOf PFD_MouseWheel
            AddHandler _Form.m_PFDManager.AddFlow1.MouseUp, AddressOf PFD_MouseUp
            AddHandler _Form.m_PFDManager.AddFlow1.DragDrop, AddressOf PFD_DragDrop

            ' Takes the hosted form out of its container's tab order.
            _Form.TabStop = False
            ' OnClosed removes these five handlers again, so each handler added here needs a
            ' matching RemoveHandler there.
            If MainWindow IsNot Nothing Then
                AddHandler MainWindow.PFDZoomAll, AddressOf OnPFDZoomAll
                AddHandler MainWindow.PFDDragZoom, AddressOf OnPFDDragZoom
                AddHandler MainWindow.PFDZoomIn, AddressOf OnPFDZoomIn
                AddHandler MainWindow.PFDZoomOut, AddressOf OnPFDZoomOut
                ' PreviewKeyUp on the whole window fires for key-ups anywhere in it; MainWindow_KeyUP
                ' skips those typed in a text box. Handled is not set, so the key still reaches the
                ' focused control.
                AddHandler MainWindow.PreviewKeyUp, AddressOf MainWindow_KeyUP
            End If

            ' Points the screen's zoom-to-fit command at ZoomAllCommand, so both the command and
            ' the main window's PFDZoomAll event end in OnPFDZoomAll.
            ZoomToFitCommand = ZoomAllCommand

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Goes through the preferences-edited path. OnPreferencesEdited never reads its argument, so
    ''' Nothing is passed.
    ''' </summary>
    Private Sub OnUnitSetChanged()
        OnPreferencesEdited(Nothing)
    End Sub
    ''' <summary>
    ''' Backing field for ZoomAllCommand. It is created on the first read and reused after that.
    ''' </summary>
    Private _ZoomAllCommand As ICommand

    Public ReadOnly Property ZoomAllCommand() As ICommand
        Get
            If _ZoomAllCommand Is Nothing Then
                ' The command ignores its parameter and runs the same zoom-all as the main window
                ' button.
                _ZoomAllCommand = New FnetUtilities.RelayCommand((Sub(o As Object) Me.OnPFDZoomAll()))
            End If
            Return _ZoomAllCommand
        End Get
    End Property

    ''' <summary>
    ''' Fills the ribbon selectors from the preferences, the solver and the current case, and then
    ''' applies the first view port's zoom, scroll and display label. Each combo gets its
    ''' ItemsSource before its value is set, and ComboBoxViewPort is selected before firstViewPort
    ''' is read from it.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        'Set Print Options
        Me.ComboBoxPrintOptions.ItemsSource = {"All - Single Page", "Selected", "Visible", "All - Tiled"}
        'Unit type
        Dim unitTypeList As ArrayList = New ArrayList(System.Enum.GetValues(GetType(FlarenetFramework.Common.en_Units)))
        ' Two enum members are left out of the unit sets offered in the ribbon.
        unitTypeList.Remove(FlarenetFramework.Common.en_Units.FNET_UNITS_UNDEFINED)
        unitTypeList.Remove(FlarenetFramework.Common.en_Units.FNET_UNITS_FLARE_NET)
        Me.ComboBoxUnits.ItemsSource = unitTypeList
        ' Stop starts disabled. DisablePFDButton enables it when that aggregator event arrives.
        Me.btnStop.IsEnabled = False

        ' These sources are set only if they are still empty. GetEnumItems entries expose
        ' Description and Value, which is why the display and value paths name those two members.
        If Me.ComboBoxToolCalculationMode.ItemsSource Is Nothing Then
            Me.ComboBoxToolCalculationMode.ItemsSource = FlarenetFramework.Common.GetEnumItems(GetType(FlarenetFramework.Common.en_CalculationMode))
            Me.ComboBoxToolCalculationMode.DisplayMemberPath = "Description"
            Me.ComboBoxToolCalculationMode.ValuePath = "Value"
        End If

        If Me.ComboBoxToolScenarios.ItemsSource Is Nothing Then
            Me.ComboBoxToolScenarios.ItemsSource = FlarenetApplication.Instance.GetScenarios()
        End If
        Me.ComboBoxResult.ItemsSource = FlarenetFramework.Common.GetEnumItems(GetType(FlarenetFramework.Common.en_DisplayLabelType))
        Me.ComboBoxResult.DisplayMemberPath = "Description"
        Me.ComboBoxResult.ValuePath = "Value"

        Me.ComboBoxResult.Value = FlarenetApplication.Instance.GetPreferences.DisplayLabel

        ' Adds the ribbon declared in XAML to the base screen's contextual ribbons.
        ContextualRibbons.Add(_ribbon)

        ' Defaults printing to index 0, the single-page option.
        Me.ComboBoxPrintOptions.SelectedItem = "All - Single Page"

        ' Shows the solver's calculation mode, the current scenario and the case unit set as the
        ' ribbon's starting values.
        Me.ComboBoxToolCalculationMode.Value = FlarenetApplication.Instance.GetSolver.CalculationMode
        Me.ComboBoxToolScenarios.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        Me.ComboBoxUnits.SelectedItem = FlarenetApplication.Instance.CurrentCase.Preferences.Units

        'ViewPort Group cannot be blank, present in the preference viewport is at least one
        Me.ComboBoxViewPort.ItemsSource = FlarenetApplication.Instance.GetPreferences().ViewPortsList
        Me.ComboBoxViewPort.DisplayMemberPath = "Name"
        ' The first view is selected by index, so an empty ViewPortsList throws here. The block
        ' below then applies that view's zoom, display label and scroll directly.
        Me.ComboBoxViewPort.SelectedItem = FlarenetApplication.Instance.GetPreferences().ViewPortsList(0)
        Dim firstViewPort As ViewPort = CType(ComboBoxViewPort.SelectedItem, ViewPort)
        If firstViewPort IsNot Nothing Then
            ' Zoom is the base screen property. Its OnZoomChanged override forwards the new value
            ' to the form's ZoomTo.
            Me.Zoom = firstViewPort.ZoomFactor
            FlarenetApplication.Instance.GetPreferences().DisplayLabel = firstViewPort.DisplayLabel
            Me._Form.m_PFDManager.AddFlow1.ScrollPosition = firstViewPort.ScrollPosition
            ' The view port group is bound to the whole list, not to the single selected view.
            ViewPortGroup.DataContext = FlarenetApplication.Instance.GetPreferences().ViewPortsList
        End If
        'Binding the viewport name
        textName.Text = CType(Me.ComboBoxViewPort.SelectedItem, ViewPort).Name

        'Binding currentScreen with palette screen
        BindToPalettePanel()

        ' System fonts sorted by their source name. The trailing Select returns each item
        ' unchanged.
        FontSelector.ItemsSource = System.Windows.Media.Fonts.SystemFontFamilies.OrderBy(Function(item) item.Source).Select(Function(item) item)
        FontSelector.Value = FlarenetApplication.Instance.GetPreferences.PfdFontName
        ' IncreaseSize and DecreaseSize move through this array by index, so its ascending order
        ' is what makes those commands grow and shrink the font.
        FontSizeSelector.ItemsSource = New Single() {8, 9, 10, 11, 12, 14, 16, 18, 20, 22, 24, 26, 28, 36, 48, 72}
        FontSizeSelector.Value = FlarenetApplication.Instance.GetPreferences.PfdFontSize
        ' Nothing is selected yet, so the font group starts at the preference defaults with
        ' annotation editing disabled.
        ResetFontGroup()

        ' The switch-view menu lists the same view port collection. ManageViews refreshes it after
        ' the dialog closes.
        SwitchViewportBtn.ItemsSource = FlarenetApplication.Instance.GetPreferences.ViewPortsList

        'Refresh Current Viewport
        currentViewPort = FlarenetApplication.Instance.GetPreferences.ViewPortsList(0)
        If currentViewPort IsNot Nothing Then
            Me.Zoom = currentViewPort.ZoomFactor
            Me._Form.m_PFDManager.AddFlow1.ScrollPosition = currentViewPort.ScrollPosition
        End If


        ' The flowsheet label combo shows CustomerLabel objects by their LabelName.
        ComboboxFlowsheetLabel.ItemsSource = FlarenetApplication.Instance.GetPreferences.CustomerLabelList
        ComboboxFlowsheetLabel.DisplayMemberPath = "LabelName"

        ' The saved label is preferred when an entry with the same name and units exists;
        ' otherwise the first label in the list is used.
        Dim lastUsedLabel As CustomerLabel = FindLastLabelInList()
        If lastUsedLabel IsNot Nothing Then
            ComboboxFlowsheetLabel.SelectedItem = lastUsedLabel
        End If
        If ComboboxFlowsheetLabel.SelectedItem Is Nothing Then
            ComboboxFlowsheetLabel.SelectedItem = FlarenetApplication.Instance.GetPreferences.CustomerLabelList(0)
        End If
        ' Writes the list entry that is now selected back as SavedLabel.
        If ComboboxFlowsheetLabel.SelectedItem IsNot Nothing Then
            FlarenetApplication.Instance.GetPreferences.SavedLabel = CType(ComboboxFlowsheetLabel.SelectedItem, CustomerLabel)
        End If
    End Sub

    ''' <summary>
    ''' When the palette pane is already open, keeps this screen's palette toggle in step with it.
    ''' Closing the pane and the main window's palette toggle both drive btnModelPalette, and both
    ''' toggles are checked now. With no open palette nothing is wired here; ExecuteCommand attaches
    ''' PaneClosing when it opens the pane.
    ''' </summary>
    Public Sub BindToPalettePanel()
        Dim curWindow As FlarenetMainWindow = DirectCast(Application.Current.MainWindow, FlarenetMainWindow)
        Dim currentScreen As ScreenContentControl = curWindow.FindScreen(Function(s) TypeOf s Is PFDPalettePanel)

        If currentScreen IsNot Nothing Then
            AddHandler currentScreen.Closing, AddressOf PaneClosing
            AddHandler DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow).btnModelPalette.Checked, AddressOf ModelPaletteChecked
            AddHandler DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow).btnModelPalette.Unchecked, AddressOf ModelPaletteUnChecked
            DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow).btnModelPalette.IsChecked = True
            Me.btnModelPalette.IsChecked = True


        End If
    End Sub


    ''' <summary>
    ''' Finds the CustomerLabelList entry whose content equals the saved label: the same name and
    ''' the same unit names in the same order, compared case-sensitively. Example: a saved label A
    ''' with units x, y matches an entry A with x, y, but not one with y, x or with x alone. A unit
    ''' list of Nothing on either side never matches. Returns Nothing when nothing was saved or no
    ''' entry matches.
    ''' </summary>
    Private Function FindLastLabelInList() As CustomerLabel
        Dim lastUsedLabel As CustomerLabel = FlarenetApplication.Instance.GetPreferences.SavedLabel
        If lastUsedLabel Is Nothing Then Return Nothing
        For Each label As CustomerLabel In FlarenetApplication.Instance.GetPreferences.CustomerLabelList
            If String.Compare(label.LabelName, lastUsedLabel.LabelName) = 0 Then
                If label.LabelUnitList IsNot Nothing AndAlso lastUsedLabel.LabelUnitList IsNot Nothing AndAlso label.LabelUnitList.Count = lastUsedLabel.LabelUnitList.Count Then
                    Dim isSame As Boolean = True
                    For i = 0 To label.LabelUnitList.Count - 1
                        If String.Compare(label.LabelUnitList(i), lastUsedLabel.LabelUnitList(i)) <> 0 Then
                            isSame = False
                            Exit For
                        End If
                    Next
                    If isSame Then
                        Return label
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows up to three label names, each with its unit text from the form, in the three legend
    ''' slots. Slots past the end of the list are blanked, so two names leave the third slot empty.
    ''' </summary>
    Private Sub RefreshLabelLegend(ByVal list As ObservableCollection(Of String))
        If list.Count = 0 Then
            Me.contentName1.Content = ""
            Me.contentName2.Content = ""
            Me.contentName3.Content = ""
        ElseIf list.Count = 1 Then
            Me.contentName1.Content = _Form.GetTextLabelWithUnit(list(0))
            Me.contentName2.Content = ""
            Me.contentName3.Content = ""
        ElseIf list.Count = 2 Then
            Me.contentName1.Content = _Form.GetTextLabelWithUnit(list(0))
            Me.contentName2.Content = _Form.GetTextLabelWithUnit(list(1))
            Me.contentName3.Content = ""
        ElseIf list.Count = 3 Then
            Me.contentName1.Content = _Form.GetTextLabelWithUnit(list(0))
            Me.contentName2.Content = _Form.GetTextLabelWithUnit(list(1))
            Me.contentName3.Content = _Form.GetTextLabelWithUnit(list(2))
        End If

        ' The print-preview strings are rebuilt from the list, and an empty list leaves them empty.
        ' Example: names A, B and C give "A/B/C", and their units are joined as "uA:uB:uC".
        LabelTextForPrintPreview = String.Empty
        UnitStrForPrintPreview = String.Empty
        ' An empty label list hides the legend border entirely.
        If list.Count = 0 Then
            Me.legendBorder.Visibility = Visibility.Collapsed
        Else
            Me.legendBorder.Visibility = Visibility.Visible

            Me.legendBorder.Visibility = Visibility.Visible
            For Each labelName As String In list

                If LabelTextForPrintPreview = String.Empty Then
                    LabelTextForPrintPreview = labelName
                Else
                    LabelTextForPrintPreview = LabelTextForPrintPreview & "/" & labelName
                End If
                If UnitStrForPrintPreview = String.Empty Then
                    UnitStrForPrintPreview = _Form.GetUnitStringByLabelName(labelName)
                Else
                    UnitStrForPrintPreview = UnitStrForPrintPreview & ":" & _Form.GetUnitStringByLabelName(labelName)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Records the chosen label's name on currentViewPort and stores the label as SavedLabel, then
    ''' redraws the texts. SelectedIndex is -1 when the selection is cleared, and that case is
    ''' ignored.
    ''' </summary>
    Private Sub ComboboxFlowsheetLabel_SelectedItemChanged(sender As Object, e As EventArgs) Handles ComboboxFlowsheetLabel.SelectedItemChanged

        If Me.ComboboxFlowsheetLabel.SelectedIndex >= 0 Then
            currentViewPort.DisplayCustomLabel = CType(ComboboxFlowsheetLabel.SelectedItem, CustomerLabel).LabelName
            FlarenetApplication.Instance.GetPreferences.SavedLabel = CType(ComboboxFlowsheetLabel.SelectedItem, CustomerLabel)
            RefreshUnitOperationTextByFlowsheetLabel()
        End If
    End Sub
    ''' <summary>
    ''' The single refresh path used by the label, preference, scenario, units, view port and
    ''' dynamic-data handlers. The label is looked up by the combo's index in CustomerLabelList,
    ''' which works because that list is the combo's ItemsSource. The legend is refreshed first,
    ''' then the labelled unit-operation texts, then the texts of operations without a label.
    ''' </summary>
    Private Sub RefreshUnitOperationTextByFlowsheetLabel()
        ' Returns early when the form was never created.
        If _Form Is Nothing Then Return
        If Me.ComboboxFlowsheetLabel.SelectedIndex >= 0 Then

            Dim unitOperationOutput As ObservableCollection(Of String) = FlarenetApplication.Instance.GetPreferences.CustomerLabelList(Me.ComboboxFlowsheetLabel.SelectedIndex).LabelUnitList
            If unitOperationOutput IsNot Nothing Then

                RefreshLabelLegend(unitOperationOutput)
                _Form.RefreshTextForUnitOperationByLabel(unitOperationOutput)
                _Form.RefreshTextForUnitOperationWithoutLabel()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies a font change to the selected annotation only when the name differs, ignoring case.
    ''' OnPFDSingleClick sets this selector from the clicked annotation, and the comparison stops
    ''' that from rewriting the same annotation.
    ''' </summary>
    Private Sub FontSelector_SelectedItemChanged(sender As Object, e As EventArgs) Handles FontSelector.SelectedItemChanged
        If _Form.SelectedAnnotation IsNot Nothing Then

            If (String.Compare(_Form.SelectedAnnotation.PfdFontName, FontSelector.Value.ToString(), True) <> 0) Then
                _Form.SelectedAnnotation.PfdFontName = FontSelector.Value.ToString()
                _Form.m_PFDManager.UpdateAnnotation(_Form.SelectedAnnotation)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A cleared size value is ignored. Otherwise the size is converted to Single and written only
    ''' when it differs, for the same reason as the font handler.
    ''' </summary>
    Private Sub FontSizeSelector_SelectedItemChanged(sender As Object, e As EventArgs) Handles FontSizeSelector.SelectedItemChanged
        If _Form.SelectedAnnotation IsNot Nothing Then

            If FontSizeSelector.Value Is Nothing Then
                Return
            End If
            If _Form.SelectedAnnotation.PfdFontSize <> Convert.ToSingle(FontSizeSelector.Value) Then
                _Form.SelectedAnnotation.PfdFontSize = Convert.ToSingle(FontSizeSelector.Value)
                _Form.m_PFDManager.UpdateAnnotation(_Form.SelectedAnnotation)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies the WPF picker colour into a System.Drawing colour, channel by channel, because that
    ''' is the type the annotation stores.
    ''' </summary>
    Private Sub colorPicker_SelectedColorChanged(sender As Object, e As Infragistics.Controls.Editors.SelectedColorChangedEventArgs)
        If _Form.SelectedAnnotation IsNot Nothing Then
            _Form.SelectedAnnotation.PfdColor = System.Drawing.Color.FromArgb(colorPicker.SelectedColor.Value.A, colorPicker.SelectedColor.Value.R, colorPicker.SelectedColor.Value.G, colorPicker.SelectedColor.Value.B)
            _Form.m_PFDManager.UpdateAnnotation(_Form.SelectedAnnotation)
        End If

    End Sub


    ''' <summary>
    ''' Removes the aggregator subscriptions and form handlers through UnregisterEvents, and removes
    ''' the main window handlers added in the constructor. After that the closed screen no longer
    ''' reacts to zoom keys or published events.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal eventArgs As System.EventArgs)
        MyBase.OnClosed(eventArgs)

        If Me._eventAggregator IsNot Nothing Then
            UnregisterEvents(Me._eventAggregator)
        End If
        If MainWindow IsNot Nothing Then
            RemoveHandler MainWindow.PFDZoomAll, AddressOf OnPFDZoomAll
            RemoveHandler MainWindow.PFDDragZoom, AddressOf OnPFDDragZoom
            RemoveHandler MainWindow.PFDZoomIn, AddressOf OnPFDZoomIn
            RemoveHandler MainWindow.PFDZoomOut, AddressOf OnPFDZoomOut
            RemoveHandler MainWindow.PreviewKeyUp, AddressOf MainWindow_KeyUP
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the main window's palette toggle onto this screen's toggle. ModelPaletteUnChecked
    ''' below does the reverse.
    ''' </summary>
    Private Sub ModelPaletteChecked(sender As Object, e As RoutedEventArgs)
        Me.btnModelPalette.IsChecked = True
    End Sub
    Private Sub ModelPaletteUnChecked(sender As Object, e As RoutedEventArgs)

        Me.btnModelPalette.IsChecked = False
    End Sub
    ''' <summary>
    ''' Getter to retrieve for FormEditor
    ''' </summary>
    Public ReadOnly Property Form() As PFD.PFDMainForm
        Get
            Return _Form
        End Get
    End Property
    ''' <summary>
    ''' Backing field for MainWindow. SolvePFD, StopPFD and the model check dialog use it directly.
    ''' </summary>
    Private _mainWindow As FlarenetMainWindow
    ''' <summary>
    ''' Gets or sets the main window.
    ''' </summary>
    <Dependency()> _
    Public Property MainWindow() As FlarenetMainWindow
        Get
            Return Me._mainWindow
        End Get
        Set(ByVal value As FlarenetMainWindow)
            Me._mainWindow = value
            ' Keeps the form's parent window in step. Editor and dialog owners are taken from
            ' ParentWindow, and this line needs _Form to exist already.
            Me._Form.ParentWindow = Me._mainWindow
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the injected aggregator. The setter below registers and unregisters
    ''' handlers when it changes.
    ''' </summary>
    Private _eventAggregator As IEventAggregator
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return Me._eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Assigning a different aggregator moves the subscriptions from the old one to the new
            ' one. Assigning the same instance again does nothing, so the handlers are not
            ' subscribed to it twice.
            If Me._eventAggregator IsNot value Then
                If Me._eventAggregator IsNot Nothing Then
                    Me.UnregisterEvents(Me._eventAggregator)
                End If
                Me._eventAggregator = value
                If Me._eventAggregator IsNot Nothing Then
                    Me.RegisterEvents(Me._eventAggregator)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reverses RegisterEvents. It also removes four of the form handlers that the constructor
    ''' added, so each Subscribe there needs an Unsubscribe here.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        RemoveHandler _Form.PFDSingleClick, AddressOf OnPFDSingleClick
        RemoveHandler _Form.PFDDoubleClick, AddressOf OnPFDDoubleClick
        RemoveHandler _Form.PFDZoomFactorChanged, AddressOf OnPFDZoomChanged
        RemoveHandler _Form.UnitOperationDraggedIn, AddressOf OnUnitOperationDraggedIn
        aggregator.GetEvent(Of PFDRefreshUnitOperationTextEvent).Unsubscribe(AddressOf Me.OnPFDRefreshUnitOperationText)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf Me.OnPreferencesEdited)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf Me.OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PFDResetValuesOnXYAxisEvent).Unsubscribe(AddressOf Me.OnPFDResetValuesOnXYAxisEvent)
        aggregator.GetEvent(Of PFDAddSourceFromImportEvent).Unsubscribe(AddressOf Me.OnPFDAddSourceFromImportEvent)
        aggregator.GetEvent(Of PFDDeleteSouceFromImportEvent).Unsubscribe(AddressOf Me.OnPFDDeleteSourceFromImportEvent)
        aggregator.GetEvent(Of PFDPaletteButtonMouseDownEvent).Unsubscribe(AddressOf Me.OnPFDPaletteButtonMouseDownEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf Me.OnCurrentScenarioChangeEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf Me.OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of DisablePFDButtonEvent).Unsubscribe(AddressOf Me.DisablePFDButton)
    End Sub
    ''' <summary>
    ''' Subscribes ten handlers. All of them except DisablePFDButton check GetIsPresented before
    ''' acting, either directly or after a dispatcher hop, so a screen that is not shown skips the
    ''' work.
    ''' </summary>
    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of PFDRefreshUnitOperationTextEvent).Subscribe(AddressOf Me.OnPFDRefreshUnitOperationText)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf Me.OnPreferencesEdited)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf Me.OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PFDResetValuesOnXYAxisEvent).Subscribe(AddressOf Me.OnPFDResetValuesOnXYAxisEvent)
        aggregator.GetEvent(Of PFDAddSourceFromImportEvent).Subscribe(AddressOf Me.OnPFDAddSourceFromImportEvent)
        aggregator.GetEvent(Of PFDDeleteSouceFromImportEvent).Subscribe(AddressOf Me.OnPFDDeleteSourceFromImportEvent)
        aggregator.GetEvent(Of PFDPaletteButtonMouseDownEvent).Subscribe(AddressOf Me.OnPFDPaletteButtonMouseDownEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf Me.OnCurrentScenarioChangeEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf Me.OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of DisablePFDButtonEvent).Subscribe(AddressOf Me.DisablePFDButton)
    End Sub
    ''' <summary>
    ''' Puts the run buttons in the running state, with Run disabled and Stop enabled.
    ''' </summary>
    Private Sub DisablePFDButton(args As EventArgs)
        Me.btnRun.IsEnabled = False
        Me.btnStop.IsEnabled = True
    End Sub
    Private Sub OnPFDRefreshUnitOperationText(ByVal args As PFDRefreshUnitOperationTextEventArgs)
        If Me.GetIsPresented() Then
            RefreshUnitOperationTextByFlowsheetLabel()
        End If
    End Sub

    Private Sub OnCurrentScenarioChangeEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If Me.GetIsPresented Then

            RefreshUnitOperationTextByFlowsheetLabel()

        End If

    End Sub
    ''' <summary>
    ''' Pushes the edited preferences into the form first, then rebuilds the legend and the label
    ''' texts.
    ''' </summary>
    Private Sub OnPreferencesEdited(ByVal args As PreferencesEditedEventArgs)
        If Me.GetIsPresented() Then
            _Form.RefreshPFDFromPreferences(FlarenetApplication.Instance.GetPreferences)
            RefreshUnitOperationTextByFlowsheetLabel()
        End If
    End Sub
    ''' <summary>
    ''' Replays node changes published by an editor onto this diagram. An event whose Editor is this
    ''' screen's own form is skipped. Only Updated also refreshes the label texts.
    ''' </summary>
    Private Sub OnNodeUpdatedFromEditorEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        If Me.GetIsPresented() AndAlso args.Editor IsNot Form Then
            Select Case args.Operation
                Case NodeEditOperation.Added
                    For Each node As UnitOperationBase In args.Nodes
                        Form.DrawUnitOperation(node, True)
                    Next
                Case NodeEditOperation.Updated
                    For Each node As UnitOperationBase In args.Nodes
                        Form.UpdateNodeForUnitOperation(node, EventAggregator)
                    Next
                    RefreshUnitOperationTextByFlowsheetLabel()
                Case NodeEditOperation.Deleted
                    For Each node As UnitOperationBase In args.Nodes
                        Form.DeleteNodeForUnitOperation(node)
                    Next
            End Select
        End If
    End Sub

    Public Sub OnPFDResetValuesOnXYAxisEvent(ByVal args As PFDResetValuesOnXYAxisEventArgs)

        If Me.GetIsPresented() Then
            Form.ResetValuesOnXYAxis()
        End If
    End Sub
    ''' <summary>
    ''' Wraps the imported source's type and icon in a drag item and adds it to the diagram under
    ''' the name from the event.
    ''' </summary>
    Public Sub OnPFDAddSourceFromImportEvent(ByVal args As PFDAddSourceFromImportEventArgs)
        If Me.GetIsPresented() Then
            Form.AddSourceFromImportSource(args.Name, New PFD.DragItem(args.DragDataType, args.DragDataIcon, 0))
        End If
    End Sub
    Public Sub OnPFDDeleteSourceFromImportEvent(ByVal args As PFDDeleteSouceFromImportEventArgs)
        If Me.GetIsPresented() Then
            Form.DeleteSourceFromImportSource(args.UO)
        End If

    End Sub
    ''' <summary>
    ''' Starts a palette drag on the form when a palette button is pressed while this screen is
    ''' shown.
    ''' </summary>
    Public Sub OnPFDPaletteButtonMouseDownEvent(ByVal args As PFDPaletteButtonMouseDownEventArgs)
        If Me.GetIsPresented() Then
            Form.OnButtonToolboxMouseDown(args.DragItem)

        End If
    End Sub
    ''' <summary>
    ''' BeginInvoke returns at once and queues the refresh on this control's dispatcher at
    ''' ApplicationIdle priority, after pending input and layout work. The presented check is made
    ''' only when the queued call runs.
    ''' </summary>
    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)

        Me.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshUnitOperationTextIfShown), Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub


#Region "Clipboard Commands"
    ''' <summary>
    ''' Deletes only when the copy reports success, so a failed copy leaves the selection in place.
    ''' </summary>
    Public Sub Cut() Implements IClipboardCommands.Cut
        If Form.CopyObjects() Then Form.DeleteObjects()
    End Sub
    Public Sub Copy() Implements IClipboardCommands.Copy
        Form.CopyObjects()
    End Sub
    ''' <summary>
    ''' Dynamic mode refuses a paste with a message. Otherwise the form decides whether the
    ''' clipboard content can be pasted.
    ''' </summary>
    Public Sub Paste() Implements IClipboardCommands.Paste
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
            Return
        End If
        If Form.CanPasteObjects() Then Form.PasteObjects()
    End Sub
#End Region

#End Region
    ''' <summary>
    ''' Restores the font controls to the preference defaults and disables annotation editing. It
    ''' runs when a click misses every annotation and after InsertAnnotation.
    ''' </summary>
    Private Sub ResetFontGroup()
        Me.EditAnnotation.IsEnabled = False
        Me.FontSelector.Value = FlarenetApplication.Instance.GetPreferences.PfdFontName
        Me.FontSizeSelector.Value = FlarenetApplication.Instance.GetPreferences.PfdFontSize
        Me.Bold.IsChecked = False
        Me.Italic.IsChecked = False
        Me.Underline.IsChecked = False
        ' Converts the preference's System.Drawing colour into a WPF colour, channel by channel,
        ' for the picker.
        Me.colorPicker.SelectedColor = System.Windows.Media.Color.FromArgb(FlarenetApplication.Instance.GetPreferences.PfdFontColor.A, FlarenetApplication.Instance.GetPreferences.PfdFontColor.R, FlarenetApplication.Instance.GetPreferences.PfdFontColor.G, FlarenetApplication.Instance.GetPreferences.PfdFontColor.B)
    End Sub
    ''' <summary>
    ''' Loads the clicked annotation's font, size, colour and style into the ribbon for editing.
    ''' Each style bit is tested on its own; for example, Bold Or Underline checks Bold and
    ''' Underline and clears Italic.
    ''' </summary>
    Private Sub OnPFDSingleClick(ByVal clickedAnnotation As Annotation, ByVal isClickOnAnno As Boolean)
        If Not isClickOnAnno Then
            ResetFontGroup()
            Return
        End If
        Me.EditAnnotation.IsEnabled = True
        Me.FontSelector.Value = clickedAnnotation.PfdFontName
        Me.FontSizeSelector.Value = clickedAnnotation.PfdFontSize
        Me.colorPicker.SelectedColor = System.Windows.Media.Color.FromArgb(clickedAnnotation.PfdColor.A, clickedAnnotation.PfdColor.R, clickedAnnotation.PfdColor.G, clickedAnnotation.PfdColor.B)
        If (clickedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Bold) = System.Drawing.FontStyle.Bold Then
            Me.Bold.IsChecked = True
        Else
            Me.Bold.IsChecked = False
        End If

        If (clickedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Italic) = System.Drawing.FontStyle.Italic Then
            Me.Italic.IsChecked = True
        Else
            Me.Italic.IsChecked = False
        End If

        If (clickedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Underline) = System.Drawing.FontStyle.Underline Then
            Me.Underline.IsChecked = True
        Else
            Me.Underline.IsChecked = False
        End If

    End Sub

    ''' <summary>
    ''' Publishes a request to show the editor for the double-clicked operations. The screen itself
    ''' opens no window here.
    ''' </summary>
    Private Sub OnPFDDoubleClick(ByVal operations As List(Of UnitOperationBase))
        Dim args As New ShowUnitOperationsEditorEventArgs()

        args.Operations = operations
        Me.EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent).Publish(args)
    End Sub

#Region "Zoom In Application"
    ''' <summary>
    ''' Initializes the screen i.e. connect the screen to its model.
    ''' </summary>
    ''' <param name="container"></param>
    ''' <param name="screenSubject"></param>
    ''' <param name="screenState"></param>
    Public Overrides Sub InitializeScreen(ByVal container As IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)

        ' Runs the base initialisation, then zooms the form to exactly 1 when the restored state
        ' holds a zoom of 1.
        MyBase.InitializeScreen(container, screenSubject, screenState)

        If screenState IsNot Nothing AndAlso screenState.Zoom = 1.0R Then
            Me._Form.ZoomTo(1.0R)
        End If
    End Sub
    Protected Overrides Sub OnZoomChanged(ByVal oldValue As Double, ByVal newValue As Double)
        ' Every change to the screen's Zoom reaches the form through this override. The old value
        ' is not used.
        _Form.ZoomTo(newValue)
    End Sub
    ''' <summary>
    ''' Target of the diagram's Scroll event, attached in the constructor.
    ''' </summary>
    Private Sub PFD_ScrollChanged()

    End Sub
    Private Sub OnPFDZoomChanged(ByVal newZoomFactor As Double)
        ' Copies a zoom made by the form itself into the screen's Zoom, which passes the same
        ' factor back through OnZoomChanged.
        Me.Zoom = newZoomFactor

    End Sub

    ''' <summary>
    ''' Opens the editor for the first dropped operation and reports through result whether the drop
    ''' stands. The editor type is found by reflection in the assembly holding the WpfDialogs types:
    ''' a class named Abc looks for WpfDialogs.AbcEditor. With no matching type, result is True.
    ''' Otherwise result is True only if the dialog returns True. An empty list leaves result as the
    ''' caller set it.
    ''' </summary>
    Private Sub OnUnitOperationDraggedIn(ByVal operations As List(Of UnitOperationBase), ByRef result As Boolean)
        'Reset UnitOperation flowsheetdisplay Text
        If (operations.Count > 0) Then
            Dim uo As UnitOperationBase
            uo = operations(0)
            Dim typeName As String = "WpfDialogs." & uo.[GetType]().Name & "Editor"
            ' SingleOrDefault gives Nothing when no type has that full name and throws when more
            ' than one does.
            Dim editorType As Type = System.Reflection.Assembly.GetAssembly(GetType(WpfDialogs.FlarenetEditBox)).GetTypes().SingleOrDefault(Function(et) et.FullName = typeName)
            Dim editor As WpfDialogs.FormEditorBase = Nothing
            If editorType IsNot Nothing Then
                ' The editor's constructor receives the whole list of operations as its single
                ' argument.
                editor = DirectCast([Activator].CreateInstance(editorType, operations), WpfDialogs.FormEditorBase)
            End If
            If editor IsNot Nothing Then
                ' The editor's updates are republished through NodeUpdatedFromEditor while the
                ' dialog is open.
                AddHandler editor.NodeUpdated, AddressOf Me.NodeUpdatedFromEditor
                editor.Title = uo.GetTypeDisplayName() + " Editor"
                editor.Owner = Me._Form.ParentWindow
                editor.WindowStartupLocation = WindowStartupLocation.CenterOwner
                editor.EnableOkWhenInit = True
            End If
            ' OrElse keeps ShowDialog from running when there is no editor. A dialog result of
            ' Nothing or False counts as a rejected drop.
            If editor Is Nothing OrElse editor.ShowDialog.GetValueOrDefault() Then
                result = True
            Else
                result = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Republishes an editor's changed nodes as an Updated event, with the editor as its Editor.
    ''' </summary>
    Private Sub NodeUpdatedFromEditor(ByVal sender As Object, ByVal nodes As List(Of UnitOperationBase))
        Dim args As New NodeUpdatedFromEditorEventArgs()

        args.Editor = sender
        args.Nodes = nodes
        args.Operation = NodeEditOperation.Updated
        Me.EventAggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Publish(args)
    End Sub
    ''' <summary>
    ''' Steps the form's zoom in. If items are selected, it then scrolls so that the selection is
    ''' centred at the new zoom.
    ''' </summary>
    Private Sub OnPFDZoomIn()
        If Form IsNot Nothing Then
            Form.Zooming(False)
            If Form.m_PFDManager.AddFlow1.SelectedItems.Count > 0 Then
                ZoomSelectedItems(Form.m_PFDManager.AddFlow1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same as OnPFDZoomIn, stepping the zoom out instead.
    ''' </summary>
    Private Sub OnPFDZoomOut()
        If Form IsNot Nothing Then
            Form.Zooming(True)
            If Form.m_PFDManager.AddFlow1.SelectedItems.Count > 0 Then
                ZoomSelectedItems(Form.m_PFDManager.AddFlow1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hides the scrollbars while the selection is centred and shows both of them again afterwards.
    ''' </summary>
    Private Sub ZoomSelectedItems(ByVal currentAddFlow As Lassalle.Flow.AddFlow)
        If Form.m_PFDManager.AddFlow1.SelectedItems.Count > 0 Then
            currentAddFlow.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.None
            CenterSelectedItems(currentAddFlow, Form.m_PFDManager.ZoomFactor)
            currentAddFlow.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.Both
        End If
    End Sub
    ''' <summary>
    ''' Scrolls so that the bounding box of the selected nodes, or of all nodes when selectAllNodes
    ''' is set, sits in the middle of the control at zoomFactor. It first scrolls the top-left node
    ''' into view with a 10-unit margin, then reads back the actual offset and shifts by the gap
    ''' between the box centre and the control centre. Links are ignored, and with no nodes nothing
    ''' moves.
    ''' </summary>
    Private Sub CenterSelectedItems(ByVal currentAddFlow As Lassalle.Flow.AddFlow, ByVal zoomFactor As Double, Optional ByVal selectAllNodes As Boolean = False)
        Try
            Dim borderNodes As List(Of Lassalle.Flow.Node) = GetBorderNodes(currentAddFlow, selectAllNodes)
            If borderNodes.Count() = 0 Then
                If selectAllNodes = False Then
                    Exit Sub
                End If
            Else
                ' borderNodes comes back ordered left, top, right, bottom.
                Dim leftNode As Lassalle.Flow.Node = borderNodes(0)
                Dim topNode As Lassalle.Flow.Node = borderNodes(1)
                Dim rightNode As Lassalle.Flow.Node = borderNodes(2)
                Dim bottomNode As Lassalle.Flow.Node = borderNodes(3)
                Dim horizontalMaximum As Integer = currentAddFlow.HorizontalScroll.Maximum
                Dim verticalMaximum As Integer = currentAddFlow.VerticalScroll.Maximum


                ' Scroll range beyond one control width or height, in scroll units.
                Dim horizontalMaximumMinusWidth As Integer = horizontalMaximum - currentAddFlow.Width
                Dim verticalMaximumMinusHeight As Integer = verticalMaximum - currentAddFlow.Height
                ' How far the zoomed diagram extends past the control, in pixels.
                Dim differenceX As Double = currentAddFlow.GetDiagramSize().Width * zoomFactor - currentAddFlow.Width
                Dim differenceY As Double = currentAddFlow.GetDiagramSize().Height * zoomFactor - currentAddFlow.Height
                ' The step is diagram pixels per scroll unit. Example: a diagram 2000 wide at zoom
                ' 1 in an 800-wide control with HorizontalScroll.Maximum 1400 gives (2000 - 800) /
                ' (1400 - 800) = 2. A left node at X 1000 then maps to scroll 500, and the 10-unit
                ' margin makes it 490. With no scroll range the step stays 1, one pixel a unit.
                Dim scrollBarStepX As Double = 1
                If horizontalMaximumMinusWidth <> 0 Then scrollBarStepX = differenceX / horizontalMaximumMinusWidth

                Dim scrollBarStepY As Double = 1
                If verticalMaximumMinusHeight <> 0 Then
                    scrollBarStepY = differenceY / verticalMaximumMinusHeight

                End If

                Dim nodeOffsetX As Integer
                Dim nodeOffsetY As Integer
                ' Starts from the origin, so the additions below are absolute scroll positions.
                currentAddFlow.ScrollPosition = New System.Drawing.Point(0, 0)

                ' An axis whose scrollbar is not visible stays at position 0 in this step.
                If currentAddFlow.HorizontalScroll.Visible Then
                    Dim scrollPosX As Integer = currentAddFlow.ScrollPosition.X
                    scrollPosX += leftNode.Location.X * zoomFactor / scrollBarStepX
                    currentAddFlow.ScrollPosition = New System.Drawing.Point(scrollPosX - 10, currentAddFlow.ScrollPosition.Y)

                End If

                If currentAddFlow.VerticalScroll.Visible Then
                    Dim scrollPosY As Integer = currentAddFlow.ScrollPosition.Y
                    ' Guards the division, because scrollBarStepY is 0 when the zoomed diagram
                    ' height equals the control height exactly.
                    If scrollBarStepY <> 0 Then
                        scrollPosY += topNode.Location.Y * zoomFactor / scrollBarStepY
                    Else
                        scrollPosY += topNode.Location.Y * zoomFactor
                    End If
                    currentAddFlow.ScrollPosition = New System.Drawing.Point(currentAddFlow.ScrollPosition.X, scrollPosY - 10)
                End If

                ' Converts the scroll values the control actually holds back into pixels, instead
                ' of using the requested values.
                nodeOffsetX = CInt(currentAddFlow.HorizontalScroll.Value * scrollBarStepX)
                nodeOffsetY = CInt(currentAddFlow.VerticalScroll.Value * scrollBarStepY)

                'this is the move value that make the node at the center
                nodeOffsetX = CInt(currentAddFlow.Width / 2 - ((rightNode.Location.X + rightNode.Rect.Width - leftNode.Location.X) * zoomFactor / 2 + leftNode.Location.X * zoomFactor - nodeOffsetX))

                nodeOffsetY = CInt(currentAddFlow.Height / 2 - ((bottomNode.Location.Y + bottomNode.Rect.Height - topNode.Location.Y) * zoomFactor / 2 + (topNode.Location.Y) * zoomFactor - nodeOffsetY))
                ' Example at step 1, zoom 1 and width 800: a box from X 1000 to 1200, after the
                ' first scroll to 990, has its centre at 110 on screen. That gives nodeOffsetX =
                ' 400 - 110 = 290, and the final scroll of 990 - 290 = 700 puts the centre at 1100
                ' - 700 = 400.
                currentAddFlow.ScrollPosition = New System.Drawing.Point(CInt(currentAddFlow.HorizontalScroll.Value - nodeOffsetX / scrollBarStepX), CInt(currentAddFlow.VerticalScroll.Value - nodeOffsetY / scrollBarStepY))
                ' Tells the manager that the view moved, as the keyboard, wheel and drop paths
                ' also do.
                Form.m_PFDManager.ScrollChanged()
            End If


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' We want this function to be used both in multi-zoom feature and Zoom All feature>>>So we need to find some different logic 
    ''' </summary>
    Private Function GetBorderNodes(ByVal currentAddFlow As Lassalle.Flow.AddFlow, Optional ByVal SelectAllNodes As Boolean = False) As List(Of Lassalle.Flow.Node)
        ' Returns [leftmost, topmost, rightmost, lowest], judged by each node's Location, and
        ' skips links. The list is empty when the collection holds no node. Because the tests use
        ' <= and >=, a tie goes to the later node. Example: nodes at (10,50), (40,5) and (30,90)
        ' give left (10,50), top (40,5), right (40,5) and bottom (30,90).
        Dim collectionNodeInAddFlow As ICollection
        If SelectAllNodes = False Then
            collectionNodeInAddFlow = currentAddFlow.SelectedItems
        Else
            collectionNodeInAddFlow = currentAddFlow.Nodes
        End If
        Dim BorderNodes As New List(Of Lassalle.Flow.Node)
        Dim topestNode As Lassalle.Flow.Node, rightestNode As Lassalle.Flow.Node, mostLeftNode As Lassalle.Flow.Node, mostLowerNode As Lassalle.Flow.Node
        If collectionNodeInAddFlow.Count() > 0 Then
            Dim selectedNodeIndex As Integer = 0
            ' Seeds all four extremes with the first item that is a node. If every item is a link,
            ' the empty list is returned.
            While True

                If TypeOf collectionNodeInAddFlow(selectedNodeIndex) Is Lassalle.Flow.Node Then
                    Dim selectedNode As Lassalle.Flow.Node = collectionNodeInAddFlow(selectedNodeIndex)
                    topestNode = selectedNode
                    rightestNode = selectedNode
                    mostLeftNode = selectedNode
                    mostLowerNode = selectedNode
                    Exit While
                End If
                selectedNodeIndex += 1
                If selectedNodeIndex = collectionNodeInAddFlow.Count Then
                    Return BorderNodes ' All selected node is Link -> and we break off it
                End If

            End While
            For Each selectedNode As Lassalle.Flow.Item In collectionNodeInAddFlow
                If TypeOf selectedNode Is Lassalle.Flow.Node Then
                    Dim selectedChildNode As Lassalle.Flow.Node = selectedNode
                    If selectedChildNode.Location.X >= rightestNode.Location.X Then
                        rightestNode = selectedNode
                    End If
                    If selectedChildNode.Location.X <= mostLeftNode.Location.X Then
                        mostLeftNode = selectedNode
                    End If
                    If selectedChildNode.Location.Y <= topestNode.Location.Y Then
                        topestNode = selectedNode
                    End If
                    If selectedChildNode.Location.Y >= mostLowerNode.Location.Y Then
                        mostLowerNode = selectedNode
                    End If

                End If
            Next
        Else
            Return BorderNodes
        End If
        BorderNodes.Add(mostLeftNode)
        BorderNodes.Add(topestNode)
        BorderNodes.Add(rightestNode)
        BorderNodes.Add(mostLowerNode)

        Return BorderNodes
    End Function
    ''' <summary>
    ''' Passes the main window's drag-zoom toggle state to the form and turns pan mode off when it
    ''' is on. PFD_MouseUp clears the toggle again.
    ''' </summary>
    Private Sub OnPFDDragZoom()
        If Form IsNot Nothing Then
            Form.DragZoomClick(Me.MainWindow.btnDragZoom.IsChecked)
            If (Me.PanMode.IsChecked) Then Me.PanMode.IsChecked = False
        End If
    End Sub
    ''' <summary>
    ''' Width and height of the box around all nodes at zoom 1, from the left and top edges to the
    ''' far edges of the rightmost and lowest nodes. Example: a left node at X 100 and a rightmost
    ''' node at X 500 that is 60 wide give a width of 460. An empty diagram gives 0 by 0.
    ''' </summary>
    Private Function GetUsedSize() As System.Windows.Size
        Dim borderNodes As List(Of Lassalle.Flow.Node) = GetBorderNodes(Form.m_PFDManager.AddFlow1, True)
        Dim desiredSize As New System.Windows.Size()

        If borderNodes.Count = 0 Then
            Return desiredSize
        Else
            ' The size spans from the leftmost/topmost node's location to the far edge of the
            ' rightmost/lowest node.
            desiredSize.Width = borderNodes(2).Location.X + borderNodes(2).Rect.Width - borderNodes(0).Location.X
            desiredSize.Height = borderNodes(3).Location.Y + borderNodes(3).Rect.Height - borderNodes(1).Location.Y
            Return desiredSize
        End If

    End Function
    ''' <summary>
    ''' Picks the largest zoom at which the whole node box fits in both directions, then centres all
    ''' nodes. Example: a control of 800 by 600 and a used size of 1600 by 600 give min(0.5, 1) =
    ''' 0.5.
    ''' </summary>
    Private Sub OnPFDZoomAll()
        If Form IsNot Nothing Then
            Form.m_PFDManager.AddFlow1.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.None
            'Zoom value base on width and height proportion of real diagram 
            Dim addFlowWidth As Integer = Form.m_PFDManager.AddFlow1.Width
            Dim addFlowHeight As Integer = Form.m_PFDManager.AddFlow1.Height
            Dim usedSize As System.Windows.Size = GetUsedSize()
            ' An empty diagram gives a zero size, and the zoom is left unchanged.
            If usedSize.Height = 0 AndAlso usedSize.Width = 0 Then
                'It means there is no nodes in model, so do not need to zoom all 

            Else
                ' Sets the manager's ZoomFactor directly, not the screen's Zoom property.
                Form.m_PFDManager.ZoomFactor = Math.Min(addFlowWidth / usedSize.Width, addFlowHeight / usedSize.Height)
                'Reset ScrollPosition
                CenterSelectedItems(Form.m_PFDManager.AddFlow1, Form.m_PFDManager.ZoomFactor, True)

                Form.m_PFDManager.AddFlow1.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.Both
            End If
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Routed click handler for the ribbon. Plain buttons and toggle buttons both dispatch their Id
    ''' to ExecuteCommand, and any other source is ignored.
    ''' </summary>
    Private Sub OnButtonToolClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim button As Infragistics.Windows.Ribbon.ButtonTool = TryCast(e.OriginalSource, Infragistics.Windows.Ribbon.ButtonTool)
        Dim toggleButton As Infragistics.Windows.Ribbon.ToggleButtonTool = TryCast(e.OriginalSource, Infragistics.Windows.Ribbon.ToggleButtonTool)
        If button IsNot Nothing Then
            ExecuteCommand(button.Id)
        ElseIf toggleButton IsNot Nothing Then
            ExecuteCommand(toggleButton.Id)
        End If
    End Sub


    ''' <summary>
    ''' Unchecks both palette toggles when the closing pane is the palette.
    ''' </summary>
    Public Sub PaneClosing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If TypeOf sender Is PFDPalettePanel Then
            DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow).btnModelPalette.IsChecked = False
            Me.btnModelPalette.IsChecked = False
        End If

    End Sub
    ''' <summary>
    ''' Sends ribbon command ids to the form, the main window or a dialog. An unknown id does
    ''' nothing, and no command runs when the form was not created.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal command As String)
        Dim frm As PFD.PFDMainForm = Me.Form
        If frm IsNot Nothing Then


            Select Case command
                ' Toggles the palette pane. When no pane is open it opens one, checks both toggles
                ' and attaches PaneClosing to the pane it finds again. When a pane is open it
                ' closes that pane.
                Case "PFDToolbox", "ModelPalette"
                    Dim curWindow As FlarenetMainWindow = DirectCast(Application.Current.MainWindow, FlarenetMainWindow)
                    Dim currentScreen As ScreenContentControl = curWindow.FindScreen(Function(s) TypeOf s Is PFDPalettePanel)

                    If currentScreen Is Nothing Then

                        FlarenetPaneNames.ShowPFDPalettePane(EventAggregator)
                        Me.btnModelPalette.IsChecked = True
                        DirectCast(System.Windows.Application.Current.MainWindow, FlarenetMainWindow).btnModelPalette.IsChecked = True
                        Dim flarenetOuterWindow As FlarenetMainWindow = DirectCast(Application.Current.MainWindow, FlarenetMainWindow)

                        currentScreen = flarenetOuterWindow.FindScreen(Function(s) TypeOf s Is PFDPalettePanel)
                        AddHandler currentScreen.Closing, AddressOf PaneClosing
                    Else
                        Dim previewScreen As FlarenetMainWindow = CType(Application.Current.MainWindow, FlarenetMainWindow)
                        previewScreen.CloseScreen(currentScreen)
                    End If

                Case "PrintPreview"
                    ' SelectedIndex follows the print-option order set in OnInitialized. The label
                    ' and unit strings are those built by the last RefreshLabelLegend.
                    frm.PrintPreview(Me.ComboBoxPrintOptions.SelectedIndex, LabelTextForPrintPreview, UnitStrForPrintPreview)

                Case "SaveImage"
                    frm.SaveImage()

                Case "CopyImage"
                    frm.CopyImage(Me.ComboBoxPrintOptions.SelectedIndex)

                Case "ToggleGridDisplay"
                    ' The form's ToggleGridDisplay result picks the on or off icon. Snap below
                    ' uses the same pattern.
                    If frm.ToggleGridDisplay Then
                        Me.ToggleGridDisplay.LargeImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/GridDisplayOn.ico"))
                    Else
                        Me.ToggleGridDisplay.LargeImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/GridDisplayOff.ico"))
                    End If
                Case "Coarser"
                    ' A False result from Coarser disables the Coarser button, and Finer is
                    ' re-enabled in every case. The Finer branch below is the mirror image.
                    If frm.Coarser = False Then
                        Me.Coarser.IsEnabled = False
                    End If
                    Me.Finer.IsEnabled = True
                Case "Finer"
                    If frm.Finer = False Then
                        Me.Finer.IsEnabled = False
                    End If
                    Me.Coarser.IsEnabled = True

                Case "Snap"
                    If frm.Snap Then
                        Me.Snap.LargeImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/SnapToGridOn.ico"))
                    Else
                        Me.Snap.LargeImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/SnapToGridOff.ico"))
                    End If

                ' These ribbon zoom buttons call the form directly, without the selection centring
                ' used by the main window and keyboard zoom path.
                Case "ZoomInView"
                    frm.Zooming(False)
                Case "ZoomOutView"
                    frm.Zooming(True)
                Case "DragZoomView"
                    frm.DragZoomClick(Me.ZoomSelectionButton.IsChecked)
                Case "ZoomAllView"
                    frm.ZoomAllClick()
                Case "RotateClockwise"
                    ' Rotating and flipping run only when a node is selected. The flips below
                    ' check the same thing.
                    If frm.HasNodeSelected Then
                        frm.RotateClockwise()
                    End If
                Case "FlipVertical"
                    If frm.HasNodeSelected Then
                        frm.FlipVertical()
                    End If
                Case "FlipHorizontal"
                    If frm.HasNodeSelected Then
                        frm.FlipHorizontal()
                    End If
                Case "RouteOrthogonal"
                    frm.RouteOrthogonal()
                ' Pan mode and arrange-connect are kept apart: choosing one unchecks the other
                ' before the form is told. ArrangeConnect receives the negation of its toggle, so
                ' after the toggle is unchecked the form is passed True.
                Case "PanMode"
                    Me.ArrangeConnect.IsChecked = False
                    frm.ArrangeConnect(Not Me.ArrangeConnect.IsChecked)
                    frm.PanModeClick(Me.PanMode.IsChecked)
                Case "ArrangeConnect"
                    Me.PanMode.IsChecked = False
                    frm.PanModeClick(Me.PanMode.IsChecked)
                    frm.ArrangeConnect(Not Me.ArrangeConnect.IsChecked)
                Case "AddAnnotation"
                    ' Opens the annotation form with a default annotation. InsertAnnotation also
                    ' passes True as the second argument, while EditAnnotation passes False.
                    Dim newAnnotation As New Annotation()

                    frm.ShowAnnotationForm(newAnnotation, True)

                Case "InsertAnnotation"

                    ' Clears the diagram and annotation selection first. As a result, the font
                    ' handlers that ResetFontGroup sets off afterwards find no selected annotation
                    ' and restyle nothing.
                    frm.m_PFDManager.AddFlow1.SelectedItem = Nothing
                    frm.SelectedAnnotation = Nothing
                    Me.EditAnnotation.IsEnabled = False
                    Dim newAnnotation As New Annotation()

                    ' The new annotation takes its colour, font, size and style from the ribbon.
                    ' Bold replaces the style value, and Italic and Underline are ORed into it, so
                    ' Bold and Underline checked gives Bold Or Underline.
                    newAnnotation.PfdColor = System.Drawing.Color.FromArgb(Me.colorPicker.SelectedColor.Value.A, _
                                                                            Me.colorPicker.SelectedColor.Value.R, _
                                                                            Me.colorPicker.SelectedColor.Value.G, _
                                                                            Me.colorPicker.SelectedColor.Value.B)

                    newAnnotation.PfdFontName = FontSelector.Value.ToString()
                    newAnnotation.PfdFontSize = Convert.ToSingle(FontSizeSelector.Value)
                    If Bold.IsChecked.GetValueOrDefault() Then
                        newAnnotation.PfdFontStyle = System.Drawing.FontStyle.Bold
                    End If

                    If Italic.IsChecked.GetValueOrDefault() Then
                        newAnnotation.PfdFontStyle = newAnnotation.PfdFontStyle Or System.Drawing.FontStyle.Italic
                    End If

                    If Underline.IsChecked.GetValueOrDefault() Then
                        newAnnotation.PfdFontStyle = newAnnotation.PfdFontStyle Or System.Drawing.FontStyle.Underline
                    End If
                    frm.ShowAnnotationForm(newAnnotation, True)
                    ResetFontGroup()

                ' Same behaviour as the Cut, Copy and Paste methods of IClipboardCommands above.
                Case "Cut"
                    If Form.CopyObjects Then Form.DeleteObjects()

                Case "Copy"
                    Form.CopyObjects()

                Case "Paste"
                    If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
                        MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
                        Return
                    End If
                    If Form.CanPasteObjects Then Form.PasteObjects()

                Case "SolvePFD"
                    ' A run in Design or Debottleneck mode first asks for confirmation, and
                    ' answering No ends the command.
                    If FlarenetApplication.Instance.GetSolver.CalculationMode = FlarenetFramework.Common.en_CalculationMode.Debottleneck _
                       Or FlarenetFramework.FlarenetApplication.Instance.GetSolver.CalculationMode = FlarenetFramework.Common.en_CalculationMode.Design Then
                        If System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_RunCase_DesignAndDebottleneckMode + vbCrLf + FnetResources.ResourcesMessage.Message_CalculationAgain_Confirmation_Part2, FnetResources.Resources.Wizard_NorneRex, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.No Then
                            Exit Sub
                        End If
                    End If
                    ' A dynamic case starts the dynamic run and updates the status label. Any
                    ' other case runs a normal solve.
                    If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
                        Me._mainWindow.DynamicRun()
                        Me._mainWindow.ChangeStatusLabelClickRun()
                    Else

                        Me._mainWindow.Solve(False)
                    End If
                Case "StopPFD"
                    ' Stops the dynamic run or aborts the solve, matching the two branches of
                    ' SolvePFD.
                    If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
                        Me._mainWindow.DynamicStop()
                        Me._mainWindow.ChangeStatusLabelClickStop()
                    Else

                        Me._mainWindow.Abort()
                    End If
                Case "ModelCheckPFD"
                    ' Shows the model check modally, centred on the main window.
                    Dim modelCheckDialog As Window = New WpfDialogs.ModelCheck
                    modelCheckDialog.Owner = Me._mainWindow
                    modelCheckDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    modelCheckDialog.ShowDialog()

                Case "AddViewPort"
                    'Create a new ViewPort and it is empty ViewPort
                    Dim viewportName As String = GenerateViewPortName()
                    Dim viewPortZoom As Double = Double.NaN
                    Dim scrollX As Integer = 0
                    Dim scrollY As Integer = 0

                    If ComboBoxViewPort.SelectedItem IsNot Nothing Then
                        ' oldViewPort keeps the view that was selected before. DeleteViewPort
                        ' falls back to it when the combo has no selection.
                        oldViewPort = DirectCast(ComboBoxViewPort.SelectedItem, ViewPort)
                        Dim selectedViewPort = DirectCast(ComboBoxViewPort.SelectedItem, ViewPort)
                        viewPortZoom = selectedViewPort.ZoomFactor
                        scrollX = selectedViewPort.ScrollPosition.X
                        scrollY = selectedViewPort.ScrollPosition.Y
                    End If
                    Dim newVp = New ViewPort(viewportName, viewPortZoom, scrollX, scrollY, "Default")

                    FlarenetApplication.Instance.GetPreferences().ViewPortsList.Add(newVp)
                    Me.ComboBoxViewPort.SelectedItem = newVp
                    Exit Sub

                Case "DeleteViewPort"
                    ' Removes the selected view, or oldViewPort when nothing is selected, and then
                    ' selects the first remaining view.
                    Dim selectedViewPort = DirectCast(ComboBoxViewPort.SelectedItem, ViewPort)
                    If selectedViewPort Is Nothing Then
                        If oldViewPort IsNot Nothing Then
                            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Remove(oldViewPort)
                            Me.ComboBoxViewPort.SelectedIndex = 0
                        End If
                    Else
                        FlarenetApplication.Instance.GetPreferences().ViewPortsList.Remove(selectedViewPort)
                        Me.ComboBoxViewPort.SelectedIndex = 0
                    End If
                Case "FindObject"
                    Form.PopupLocateObjectDialog()
                Case "ManageLabels"
                    ' The label editor opens at the current label index and reports the index to
                    ' select afterwards. A result of Nothing or False from ShowDialog skips the
                    ' update.
                    Dim labelsDialog As New WpfDialogs.LabelsEditor(Me.ComboboxFlowsheetLabel.SelectedIndex)

                    labelsDialog.ShowInTaskbar = False
                    labelsDialog.Owner = _Form.ParentWindow
                    labelsDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner

                    If labelsDialog.ShowDialog() Then
                        'refresh the combo box
                        Me.ComboboxFlowsheetLabel.SelectedIndex = labelsDialog.CurrentIndex
                        RefreshUnitOperationTextByFlowsheetLabel()
                        FlarenetApplication.Instance.GetPreferences.SavedLabel = CType(ComboboxFlowsheetLabel.SelectedItem, CustomerLabel)
                    End If

                Case "EditAnnotation"
                    frm.ShowAnnotationForm(frm.SelectedAnnotation, False)

                Case "IncreaseSize"
                    ' Steps to the next size in the list. If the new index yields no value, as
                    ' past the last entry, the previous index is put back.
                    Dim index As Integer = Me.FontSizeSelector.SelectedIndex
                    Me.FontSizeSelector.SelectedIndex = index + 1
                    If FontSizeSelector.Value Is Nothing Then
                        Me.FontSizeSelector.SelectedIndex = index
                        Exit Sub
                    End If

                Case "DecreaseSize"
                    ' Steps to the previous size and stops at the first entry. The size selector's
                    ' change handler then applies the new size to the selected annotation.
                    Dim index As Integer = Me.FontSizeSelector.SelectedIndex
                    If index - 1 < 0 Then Exit Sub
                    Me.FontSizeSelector.SelectedIndex = index - 1

                Case "Bold"
                    If _Form.SelectedAnnotation Is Nothing Then Exit Sub
                    If Me.Bold.IsChecked = True Then

                        ' Click reaches here only after the toggle has flipped, so the annotation
                        ' is expected to still hold the opposite state. If it already matches,
                        ' nothing is done.
                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Bold) = System.Drawing.FontStyle.Bold Then
                            Exit Sub
                        End If


                        frm.SelectedAnnotation.PfdFontStyle = (_Form.SelectedAnnotation.PfdFontStyle Or System.Drawing.FontStyle.Bold)
                        frm.m_PFDManager.UpdateAnnotation(_Form.SelectedAnnotation)
                    ElseIf Me.Bold.IsChecked = False Then
                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Bold) = System.Drawing.FontStyle.Bold Then
                            frm.SelectedAnnotation.PfdFontStyle = (_Form.SelectedAnnotation.PfdFontStyle And (Not System.Drawing.FontStyle.Bold))
                            frm.m_PFDManager.UpdateAnnotation(frm.SelectedAnnotation)
                        Else
                            Exit Sub
                        End If
                    End If
                ' Same pattern as Bold, applied to the Italic bit.
                Case "Italic"
                    If _Form.SelectedAnnotation Is Nothing Then Exit Sub
                    If Me.Italic.IsChecked = True Then

                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Italic) = System.Drawing.FontStyle.Italic Then
                            Exit Sub
                        End If


                        frm.SelectedAnnotation.PfdFontStyle = (frm.SelectedAnnotation.PfdFontStyle Or System.Drawing.FontStyle.Italic)
                        frm.m_PFDManager.UpdateAnnotation(_Form.SelectedAnnotation)
                    ElseIf Me.Italic.IsChecked = False Then
                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Italic) = System.Drawing.FontStyle.Italic Then

                            frm.SelectedAnnotation.PfdFontStyle = (frm.SelectedAnnotation.PfdFontStyle And (Not System.Drawing.FontStyle.Italic))
                            frm.m_PFDManager.UpdateAnnotation(frm.SelectedAnnotation)
                        Else
                            Exit Sub
                        End If
                    End If

                ' Same pattern as Bold, applied to the Underline bit.
                Case "Underline"
                    If _Form.SelectedAnnotation Is Nothing Then Exit Sub
                    If Me.Underline.IsChecked = True Then

                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Underline) = System.Drawing.FontStyle.Underline Then
                            Exit Sub
                        End If

                        frm.SelectedAnnotation.PfdFontStyle = (frm.SelectedAnnotation.PfdFontStyle Or System.Drawing.FontStyle.Underline)
                        frm.m_PFDManager.UpdateAnnotation(frm.SelectedAnnotation)
                    ElseIf Me.Underline.IsChecked = False Then
                        If (frm.SelectedAnnotation.PfdFontStyle And System.Drawing.FontStyle.Underline) = System.Drawing.FontStyle.Underline Then
                            frm.SelectedAnnotation.PfdFontStyle = (frm.SelectedAnnotation.PfdFontStyle And (Not System.Drawing.FontStyle.Underline))
                            frm.m_PFDManager.UpdateAnnotation(frm.SelectedAnnotation)
                        End If
                    End If
                    frm.m_PFDManager.UpdateAnnotation(frm.SelectedAnnotation)

                ' Saves the current zoom and scroll under the name typed in the dialog. A view
                ' with that name is overwritten, including its flowsheet label. Otherwise a new
                ' view is added with the text Default and the label combo goes back to its first
                ' entry. Either way, that view becomes currentViewPort.
                Case "SaveViewport"
                    Dim saveViewportDialog As New WpfDialogs.SaveViewport(True, -1)

                    saveViewportDialog.ShowInTaskbar = False
                    saveViewportDialog.Owner = _Form.ParentWindow
                    saveViewportDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    saveViewportDialog.ShowDialog()

                    ' An empty or missing name saves nothing.
                    If String.IsNullOrEmpty(saveViewportDialog.ViewName) Then
                        Return
                    End If

                    Dim existingView As ViewPort = saveViewportDialog.FindExistingView(saveViewportDialog.ViewName)

                    If existingView IsNot Nothing Then
                        existingView.ZoomFactor = Me.Zoom
                        existingView.ScrollPosition = New System.Drawing.Point(Form.m_PFDManager.AddFlow1.ScrollPosition.X, Form.m_PFDManager.AddFlow1.ScrollPosition.Y)
                        existingView.DisplayCustomLabel = CType(ComboboxFlowsheetLabel.SelectedItem, CustomerLabel).LabelName
                    Else
                        existingView = New ViewPort(saveViewportDialog.ViewName, Me.Zoom, Form.m_PFDManager.AddFlow1.ScrollPosition.X, Form.m_PFDManager.AddFlow1.ScrollPosition.Y, "Default")


                        FlarenetApplication.Instance.GetPreferences().ViewPortsList.Add(existingView)
                        ' currentViewPort is set before the label combo is reset, because the
                        ' label handler writes the first label's name into currentViewPort, which
                        ' is now the new view.
                        currentViewPort = existingView
                        Me.ComboboxFlowsheetLabel.SelectedIndex = 0
                    End If

                    currentViewPort = existingView

                Case "ManageViews"
                    ' After the modal dialog closes, the switch-view list is refreshed to pick up
                    ' changes to the view list.
                    Dim manageViews As Window = New WpfDialogs.ManageViewport()

                    manageViews.ShowInTaskbar = False
                    manageViews.Owner = _Form.ParentWindow
                    manageViews.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    manageViews.ShowDialog()
                    SwitchViewportBtn.Items.Refresh()


            End Select

        End If

    End Sub
    ''' <summary>
    ''' Stores the chosen display label, converted to Byte, in the preferences and on oldViewPort,
    ''' then redraws the texts.
    ''' </summary>
    Private Sub ComboBoxResults_SelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs)
        FlarenetApplication.Instance.GetPreferences().DisplayLabel = CByte(Me.ComboBoxResult.Value)
        oldViewPort.DisplayLabel = CByte(Me.ComboBoxResult.Value)
        RefreshUnitOperationTextByFlowsheetLabel()

    End Sub
    ''' <summary>
    ''' Changes the case unit set and publishes PreferencesEdited, which this screen also receives.
    ''' It then refreshes the label texts directly.
    ''' </summary>
    Private Sub ComboBoxUnits_SelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs)
        FlarenetApplication.Instance.CurrentCase.Preferences.Units = CType(Me.ComboBoxUnits.SelectedItem, FlarenetFramework.Common.en_Units)
        EventAggregator.GetEvent(Of PreferencesEditedEvent).Publish(New PreferencesEditedEventArgs())
        RefreshUnitOperationTextByFlowsheetLabel()
    End Sub
    ''' <summary>
    ''' Writes the chosen mode to the solver as an Integer and lets the main window react to the
    ''' change.
    ''' </summary>
    Public Sub CaculationModeValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        FlarenetApplication.Instance.GetSolver.CalculationMode = CInt(Me.ComboBoxToolCalculationMode.Value)
        If (Me._mainWindow IsNot Nothing) Then
            Me._mainWindow.HandleCalculationModeValueChangedEvent()
        End If
    End Sub
    ''' <summary>
    ''' Makes the chosen scenario current and lets the main window react. A cleared selection is
    ''' ignored.
    ''' </summary>
    Private Sub ScenariosToolValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.ComboBoxToolScenarios.SelectedItem IsNot Nothing Then
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = CType(Me.ComboBoxToolScenarios.SelectedItem, FlarenetFramework.Scenario)
            If Me._mainWindow IsNot Nothing Then
                Me._mainWindow.HandleCurrentScenarioChangedEvent()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Target of the dispatcher call queued by OnUpdateDynamicDataEvent.
    ''' </summary>
    Private Sub RefreshUnitOperationTextIfShown()
        If Me.GetIsPresented() Then
            RefreshUnitOperationTextByFlowsheetLabel()

        End If
    End Sub
    ''' <summary>
    ''' Redraws the label texts when the form reports a change of display label type.
    ''' </summary>
    Private Sub OnLabelTypeChanged()
        Me.RefreshUnitOperationTextByFlowsheetLabel()
    End Sub
#Region "ViewPort functions"
    ''' <summary>
    ''' The view last chosen in the view port combo. Renames and display-label changes are written
    ''' to it. It is Shared, so every open instance of this screen uses the same view.
    ''' </summary>
    Private Shared oldViewPort As ViewPort
    ''' <summary>
    ''' The view that flowsheet-label choices are written to. OnInitialized, ViewportButton_Click
    ''' and SaveViewport set it, and like oldViewPort it is Shared.
    ''' </summary>
    Private Shared currentViewPort As ViewPort
    ''' <summary>
    ''' Creates a view port name made of the base name and a number not yet in use
    ''' </summary>
    Private Function GenerateViewPortName() As String
        ' The number goes up each time the candidate name is found. The list is scanned Count + 1
        ' times so that a bumped name clashing with an earlier entry is caught on a later pass.
        ' Example: with View Port 2 and then View Port 1 in the list, pass one moves 1 to 2, pass
        ' two moves 2 to 3, and the result is View Port 3.
        Const VIEWPORT_BASE_NAME As String = "View Port "
        Dim viewPortNumber As Integer = 1
        Dim viewportName As String = VIEWPORT_BASE_NAME & viewPortNumber

        For currentIndex As Integer = 0 To FlarenetApplication.Instance.GetPreferences.ViewPortsList.Count()
            For Each existingViewport As ViewPort In FlarenetApplication.Instance.GetPreferences.ViewPortsList
                If existingViewport.Name = viewportName Then
                    viewPortNumber += 1
                    viewportName = VIEWPORT_BASE_NAME & viewPortNumber
                End If
            Next

        Next
        Return viewportName
    End Function

    ''' <summary>
    ''' Applies the selected view's zoom, scroll and display label, redraws the texts and shows the
    ''' view's name in the name box. A cleared selection, as after an entry is removed, is ignored.
    ''' </summary>
    Private Sub ComboBoxViewPort_SelectedItemChanged(ByVal sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If Me.ComboBoxViewPort.SelectedItem Is Nothing Then Exit Sub
        'Set to default value 
        oldViewPort = CType(ComboBoxViewPort.SelectedItem, ViewPort)

        Dim selectedViewPort As ViewPort = CType(ComboBoxViewPort.SelectedItem, ViewPort)
        Me.Zoom = selectedViewPort.ZoomFactor

        Form.m_PFDManager.AddFlow1.ScrollPosition = selectedViewPort.ScrollPosition
        FlarenetApplication.Instance.GetPreferences().DisplayLabel = selectedViewPort.DisplayLabel
        ' Setting the results combo fires its handler when the value changes. That handler writes
        ' the same label back to the preferences and to oldViewPort and refreshes again.
        Me.ComboBoxResult.Value = selectedViewPort.DisplayLabel
        RefreshUnitOperationTextByFlowsheetLabel()

        'Binding the viewport name
        If Me.ComboBoxViewPort.SelectedItem IsNot Nothing Then
            textName.Text = CType(Me.ComboBoxViewPort.SelectedItem, ViewPort).Name
        End If

    End Sub

    ''' <summary>
    ''' Renames oldViewPort as the name box is edited and copies the text into the combo. An empty
    ''' box leaves the name as it was.
    ''' </summary>
    Private Sub TextEditorTool_TextChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of String))
        If String.IsNullOrEmpty(textName.Text) Then Return

        oldViewPort.Name = textName.Text
        Me.ComboBoxViewPort.Text = textName.Text
    End Sub
#End Region
#Region "Diagram Keyboard, Scroll and Mouse Handlers"

    ''' <summary>
    ''' PageUp and PageDown zoom with selection centring, and Home zooms to fit. The arrow keys
    ''' scroll by a tenth of the control's size, so a control 900 wide moves 90 per Left or Right.
    ''' </summary>
    Private Sub MainWindow_KeyUP(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.TextBoxBase Then Return
        Dim deltaX As Integer = CInt(Form.m_PFDManager.AddFlow1.Width * 0.1)
        Dim deltaY As Integer = CInt(Form.m_PFDManager.AddFlow1.Height * 0.1)
        Select Case e.Key
            Case Key.PageUp
                Me.OnPFDZoomIn()
            Case Key.PageDown
                Me.OnPFDZoomOut()


            Case Key.Home
                Me.OnPFDZoomAll()
            Case Key.Up
                PFD_ScrollChanged(0, -1 * deltaY)
            Case Key.Down
                PFD_ScrollChanged(0, deltaY)

            Case Key.Left
                PFD_ScrollChanged(-1 * deltaX, 0)
            Case Key.Right
                PFD_ScrollChanged(deltaX, 0)
            Case Key.End

        End Select


    End Sub
    ''' <summary>
    ''' Moves the scroll position by the given amounts and then notifies the manager that the view
    ''' moved.
    ''' </summary>
    Private Sub PFD_ScrollChanged(ByVal X_Change As Integer, ByVal Y_Change As Integer)
        Dim scrollX_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.X
        Dim scrollY_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.Y
        scrollX_position += X_Change
        scrollY_position += Y_Change
        Form.m_PFDManager.AddFlow1.ScrollPosition = New System.Drawing.Point(scrollX_position, scrollY_position)
        Form.m_PFDManager.ScrollChanged()
    End Sub
    ''' <summary>
    ''' With Ctrl held, the scroll position is taken from the manager's Scroll_X and Scroll_Y.
    ''' Otherwise the current position is assigned back to the control and ScrollChanged is called.
    ''' </summary>
    Private Sub PFD_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim scrollX_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.X
        Dim scrollY_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.Y
        If My.Computer.Keyboard.CtrlKeyDown Then

            Form.m_PFDManager.AddFlow1.ScrollPosition = New System.Drawing.Point(_Form.m_PFDManager.Scroll_X, _Form.m_PFDManager.Scroll_Y)

        Else

            Form.m_PFDManager.AddFlow1.ScrollPosition = New System.Drawing.Point(scrollX_position, scrollY_position)
            _Form.m_PFDManager.ScrollChanged()
        End If

    End Sub
    ''' <summary>
    ''' Any mouse-up on the diagram ends drag zoom by unchecking the main window's toggle.
    ''' </summary>
    Private Sub PFD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.MainWindow.btnDragZoom.IsChecked = False
    End Sub

    ''' <summary>
    ''' After a drop, the current scroll position is assigned back to the control and the manager is
    ''' notified, as in the wheel handler.
    ''' </summary>
    Private Sub PFD_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        Dim scrollX_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.X
        Dim scrollY_position As Integer = Form.m_PFDManager.AddFlow1.ScrollPosition.Y
        Form.m_PFDManager.AddFlow1.ScrollPosition = New System.Drawing.Point(scrollX_position, scrollY_position)
        _Form.m_PFDManager.ScrollChanged()
    End Sub
    ''' <summary>
    ''' Keeps the ribbon pan toggle in step with pan-mode changes made by the form.
    ''' </summary>
    Private Sub OnPanModeChanged(ByVal isPanMode As Boolean)
        Me.PanMode.IsChecked = isPanMode
    End Sub


#End Region
#Region "Viewport is changed"
    ''' <summary>
    ''' Finds the view whose name matches the button caption, ignoring case, and applies it. The
    ''' first match wins.
    ''' </summary>
    Private Sub ViewportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Infragistics.Windows.Ribbon.ButtonTool = CType(sender, Infragistics.Windows.Ribbon.ButtonTool)
        For Each vp As ViewPort In FlarenetApplication.Instance.GetPreferences.ViewPortsList
            If (String.Compare(btn.Content.ToString(), vp.Name, True) = 0) Then
                ' currentViewPort is assigned before RefreshViewport because setting the label
                ' combo there runs the label handler. That handler writes DisplayCustomLabel into
                ' currentViewPort, so the view receives its own label back rather than changing
                ' another view.
                currentViewPort = vp
                RefreshViewport(vp)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies a view's zoom and scroll, then selects its saved flowsheet label by a
    ''' case-insensitive name match and falls back to the first label. If several labels share that
    ''' name, the last one is selected. The display label is not changed here.
    ''' </summary>
    Private Sub RefreshViewport(ByVal vp As ViewPort)

        Dim labelMatched As Boolean = False
        If vp IsNot Nothing Then

            Me.Zoom = vp.ZoomFactor
            Me._Form.m_PFDManager.AddFlow1.ScrollPosition = vp.ScrollPosition
            For Each label As CustomerLabel In FlarenetApplication.Instance.GetPreferences.CustomerLabelList

                If (String.Compare(label.LabelName, vp.DisplayCustomLabel, True) = 0) Then
                    labelMatched = True
                    Me.ComboboxFlowsheetLabel.Value = label
                End If

            Next


            If Not labelMatched Then
                Me.ComboboxFlowsheetLabel.Value = FlarenetApplication.Instance.GetPreferences.CustomerLabelList(0)
            End If
        End If

    End Sub

#End Region

End Class
