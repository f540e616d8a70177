' Hosts a profile view that shows one view model either as a plot or as a data grid. Two radio
' buttons swap the control's content between the two and repoint the save, print, preview and copy
' buttons. The constructor builds the view model first, hands it to both views, and then fills the
' dropdowns and command bindings. Aggregator and status bar events all lead to the view model's
' RefreshData, but only while the screen is presented. Injected properties attach those
' subscriptions and supply the main window that is notified when the scenario dropdown changes.
Imports AspenTech.Visualisation.CommonShell
Imports Infragistics.Windows.DataPresenter
Imports FlarenetInfrastructure
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports WpfDialogs
Imports FlarenetFramework
Imports Lassalle.Flow
Imports Infragistics.Windows.Toolbars
Imports System.Windows
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Infragistics.Windows.Ribbon
Imports AspenTech.Visualisation.CommonShell.Wpf
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Unity
Imports System.Windows.Controls

Public Class ProfileScreen
    Inherits ScreenContentControl

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.ProfileScreenKey
        End Get
    End Property

    ''' <summary>
    ''' The view model is created by this screen and shared by both views; _FormPlot is shown first
    ''' and is replaced only through the FormPlot setter.
    ''' </summary>
    Private _viewmodel As ViewProfileViewModel
    Private _FormDataGrid As WPFViewProfile = Nothing
    Private _FormPlot As StripChartProfile = Nothing

    Public Sub New()
        InitializeComponent()
        MyBase.ContextualRibbons.Add(_ribbon)
        _FormDataGrid = New WPFViewProfile()
        _viewmodel = New ViewProfileViewModel
        AddHandler _viewmodel.DisableExcelButtonEvent, AddressOf DisableExcelButton
        AddHandler _viewmodel.EnableExcelButtonEvent, AddressOf EnableExcelButton
        ' The plot constructor takes the view model, so the view model must exist before this
        ' line.
        _FormPlot = New StripChartProfile(_viewmodel)
        _FormDataGrid.SetGridDataSource(_viewmodel)
        _FormDataGrid.DataContext = _viewmodel
        ' Starts on the plot view; RadioTabular_Click and RadioPlot_Click swap Content between
        ' _FormPlot and _FormDataGrid later.
        Me.Content = _FormPlot
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_View_Profile
        ' Runs last because it reads _viewmodel and FormPlot, both set above.
        InitialControl()
    End Sub

    Private Sub InitialControl()
        ddlSource.ItemsSource = _viewmodel.Sources
        ddlSource.SelectedIndex = 0
        ddlProperty.ItemsSource = _viewmodel.Properties
        ddlProperty.SelectedIndex = 0
        btPrintPreview.Command = _viewmodel.PrintPreviewCommand
        btPrintPreview.CommandParameter = FormPlot.ProfilePlot
        ' The save command follows whichever radio button is checked at this point; if neither is
        ' checked, btSave keeps no command but still gets the tooltip.
        If RadioTabular.IsChecked Then
            btSave.Command = _viewmodel.SaveGridCommand
            btSave.CommandParameter = FormPlot.ProfilePlot
            SavebuttonTooltip.Content = FnetResources.Resources.Tooltip_SaveGrid
        ElseIf RadioPlot.IsChecked Then
            btSave.Command = _viewmodel.SaveMetaFileCommand
            btSave.CommandParameter = FormPlot.ProfilePlot
            SavebuttonTooltip.Content = FnetResources.Resources.Tooltip_SaveImage
        End If
        btSave.ToolTip = SavebuttonTooltip


        btPrint.Command = _viewmodel.PrintCommand
        btPrint.CommandParameter = FormPlot.ProfilePlot
        btCopyImage.Command = _viewmodel.CopyCommand
        btCopyImage.CommandParameter = FormPlot.ProfilePlot
        ' The scenario list is filled only once: a non-null ItemsSource means it is already set,
        ' and the rest is skipped.
        If Not ComboBoxToolScenarios.ItemsSource Is Nothing Then
            Return
        End If
        ComboBoxToolScenarios.ItemsSource = FlarenetApplication.Instance.GetScenarios()
        ComboBoxToolScenarios.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
    End Sub


    ''' <summary>
    ''' Detaches the aggregator and status bar handlers and the view model's button events, so a
    ''' closed screen no longer refreshes or toggles its Excel button.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)
        If Not _eventAggregator Is Nothing Then
            UnregisterEvents(_eventAggregator)
        End If
        RemoveHandler _viewmodel.DisableExcelButtonEvent, AddressOf DisableExcelButton
        RemoveHandler _viewmodel.EnableExcelButtonEvent, AddressOf EnableExcelButton

    End Sub

    Public ReadOnly Property FormDataGrid As WPFViewProfile
        Get
            Return _FormDataGrid
        End Get
    End Property

    Public Property FormPlot As StripChartProfile
        Get
            Return _FormPlot
        End Get
        Set(ByVal value As StripChartProfile)
            _FormPlot = value
        End Set
    End Property

    Private _eventAggregator As IEventAggregator

    ''' <summary>
    ''' Set by Unity property injection. The setter moves the subscriptions: replacing A with B
    ''' unsubscribes from A, then subscribes to B. Setting the same instance again returns early, so
    ''' handlers are not added twice, and setting Nothing only unsubscribes.
    ''' </summary>
    <Dependency>
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)

            If _eventAggregator Is value Then
                Return
            End If

            If Not (_eventAggregator Is Nothing) Then
                UnregisterEvents(_eventAggregator)
            End If

            _eventAggregator = value

            If Not (_eventAggregator Is Nothing) Then
                RegisterEvents(_eventAggregator)
            End If
        End Set
    End Property

    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
        RemoveHandler ChangeStatusBar.GoInitialStatus, AddressOf OnGoInitialStatus
        RemoveHandler ChangeStatusBar.GoDoneStatus, AddressOf OnGoInitialStatus
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        ' The False argument makes the subscription hold only a weak reference to this screen.
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Subscribe(AddressOf OnCurrentScenarioChangedEvent, False)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Subscribe(AddressOf OnNodeUpdatedFromEditorEvent, False)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
        ' GoInitialStatus and GoDoneStatus (a run's start and end) are attached and detached together
        ' with the aggregator subscriptions. Without an injected aggregator, they are never attached.
        AddHandler ChangeStatusBar.GoInitialStatus, AddressOf OnGoInitialStatus
        AddHandler ChangeStatusBar.GoDoneStatus, AddressOf OnGoInitialStatus
    End Sub

    ''' <summary>
    ''' Each of these handlers refreshes only while the screen is presented; an event that arrives
    ''' while it is hidden is dropped, not queued.
    ''' </summary>
    Public Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
        End If

    End Sub

    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromGridOrManagerEventArgs)
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
        End If

    End Sub

    Private Sub OnNodeUpdatedFromEditorEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
        End If
    End Sub

    Public Sub OnGoInitialStatus()
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
        End If
    End Sub

    ''' <summary>
    ''' Only the data is reloaded here; the grid and plot are not rebuilt, unlike in
    ''' OnPreferenceUpdatedEvent.
    ''' </summary>
    Private Sub RefreshProfileData()
        If Not _viewmodel Is Nothing Then
            _viewmodel.RefreshData()
        End If
    End Sub

    Private Sub RefreshProfileDataIfShown()
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
        End If
    End Sub

    ''' <summary>
    ''' Besides reloading data, this rebinds the grid and rebuilds the plot for the property
    ''' currently picked in ddlProperty.
    ''' </summary>
    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If (ScreenContentControlExtension.GetIsPresented(Me)) Then
            RefreshProfileData()
            _FormDataGrid.SetGridDataSource(_viewmodel)
            FormPlot.InitializePlotUI(ddlProperty.SelectedIndex)
        End If
    End Sub

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' Does not refresh directly. The refresh is posted to the Dispatcher at ApplicationIdle
        ' priority, so it runs on the UI thread once pending work is done. The presented check is
        ' made at that later time, not when the event fires.
        Dispatcher.BeginInvoke(New Action(AddressOf RefreshProfileDataIfShown), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Grid view: save targets the grid, and copy, print, print preview and the property dropdown
    ''' are turned off until RadioPlot_Click turns them back on.
    ''' </summary>
    Private Sub RadioTabular_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        MyBase.Content = _FormDataGrid
        btSave.Command = _viewmodel.SaveGridCommand
        btSave.CommandParameter = _FormDataGrid.ProfileDataGrid
        btSave.ToolTip = FnetResources.Resources.Tooltip_SaveGrid
        btCopyImage.IsEnabled = False
        btPrint.IsEnabled = False
        btPrintPreview.IsEnabled = False
        btPrint.CommandParameter = _FormDataGrid.ProfileDataGrid
        btPrintPreview.CommandParameter = _FormDataGrid.ProfileDataGrid
        ddlProperty.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Plot view: reverses each change made by RadioTabular_Click and points save, print and
    ''' preview back at the plot control.
    ''' </summary>
    Private Sub RadioPlot_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        MyBase.Content = _FormPlot
        btSave.Command = _viewmodel.SaveMetaFileCommand
        btSave.CommandParameter = FormPlot.ProfilePlot
        btSave.ToolTip = FnetResources.Resources.Tooltip_SaveImage
        btCopyImage.IsEnabled = True
        btPrint.IsEnabled = True
        btPrintPreview.IsEnabled = True
        btPrint.CommandParameter = FormPlot.ProfilePlot
        btPrintPreview.CommandParameter = FormPlot.ProfilePlot
        ddlProperty.IsEnabled = True
    End Sub

    Private Sub ddlSource_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        ' CType throws InvalidCastException if the selected item is not a SourceBase. The plot is
        ' rebuilt with the current property index so it reflects the new source.
        _viewmodel.SelectedSource = CType(ddlSource.SelectedItem, SourceBase)
        FormPlot.InitializePlotUI(ddlProperty.SelectedIndex)
    End Sub

    Private Sub ddlProperty_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        ' The index lines up with the view model's list because ddlProperty's ItemsSource is
        ' _viewmodel.Properties itself.
        _viewmodel.SelectedPropertyIndex = ddlProperty.SelectedIndex
        FormPlot.InitializePlotUI(ddlProperty.SelectedIndex)
    End Sub

    Private Sub UltraButtonExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The file format depends on the reported version. 2007, 2010, 2013 or 2016 writes a
        ' temporary .xlsx in the 2007 workbook format, 2003 writes an .xls in the 97 to 2003
        ' format, and any other value exports nothing. The file is then opened with its associated
        ' program; only IOException is caught and shown.
        Dim excelVersion As Integer = Common.VersionOfExcel()
        Dim exporter As New DataPresenterExcelExporter
        Dim exportOptions As New ExportOptions
        If excelVersion = 2007 Or excelVersion = 2010 Or excelVersion = 2013 Or excelVersion = 2016 Then
            Dim fileName As String = Common.GetTempFileName(".xlsx")
            Try
                exporter.Export(_FormDataGrid.ProfileDataGrid, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, exportOptions)
                Process.Start(fileName)
            Catch ex As IOException
                MessageBox.Show(ex.Message)
            End Try
        End If
        If excelVersion = 2003 Then
            Dim fileName As String = Common.GetTempFileName(".xls")
            Try
                exporter.Export(_FormDataGrid.ProfileDataGrid, fileName, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, exportOptions)
                Process.Start(fileName)
            Catch ex As IOException
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called through the view model's DisableExcelButtonEvent and EnableExcelButtonEvent, which
    ''' the constructor attaches.
    ''' </summary>
    Public Sub DisableExcelButton()
        btExcel.IsEnabled = False
    End Sub

    Public Sub EnableExcelButton()
        btExcel.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Makes the picked scenario current, then tells the main window. DirectCast requires the
    ''' injected window to be of that concrete main window type and throws otherwise; with no window
    ''' injected, only the scenario is set.
    ''' </summary>
    Private Sub ScenariosToolValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not ComboBoxToolScenarios.SelectedItem Is Nothing Then
            FlarenetApplication.Instance.CurrentCase.CurrentScenario = CType(ComboBoxToolScenarios.SelectedItem, Scenario)
            If _mainWindow IsNot Nothing Then DirectCast(_mainWindow, FlarenetMainWindow).HandleCurrentScenarioChangedEvent()
        End If
    End Sub

    Dim _mainWindow As IShellMainWindow
    ''' <summary>
    ''' Injected by Unity. It stays Nothing when the screen is built without the container, and then
    ''' scenario changes skip the main window call.
    ''' </summary>
    <Dependency>
    Public Property MainWindow As IShellMainWindow
        Get
            Return _mainWindow
        End Get
        Set(value As IShellMainWindow)
            _mainWindow = value
        End Set
    End Property
End Class
