' Hosts one data logger's two views, a strip chart and a historical view, under a contextual
' ribbon that edits the logger's name, size and sample interval and formats the strip chart's
' plot. InitializeScreen must run first. It takes the logger from the screen subject, builds both
' views, and shows the one recorded in SelectedScreen. It then calls BindingDataToControls, which
' caches the first frame's graph and layout and fills the ribbon lists. Ribbon handlers write to
' the cached graph, its series and its axes, then call plotObj.Refresh to redraw. The injected
' event aggregator links the screen to the rest of the application: incoming events refresh or
' clear both views, rebuild the line menu, rename legend tags, snap the interval, or close
' screens, and outgoing events announce name, size and interval changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports Infragistics.Windows.Ribbon
Imports System.Windows.Media
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls.Plot
Imports Infragistics.Windows.Editors
Imports WpfDialogs
Imports System.Windows.Threading
Imports System.ComponentModel
Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports Infragistics.Controls.Editors
Imports System.Collections.ObjectModel

Public Partial Class StripChartScreen
  Inherits ScreenContentControl

#Region "Properties and members"

  ''' <summary>
  ''' Main shell window, used as owner for the modal dialogs. The radio handlers also treat it as a
  ''' readiness flag and do nothing until InitializeScreen has set it.
  ''' </summary>
  Private shellWindow As CommonShellWindow
  Public Shared ReadOnly Property FactoryKey As String
    Get
      Return FlarenetScreenFactoryKeys.StripChartScreenKey
    End Get
  End Property

  ''' <summary>
  ''' Logger edited by this screen; the ribbon's name and size groups bind to it, and its
  ''' SelectedScreen remembers which view was last shown.
  ''' </summary>
  Public myData As DataLoggerObject
  ''' <summary>
  ''' Both plot fields come from the strip chart view only, so every formatting handler affects the
  ''' strip chart and never the historical view.
  ''' </summary>
  Private plot As IPlot
  Private plotObj As PlotCtrl
  Private myGraph As IGraph
  Private graphLayout As IGraphLayout
  'the variables for setting the "Manual" range data
  Private oldMinAxisX As Double
  ''' <summary>
  ''' Snapshot of the automatic axis range taken by cbtManual_Click and written back to the axes
  ''' when Manual is unchecked.
  ''' </summary>
  Private oldMinAxisY As Double
  Private oldMaxAxisX As Double
  Private oldMaxAxisY As Double
  Public Event OnDynamicStopClicked()
  ''' <summary>
  ''' Both views are created once per screen and kept, so switching the radio buttons only swaps
  ''' Content and each view keeps its own state.
  ''' </summary>
  Private _FormStripChart As StripChart = Nothing
  Private _FormHistorical As Historical = Nothing
  Private _eventAggregator As IEventAggregator


#End Region

  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Registers the ribbon as this screen's contextual ribbon once the XAML part has been
  ''' initialized.
  ''' </summary>
  Protected Overrides Sub OnInitialized(e As EventArgs)
    MyBase.OnInitialized(e)

    Me.ContextualRibbons.Add(Me._ribbon)
  End Sub

  ''' <summary>
  ''' screenSubject must be a FlarenetScreenSubject, or the CType below throws. Only "S" selects the
  ''' strip chart; any other SelectedScreen value shows the historical view and hides the Format
  ''' tab.
  ''' </summary>
  Public Overrides Sub InitializeScreen(container As Microsoft.Practices.Unity.IUnityContainer, screenSubject As ScreenSubject, screenState As ScreenState)
    MyBase.InitializeScreen(container, screenSubject, screenState)

    shellWindow = Me.UnityContainer.Resolve(Of IShellApplication)().MainWindows(0)

    myData = CType(screenSubject, FlarenetScreenSubject).MyDataLogger
    Header = myData.Name
    _FormStripChart = New StripChart(myData.Name, shellWindow, myData)
    _FormHistorical = New Historical(myData.Name, shellWindow, myData)
    ' If setting IsChecked raises the Checked handlers, they repeat the same Content and
    ' visibility assignments, because shellWindow is already set at this point.
    If myData.SelectedScreen = "S" Then
      RadioStripChart.IsChecked = True
      Content = _FormStripChart
      tabFormat.Visibility = Windows.Visibility.Visible
    Else
      RadioHistorical.IsChecked = True
      Content = _FormHistorical
      tabFormat.Visibility = Windows.Visibility.Hidden
    End If

    ' Taken from the strip chart form even when the historical view is shown, so
    ' BindingDataToControls always has a plot to read.
    plotObj = _FormStripChart.plotObj
    plot = plotObj.Plot


    'Bind data to controls, this must be called in InitializeScreen event otherwise the window will not bind to data

    Me.BindingDataToControls()
  End Sub
  ''' <summary>
  ''' Needs plotObj to be set first. It caches the graph and layout of frame 0, fills every ribbon
  ''' list with its default selection, and builds the line menu and line list from the series
  ''' present at this moment.
  ''' </summary>
  Public Sub BindingDataToControls()
    'Bind data to ribbon
    NameGroup.DataContext = myData
    SizeGroup.DataContext = myData


    'Get graph object
    myGraph = plotObj.Plot.Frames(0).GraphLayout.Graph
    'get GraphLayout file
    graphLayout = plotObj.Plot.Frames(0).GraphLayout

    'Add functionality to format group

    FormatRibbonGroup2.DataContext = plotObj

    ' These tag strings are compared literally in the font handlers and in SetFontSizeBinding,
    ' including the spelling "Lengend", so any change here must be made there too.
    Dim listPlotTags As New List(Of String)
    listPlotTags.Add("Axis Labels")
    listPlotTags.Add("Axis Scales")
    listPlotTags.Add("Lengend")
    listPlotTags.Add("Title")
    ComboBoxToolPlotTags.ItemsSource = listPlotTags
    ' Selecting a tag may raise ComboBoxToolPlotTags_SelectedItemChanged, which loads the axis
    ' title font into the font combo.
    ComboBoxToolPlotTags.SelectedItem = "Axis Labels"

    'add fonts 

    Dim listFonts As New List(Of FontFamily)()
    For Each Font As FontFamily In Fonts.SystemFontFamilies
      listFonts.Add(Font)

    Next
    ComboBoxToolFontFamliys.ItemsSource = listFonts
    ComboBoxToolFontFamliys.DisplayMemberPath = "Source"

    ' add font size
    Dim listFontSize As New List(Of Double)
    ' Sizes 6 to 30 in whole points, 25 entries, stored as Double so that SetFontSizeBinding can
    ' select a Double point size. A size outside this range has no matching entry.
    For k = 6 To 30
      listFontSize.Add(k)
    Next
    ComboBoxToolFontSize.ItemsSource = listFontSize

    'graph X Type
    Dim listGridTypes As New List(Of String)
    listGridTypes.Add("Mesh")
    listGridTypes.Add("Vertical")
    listGridTypes.Add("Horizontal")
    listGridTypes.Add("No grid")
    ' The four grid names are matched literally in cetType_SelectedItemChanged.
    cetType.ItemsSource = listGridTypes
    cetType.SelectedItem = "Mesh"

    'graph display types
    Dim listPlotDisplayTypes As New List(Of String)
    listPlotDisplayTypes.Add("Lines+Markers")
    listPlotDisplayTypes.Add("Lines Only")
    listPlotDisplayTypes.Add("Markers Only")
    cetDisplay.ItemsSource = listPlotDisplayTypes
    cetDisplay.SelectedItem = "Lines+Markers"

    'graph Scale method

    Dim listPlotScaleMethod As New List(Of String)
    ' Both scale combos share this single-entry list instance.
    listPlotScaleMethod.Add("Linear")
    cetScaleX.ItemsSource = listPlotScaleMethod
    cetScaleX.SelectedItem = "Linear"
    cetScaleY.ItemsSource = listPlotScaleMethod
    cetScaleY.SelectedItem = "Linear"
    ' The manual range editors start disabled; cbtManual_Click enables them when Manual is
    ' checked.
    tetMinX.IsEnabled = False
    tetMinY.IsEnabled = False
    tetMaxX.IsEnabled = False
    tetMaxY.IsEnabled = False
    cetScaleX.IsEnabled = False
    cetScaleY.IsEnabled = False

    'graph Variable Lines

    If myGraph.DataSeriesCollection.Count > 0 Then
      For Each item As DataSeries In myGraph.DataSeriesCollection
        Dim menuItem As New ToolMenuItem()
        menuItem.IsChecked = True
        menuItem.IsCheckable = True
        Dim labelBinding As New Binding()
        labelBinding.Source = item
        labelBinding.Path = New PropertyPath("Label")
        menuItem.SetBinding(HeaderedItemsControl.HeaderProperty, labelBinding)
        AddHandler menuItem.Click, AddressOf OnNewLinesMTClick
        mtVariableLines.Items.Add(menuItem)
      Next
    End If
   
    'define list of line style and symbol style
    Dim listLineStyles As New List(Of LineStyle)
    ' The combo holds enum values; cetLineStyle_SelectedItemChanged converts the selected item
    ' back with CInt.
    listLineStyles.Add(LineStyle.None)
    listLineStyles.Add(LineStyle.Solid)
    listLineStyles.Add(LineStyle.Ticks)
    listLineStyles.Add(LineStyle.Crosses)
    listLineStyles.Add(LineStyle.Short_Dash)
    listLineStyles.Add(LineStyle.Dash)
    cetLineStyle.ItemsSource = listLineStyles

    Dim listSymbolStyles As New List(Of SymbolStyle)
    listSymbolStyles.Add(SymbolStyle.None)
    listSymbolStyles.Add(SymbolStyle.Square)
    listSymbolStyles.Add(SymbolStyle.Curve)
    listSymbolStyles.Add(SymbolStyle.Diamond)
    listSymbolStyles.Add(SymbolStyle.Up_Triangle)
    listSymbolStyles.Add(SymbolStyle.Down_Triangle)
    listSymbolStyles.Add(SymbolStyle.Cross)
    listSymbolStyles.Add(SymbolStyle.Circle)
    listSymbolStyles.Add(SymbolStyle.Plus)
    cetSymbolStyle.ItemsSource = listSymbolStyles
    'define list for current line
    Dim listLine As New List(Of DataSeries)
    ' This is a new list built from the series present now. Series added later appear only when
    ' the SelectData branch rebuilds the list.
    If myGraph.DataSeriesCollection.Count > 0 Then
      For Each item As DataSeries In myGraph.DataSeriesCollection
        listLine.Add(item)
      Next
    End If
    'bind item to list of line
    Me.listLine.ItemsSource = listLine
    Me.listLine.DisplayMemberPath = "Label"
  End Sub

  ''' <summary>
  ''' Scans all series and keeps the last one whose Label equals the clicked item's header, so
  ''' duplicate labels resolve to the last match. The item's check state becomes that series'
  ''' Visible flag.
  ''' </summary>
  Private Sub OnNewLinesMTClick(sender As Object, e As RoutedEventArgs)

    Dim Mt As ToolMenuItem = TryCast(e.OriginalSource, Infragistics.Windows.Ribbon.ToolMenuItem)

    Dim Line As DataSeries
    For Each item As DataSeries In myGraph.DataSeriesCollection
      If item.Label = Mt.Header.ToString Then
        Line = item
      End If
    Next

    If Mt.IsChecked = True Then
      Line.Visible = True
    Else
      Line.Visible = False
    End If
    plotObj.Refresh()
  End Sub
  Public ReadOnly Property FormStripChart As StripChart
    Get
      Return _FormStripChart
    End Get
  End Property

  Public ReadOnly Property FormHistorical As Historical
    Get
      Return _FormHistorical
    End Get
  End Property

  ''' <summary>
  ''' Unity injects this property on resolve. The setter moves every subscription from the old
  ''' aggregator to the new one, so replacing the aggregator never leaves handlers behind. Assigning
  ''' the same instance again does nothing.
  ''' </summary>
  <Dependency>
  Public Property EventAggregator As IEventAggregator
    Get
      Return _eventAggregator
    End Get
    Set(value As IEventAggregator)
      If Not _eventAggregator Is value Then
        If Not _eventAggregator Is Nothing Then
          UnregisterEvents(_eventAggregator)
        End If

        _eventAggregator = value

        If Not _eventAggregator Is Nothing Then
          RegisterEvents(_eventAggregator)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Mirrors RegisterEvents handler for handler; a subscription added to one must be added to the
  ''' other.
  ''' </summary>
  Private Sub UnregisterEvents(aggregator As IEventAggregator)

    aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
    aggregator.GetEvent(Of DeleteDataLoggerChildNodeEvent).Unsubscribe(AddressOf DeleteDataLogger)
    aggregator.GetEvent(Of FlarenetInfrastructure.OnDynamicStopClicked).Unsubscribe(AddressOf DynamicStopClicked)
    aggregator.GetEvent(Of UpdateDataLoggerUIEvent).Unsubscribe(AddressOf UpdateToolMenuItem)
    aggregator.GetEvent(Of UpdatePlotLegendEvent).Unsubscribe(AddressOf UpdatePlotLegend)
    aggregator.GetEvent(Of OnIntegratorIntervalChanged).Unsubscribe(AddressOf UpdateSampleInterval)
    aggregator.GetEvent(Of DeleteDynamicDataEvent).Unsubscribe(AddressOf DeleteDynamicData)
  End Sub

  Private Sub RegisterEvents(aggregator As IEventAggregator)

    aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
    aggregator.GetEvent(Of DeleteDataLoggerChildNodeEvent).Subscribe(AddressOf DeleteDataLogger)
    aggregator.GetEvent(Of FlarenetInfrastructure.OnDynamicStopClicked).Subscribe(AddressOf DynamicStopClicked)
    aggregator.GetEvent(Of UpdateDataLoggerUIEvent).Subscribe(AddressOf UpdateToolMenuItem)
    aggregator.GetEvent(Of UpdatePlotLegendEvent).Subscribe(AddressOf UpdatePlotLegend)
    aggregator.GetEvent(Of OnIntegratorIntervalChanged).Subscribe(AddressOf UpdateSampleInterval)
    aggregator.GetEvent(Of DeleteDynamicDataEvent).Subscribe(AddressOf DeleteDynamicData)
  End Sub
  ''' <summary>
  ''' Each StripChartScreen keeps its own count. Only the first Manual click after a dynamic stop
  ''' on this screen snapshots the automatic axis range. Later clicks keep that snapshot until
  ''' DynamicStopClicked resets it.
  ''' </summary>
  Private axisRangeSaveCount As Integer = 0
  ''' <summary>
  ''' Resetting the count makes the next Manual click take a fresh snapshot of the automatic range.
  ''' </summary>
  Private Sub DynamicStopClicked(args As EventArgs)
    axisRangeSaveCount = 0
  End Sub
  ''' <summary>
  ''' Rebuilds the line menu from scratch. Every item starts checked whatever the series' current
  ''' Visible flag is. The header set directly is then replaced by the Label binding.
  ''' </summary>
  Private Sub UpdateToolMenuItem(args As EventArgs)

    If (mtVariableLines.Items.Count > 0) Then
      mtVariableLines.Items.Clear()
    End If

    If (myGraph.DataSeriesCollection.Count > 0) Then
      For Each d As DataSeries In myGraph.DataSeriesCollection
        Dim menuItem As New Infragistics.Windows.Ribbon.ToolMenuItem()
        menuItem.IsChecked = True
        menuItem.IsCheckable = True
        menuItem.Header = d.Label
        Dim labelBinding As New Binding()
        labelBinding.Source = d
        labelBinding.Path = New PropertyPath("Label")
        menuItem.SetBinding(HeaderedItemsControl.HeaderProperty, labelBinding)
        AddHandler menuItem.Click, AddressOf OnNewLinesMTClick
        mtVariableLines.Items.Add(menuItem)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Every variable whose legend tag equals OldValue is renamed, not only the first match.
  ''' </summary>
  Public Sub UpdatePlotLegend(ByVal updateLegendArgs As UpdatePlotLegendEventArgs)
    For Each newVar As VariableHistory In myData.VariableHistoryList
      If newVar.VariableReference.TagForPlotLegend = updateLegendArgs.OldValue Then
        newVar.VariableReference.TagForPlotLegend = updateLegendArgs.NewValue
      End If
    Next
  End Sub

  ''' <summary>
  ''' Queues RefreshData on this control's dispatcher instead of running it inline, at the priority
  ''' taken from the application preferences.
  ''' </summary>
  Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
    Me.Dispatcher.BeginInvoke(
          New Action(AddressOf Me.RefreshData), FlarenetFramework.FlarenetApplication.Instance.GetPreferences().Priority)
  End Sub


  Public Sub UpdateSampleInterval(args As EventArgs)
    Me.ChangeIntervalAutomatically()
  End Sub

  ''' <summary>
  ''' Snaps the typed hh:mm:ss interval to the nearest whole multiple of the integrator's display
  ''' interval, with at least one multiple. It writes the result back as hh:mm:ss, stores it on the
  ''' logger and publishes the change. Example: "00:01:10" with a 30 s display interval gives 70/30,
  ''' about 2.33, which rounds to 2, so 60 s and "00:01:00". "00:00:05" gives 0.17, which rounds to
  ''' 0 and is raised to 1, so "00:00:30".
  ''' </summary>
  Public Sub ChangeIntervalAutomatically()
    ' Requires exactly three colon-separated integer fields. A missing field throws
    ' IndexOutOfRangeException and a non-integer field throws FormatException.
    Dim times As String() = Me.metSampleInterval.Text.Split(New Char() {":"c})
    Dim timeInputInSecond As Double = CommonExtension.ToDouble(Convert.ToInt32(times(0)) * 3600 + Convert.ToInt32(times(1)) * 60 + Convert.ToInt32(times(2)))
    Dim drawInterval As Double = FlarenetApplication.Instance.GetSolver.Dynamic.Integrator.DisplayInterval.Value
    ' Math.Round uses banker's rounding by default. With a 30 s display interval, 45 s gives 1.5
    ' and rounds to 2 (60 s), while 75 s gives 2.5 and also rounds to 2 (60 s).
    Dim intervalCount As Double = Math.Round(timeInputInSecond / drawInterval)
    If (intervalCount < 1.0) Then
      intervalCount = 1.0
    End If
    ' CInt also rounds to even, so a fractional display interval is snapped to whole seconds; for
    ' example 1 × 2.5 s gives 2 s.
    Dim snappedSeconds As Integer = CInt(intervalCount * drawInterval)
    Dim intervalText As String = String.Empty
    ' Each branch pads every field to two digits; 100 hours or more simply produce a wider hour
    ' field.
    If (snappedSeconds < 60) Then 'second
      If (snappedSeconds < 10) Then
        intervalText = "00:00:0" + snappedSeconds.ToString()
      Else
        intervalText = "00:00:" + snappedSeconds.ToString()
      End If
    ElseIf (snappedSeconds > 59 And snappedSeconds < 3600) Then 'minute
      Dim minutes As Integer = snappedSeconds \ 60
      Dim seconds As Integer = snappedSeconds Mod 60
      Dim minString As String

      If (minutes < 10) Then
        minString = "0" + minutes.ToString()
      Else
        minString = minutes.ToString()
      End If
      Dim secString As String
      If (seconds < 10) Then
        secString = "0" + seconds.ToString()
      Else
        secString = seconds.ToString()
      End If
      intervalText = "00:" + minString + ":" + secString
    ElseIf (snappedSeconds > 3599) Then
      Dim hours As Integer = snappedSeconds \ 3600
      Dim secondsInHour As Integer = snappedSeconds Mod 3600
      Dim minutes As Integer = secondsInHour \ 60
      Dim seconds As Integer = secondsInHour Mod 60
      Dim hourString As String
      If (hours < 10) Then
        hourString = "0" + hours.ToString()
      Else
        hourString = hours.ToString()
      End If
      Dim minString As String
      If (minutes < 10) Then
        minString = "0" + minutes.ToString()
      Else
        minString = minutes.ToString()
      End If
      Dim secString As String
      If (seconds < 10) Then
        secString = "0" + seconds.ToString()
      Else
        secString = seconds.ToString()
      End If
      intervalText = hourString + ":" + minString + ":" + secString

    End If

    ' Writing the text only when it differs avoids a redundant change in the editor. The logger
    ' and the event are updated either way.
    If (Not Me.metSampleInterval.Text.Equals(intervalText)) Then
      Me.metSampleInterval.Text = intervalText
    End If
    myData.SampleInterval = intervalText
    ' Uses the injected aggregator, so the screen must have been resolved through the container
    ' before this runs.
    EventAggregator.GetEvent(Of UpdateDataLoggerSampleIntervalEvent).Publish(New EventArgs)
    
  End Sub

  ''' <summary>
  ''' Screens that are not presented skip the refresh. When one is presented, both views are
  ''' refreshed, not only the visible one, so switching views shows current data.
  ''' </summary>
  Private Sub RefreshData()
    If ScreenContentControlExtension.GetIsPresented(Me) Then
      Me.FormStripChart.RefreshData()
      Me.FormHistorical.RefreshData()
    End If
  End Sub

  ''' <summary>
  ''' A ButtonTool is dispatched by its Id and a ToolMenuItem by its Name. The ButtonTool check
  ''' comes first, and any other source is ignored.
  ''' </summary>
  Private Sub OnButtonToolClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Dim bt As ButtonTool = TryCast(e.OriginalSource, ButtonTool)
    Dim Mt As ToolMenuItem = TryCast(e.OriginalSource, Infragistics.Windows.Ribbon.ToolMenuItem)
    If Not bt Is Nothing Then
      ExecuteCommand(bt.Id)
    ElseIf Not Mt Is Nothing Then
      ExecuteCommand(Mt.Name)

    End If

  End Sub
  ''' <summary>
  ''' Command names not listed below fall through and do nothing.
  ''' </summary>
  Private Sub ExecuteCommand(ByVal [command] As String)

    Select Case [command]

      ' The navigator is modal, so the line list is rebuilt only after it closes, picking up any
      ' series added through it.
      Case "SelectData"
        'Open VariablesNavigator
        Dim variablesNavigate As New WpfDialogs.VariablesNavigator(myData, shellWindow)
        variablesNavigate.FlagAdd = True
        Dim dialogOwner = shellWindow
        If Not dialogOwner Is Nothing Then
          variablesNavigate.Owner = dialogOwner
        End If
        variablesNavigate.WindowStartupLocation = WindowStartupLocation.CenterOwner
        variablesNavigate.ShowDialog()

        'Update Variable line list and update Line combobox
        Dim listLine As New List(Of DataSeries)
        If myGraph.DataSeriesCollection.Count > 0 Then
          For Each item As DataSeries In myGraph.DataSeriesCollection
            listLine.Add(item)
          Next
        End If
        'bind item to list of line
        Me.listLine.ItemsSource = listLine
        Me.listLine.DisplayMemberPath = "Label"

      Case "ExportData"
        FormHistorical.ExportDynamicData()

      ' Checked places the title at the top left; unchecked removes it.
      Case "tmiTitle"
        If Me.tmiTitle.IsChecked = True Then
          plot.Frames(0).GraphLayout.TitlePosition = GraphTitlePosition.TopLeft
        Else
          plot.Frames(0).GraphLayout.TitlePosition = GraphTitlePosition.None
        End If
        plotObj.Refresh()
      ' Checked docks the legend on the left; unchecked makes it floating.
      Case "tmiLegend"
        If Me.tmiLegend.IsChecked = True Then
          plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Left
        Else
          plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Floating
        End If
        plotObj.Refresh()
      ' Toggles the bottom axis title between a fixed text and no title.
      Case "tmiXAxis"
        'get the X Axis
        Dim xAxis As IGraphAxis = myGraph.Axes.GetAxis(PlotAxisID.XBottom)
        If Me.tmiXAxis.IsChecked = True Then
          xAxis.Title = "Time [seconds]"

        Else
          xAxis.Title = vbNullString
        End If
        plotObj.Refresh()
      Case "tmiYAxis"
        If Me.tmiYAxis.IsChecked = True Then
          myGraph.Axes.GetAxis(PlotAxisID.Left).Title = "Value"
        Else
          myGraph.Axes.GetAxis(PlotAxisID.Left).Title = vbNullString
        End If
        plotObj.Refresh()

      ' The legend editor works directly on myGraph; the position pair after it ends with the
      ' legend docked on the left.
      Case "editLegend"
        'Open legend text editor
        Dim editLegend As New WpfDialogs.LegendText(myGraph, shellWindow)

        Dim dialogOwner = shellWindow
        If Not dialogOwner Is Nothing Then
          editLegend.Owner = dialogOwner
        End If
        editLegend.WindowStartupLocation = WindowStartupLocation.CenterOwner
        editLegend.ShowDialog()
        'legendPosition sometime change, we need to refresh it to let it correct

        plotObj.Plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Floating
        plotObj.Plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Left
        plotObj.Refresh()
    End Select
  End Sub

  ''' <summary>
  ''' The shellWindow guard stops a Checked event raised while the XAML loads, before
  ''' InitializeScreen runs, from touching the unset myData. "S" or "H" is saved on the logger so
  ''' the same view opens next time.
  ''' </summary>
  Private Sub RadioStripChart_Checked(sender As Object, e As RoutedEventArgs)
    If shellWindow IsNot Nothing Then
      Me.Content = Me.FormStripChart
      myData.SelectedScreen = "S"
      tabFormat.Visibility = Windows.Visibility.Visible
    End If
  End Sub

  Private Sub RadioHistorical_Checked(sender As Object, e As RoutedEventArgs)
    If shellWindow IsNot Nothing Then
      Me.Content = Me.FormHistorical
      myData.SelectedScreen = "H"
      tabFormat.Visibility = Windows.Visibility.Hidden
    End If
  End Sub
  ''' <summary>
  ''' Shared by the size editor and the sample interval editor. Each TextChanged sets it and each
  ''' LostFocus clears it.
  ''' </summary>
  Private isTextEdited As Boolean = False
  Private Sub tetSize_TextChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
    ' OriginalValue is compared with Value, so typing the original text back counts as unedited.
    If tetSize.OriginalValue.Equals(tetSize.Value) Then  'Text Changed to the original value
      isTextEdited = False
    Else
      isTextEdited = True
    End If
  End Sub
  ''' <summary>
  ''' A non-numeric entry or a value of 0 or less leaves LoggerSize unchanged, because TryParse
  ''' leaves the result at 0. A valid size publishes UpdateDataLoggerUIEvent, which this screen also
  ''' handles in UpdateToolMenuItem.
  ''' </summary>
  Private Sub tetSize_LostFocus(sender As Object, e As RoutedEventArgs)
    If isTextEdited Then
      Dim convertedSampleSize As Integer = 0
      Integer.TryParse(tetSize.Text, convertedSampleSize)

      If convertedSampleSize > 0 Then
        myData.LoggerSize = convertedSampleSize
        EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Publish(New EventArgs)
      End If
    End If

    isTextEdited = False
  End Sub

  Private Sub metSampleInterval_TextChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
    If (metSampleInterval.OriginalValue.Equals(metSampleInterval.Value)) Then  'Text Changed to the original value
      isTextEdited = False
    Else
      isTextEdited = True
    End If
  End Sub
  ''' <summary>
  ''' Acts only when the editor reports a valid value. Empty text restores the stored interval, and
  ''' any other text is snapped. The message is shown even when snapping leaves the value as typed.
  ''' </summary>
  Private Sub metSampleInterval_LostFocus(sender As Object, e As RoutedEventArgs)
    If isTextEdited Then
      If (metSampleInterval.IsValueValid) Then
        If (metSampleInterval.Text <> "") Then
          Me.ChangeIntervalAutomatically()
          MessageBox.Show(FnetResources.ResourcesMessage.Message_Interval_BeenChanged)
        Else
          metSampleInterval.Text = myData.SampleInterval
        End If
      End If
    End If
    isTextEdited = False
  End Sub
  ''' <summary>
  ''' The name is rejected if any logger in the dynamic solver's list already carries it. The list
  ''' is not filtered, so this logger's own current name also counts as taken. Empty text only
  ''' updates the tooltip.
  ''' </summary>
  Private Sub tetName_LostFocus(sender As Object, e As RoutedEventArgs)
    If (Not String.IsNullOrEmpty(tetName.Text)) Then
      Dim namevalid As Boolean = True
      Dim dynamicSolver As DynamicSolver = FlarenetFramework.FlarenetApplication.Instance.GetSolver().Dynamic
      For Each loggerTemp As DataLoggerObject In dynamicSolver.ListDataLoggerObjects
        If (loggerTemp.Name = tetName.Text) Then
          namevalid = False
        End If
      Next
      If (namevalid = True) Then
        myData.Name = tetName.Text
        EventAggregator.GetEvent(Of UpdateDataLoggerNameEvent)().Publish(myData.Name)
        Header = myData.Name
        tetName.ToolTip = FnetResources.Resources.TipOfDataLoggerName
      Else
        tetName.ToolTip = FnetResources.Resources.TipOfDataLoggerNameExisted + " " + tetName.Text
      End If
    Else
      tetName.ToolTip = FnetResources.Resources.TipOfDataLoggerNameNull
    End If
  End Sub

  ''' <summary>
  ''' Closes every open strip chart screen whose header equals the deleted logger's name, which can
  ''' include this screen itself.
  ''' </summary>
  Private Sub DeleteDataLogger(ByVal loggerName As String)
    Dim stripChartScreens = Me.shellWindow.SelectScreens(Function(s) TypeOf s Is StripChartScreen)
    For Each targetScreen As StripChartScreen In stripChartScreens

      If targetScreen.Header = loggerName Then
        shellWindow.CloseScreen(targetScreen)
      End If
    Next
  End Sub
  ''' <summary>
  ''' Font size applies only to Title and Lengend. For the axis tags SetFontSizeBinding disables the
  ''' size combo, and the plot is refreshed in every case.
  ''' </summary>
  Private Sub ComboBoxToolFontSize_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    If Me.ComboBoxToolPlotTags.SelectedItem.ToString() <> "Axis Labels" AndAlso Me.ComboBoxToolPlotTags.SelectedItem.ToString() <> "Axis Scales" Then
      If Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Title" Then
        graphLayout.TitlePointSize = CDbl(Me.ComboBoxToolFontSize.SelectedItem)
      ElseIf Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Lengend" Then
        graphLayout.LegendPointSize = CDbl(Me.ComboBoxToolFontSize.SelectedItem)
      End If
    End If

    plotObj.Refresh()
  End Sub
  ''' <summary>
  ''' The axis tags set both the bottom and the left axis: Axis Labels sets the axis title font and
  ''' Axis Scales sets the tick label font.
  ''' </summary>
  Private Sub ComboBoxToolFontFamliys_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    If Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Axis Labels" Then
      
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).TitleFontFamily = DirectCast(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
      myGraph.Axes.GetAxis(PlotAxisID.Left).TitleFontFamily = DirectCast(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
    ElseIf Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Axis Scales" Then
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).LabelFontFamily = DirectCast(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
      myGraph.Axes.GetAxis(PlotAxisID.Left).LabelFontFamily = DirectCast(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
    ElseIf Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Title" Then
      graphLayout.TitleFontFamily = CType(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
    ElseIf Me.ComboBoxToolPlotTags.SelectedItem.ToString() = "Lengend" Then
      graphLayout.LegendFontFamily = CType(Me.ComboBoxToolFontFamliys.SelectedItem, FontFamily)
    End If
    plotObj.Refresh()
  End Sub


  ''' <summary>
  ''' Loads the current font settings of the chosen tag into the combos; it creates no data binding.
  ''' For the axis tags only the bottom axis is read, since the font handler always sets both axes
  ''' alike. These assignments may raise the font handlers, which write the same values back.
  ''' </summary>
  Public Sub SetFontSizeBinding(ByVal bindingTarget As String)

    If bindingTarget = "Title" Then
      Me.ComboBoxToolFontFamliys.SelectedItem = graphLayout.TitleFontFamily
      Me.ComboBoxToolFontSize.SelectedItem = graphLayout.TitlePointSize
      Me.ComboBoxToolFontSize.IsEnabled = True
    ElseIf bindingTarget = "Lengend" Then

      Me.ComboBoxToolFontFamliys.SelectedItem = graphLayout.LegendFontFamily
      Me.ComboBoxToolFontSize.SelectedItem = graphLayout.LegendPointSize
      Me.ComboBoxToolFontSize.IsEnabled = True
    ElseIf bindingTarget = "Axis Labels" Then
      Me.ComboBoxToolFontFamliys.SelectedItem = myGraph.Axes.GetAxis(PlotAxisID.XBottom).TitleFontFamily
      Me.ComboBoxToolFontSize.IsEnabled = False
    ElseIf bindingTarget = "Axis Scales" Then
      Me.ComboBoxToolFontFamliys.SelectedItem = myGraph.Axes.GetAxis(PlotAxisID.XBottom).LabelFontFamily
      Me.ComboBoxToolFontSize.IsEnabled = False
    End If


  End Sub

  Private Sub ComboBoxToolPlotTags_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    SetFontSizeBinding(Me.ComboBoxToolPlotTags.SelectedItem.ToString())
  End Sub

  ''' <summary>
  ''' Each axis' major gridlines are shown by colouring them LightGray and hidden by making them
  ''' Transparent. Vertical keeps only the bottom axis lines and Horizontal keeps only the left axis
  ''' lines.
  ''' </summary>
  Private Sub cetType_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    If Me.cetType.SelectedItem.ToString() = "Mesh" Then
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.LightGray)
      myGraph.Axes.GetAxis(PlotAxisID.Left).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.LightGray)

    ElseIf Me.cetType.SelectedItem.ToString() = "Vertical" Then
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.LightGray)
      myGraph.Axes.GetAxis(PlotAxisID.Left).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.Transparent)
    ElseIf Me.cetType.SelectedItem.ToString() = "Horizontal" Then
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.Transparent)
      myGraph.Axes.GetAxis(PlotAxisID.Left).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.LightGray)
    ElseIf Me.cetType.SelectedItem.ToString() = "No grid" Then
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.Transparent)
      myGraph.Axes.GetAxis(PlotAxisID.Left).SetVisualElementColour(PlotAxisVisualElements.MajorGridlines, Colors.Transparent)
    End If
    plotObj.Refresh()
  End Sub

  ''' <summary>
  ''' Overwrites the line and symbol style of every series, replacing any choice made per line.
  ''' Whenever markers are shown, Square is used.
  ''' </summary>
  Private Sub cetDisplay_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    If (myGraph.DataSeriesCollection.Count > 0) Then

      If Me.cetDisplay.SelectedItem.ToString() = "Lines+Markers" Then

        For Each item As DataSeries In myGraph.DataSeriesCollection
          item.SymbolStyle = SymbolStyle.Square
          item.LineStyle = LineStyle.Solid
        Next
      ElseIf Me.cetDisplay.SelectedItem.ToString() = "Lines Only" Then

        For Each item As DataSeries In myGraph.DataSeriesCollection
          item.SymbolStyle = SymbolStyle.None
          item.LineStyle = LineStyle.Solid
        Next

      ElseIf Me.cetDisplay.SelectedItem.ToString() = "Markers Only" Then

        For Each item As DataSeries In myGraph.DataSeriesCollection
          item.SymbolStyle = SymbolStyle.Square
          item.LineStyle = LineStyle.None
        Next
      End If
    End If
    plotObj.Refresh()
  End Sub

  ''' <summary>
  ''' Non-numeric text is replaced by the axis' current minimum. Numeric text becomes a new range
  ''' value marked valid. The three handlers below follow the same pattern for the other limits.
  ''' </summary>
  Private Sub tetMinX_LostFocus(sender As Object, e As RoutedEventArgs)
    Dim minx As RRangeValue
    If (IsNumeric(Me.tetMinX.Text)) Then
      minx = New RRangeValue
      minx.Value = CommonExtension.ToDouble(Me.tetMinX.Text)
      minx.Valid = True
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).DataRange.Minimum = minx
      plotObj.Refresh()
    Else
      Me.tetMinX.Text = myGraph.Axes.GetAxis(PlotAxisID.XBottom).DataRange.Minimum.Value.ToString
    End If

  End Sub
  Private Sub tetMinY_LostFocus(sender As Object, e As RoutedEventArgs)
    Dim minY As RRangeValue
    If (IsNumeric(Me.tetMinY.Text)) Then
      minY = New RRangeValue
      minY.Value = CommonExtension.ToDouble(Me.tetMinY.Text)
      minY.Valid = True
      myGraph.Axes.GetAxis(PlotAxisID.Left).DataRange.Minimum = minY
      plotObj.Refresh()
    Else
      Me.tetMinY.Text = myGraph.Axes.GetAxis(PlotAxisID.Left).DataRange.Minimum.Value.ToString
    End If
  End Sub
  Private Sub tetMaxX_LostFocus(sender As Object, e As RoutedEventArgs)
    Dim maxx As RRangeValue
    If (IsNumeric(Me.tetMaxX.Text)) Then
      maxx = New RRangeValue
      maxx.Value = CommonExtension.ToDouble(Me.tetMaxX.Text)
      maxx.Valid = True
      myGraph.Axes.GetAxis(PlotAxisID.XBottom).DataRange.Maximum = maxx
      plotObj.Refresh()
    Else
      Me.tetMaxX.Text = myGraph.Axes.GetAxis(PlotAxisID.XBottom).DataRange.Maximum.Value.ToString
    End If
  End Sub
  Private Sub tetMaxY_LostFocus(sender As Object, e As RoutedEventArgs)
    Dim maxy As RRangeValue
    If (IsNumeric(Me.tetMaxY.Text)) Then
      maxy = New RRangeValue
      maxy.Value = CommonExtension.ToDouble(Me.tetMaxY.Text)
      maxy.Valid = True
      myGraph.Axes.GetAxis(PlotAxisID.Left).DataRange.Maximum = maxy
      plotObj.Refresh()
    Else
      Me.tetMaxY.Text = myGraph.Axes.GetAxis(PlotAxisID.Left).DataRange.Maximum.Value.ToString
    End If

  End Sub



  ''' <summary>
  ''' The first click after a reset stores the automatic range. Checking enables the editors and
  ''' fills them with the current limits. Unchecking disables and clears them and restores the
  ''' stored range. Example: automatic X range 0 to 100, manually set to 10 to 50, then unchecked,
  ''' gives 0 to 100 again.
  ''' </summary>
  Private Sub cbtManual_Click(sender As Object, e As RoutedEventArgs)
    'X axis and Y axis will be set initial value :
    Dim xAxis As IGraphAxis = myGraph.Axes.GetAxis(PlotAxisID.XBottom)
    Dim yAxis As IGraphAxis = myGraph.Axes.GetAxis(PlotAxisID.Left)
    If (axisRangeSaveCount = 0) Then
      oldMinAxisX = xAxis.DataRange.Minimum.Value
      oldMinAxisY = yAxis.DataRange.Minimum.Value
      oldMaxAxisX = xAxis.DataRange.Maximum.Value
      oldMaxAxisY = yAxis.DataRange.Maximum.Value
      axisRangeSaveCount = axisRangeSaveCount + 1
    End If
    ' IsChecked is a nullable Boolean; a Nothing value takes the Else branch.
    If (Me.cbtManual.IsChecked) Then
      tetMinX.IsEnabled = True
      tetMinY.IsEnabled = True
      tetMaxX.IsEnabled = True
      tetMaxY.IsEnabled = True
      cetScaleX.IsEnabled = True
      cetScaleY.IsEnabled = True
      'Set current x Axis and current Y axis values.
      tetMinX.Text = xAxis.DataRange.Minimum.Value.ToString()
      tetMinY.Text = yAxis.DataRange.Minimum.Value.ToString()
      tetMaxX.Text = xAxis.DataRange.Maximum.Value.ToString()
      tetMaxY.Text = yAxis.DataRange.Maximum.Value.ToString()


    Else
      tetMinX.IsEnabled = False
      tetMinY.IsEnabled = False
      tetMaxX.IsEnabled = False
      tetMaxY.IsEnabled = False
      cetScaleX.IsEnabled = False
      cetScaleY.IsEnabled = False
      'clear data
      tetMinX.Text = ""
      tetMinY.Text = ""
      tetMaxX.Text = ""
      tetMaxY.Text = ""
      'return old value 
      xAxis.DataRange.SetAbsolute(oldMinAxisX, oldMaxAxisX, False)
      yAxis.DataRange.SetAbsolute(oldMinAxisY, oldMaxAxisY, False)

    End If
    plotObj.Refresh()
  End Sub

  ''' <summary>
  ''' Loads the selected series' settings into the editors. Those assignments may raise the editor
  ''' change handlers, which write the same values back to the series.
  ''' </summary>
  Private Sub listLine_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      colorPickerLine.SelectedColor = selectedLine.LineColour
      cetLineStyle.SelectedItem = selectedLine.LineStyle
      editorLineWidth.Text = selectedLine.LineWidth.ToString()
      colorPickerSymbol.SelectedColor = selectedLine.SymbolColour
      cetSymbolStyle.SelectedItem = selectedLine.SymbolStyle
      editorSymbolScale.Text = selectedLine.SymbolScale.ToString()
    End If
  End Sub
  Private Sub colorPickerLine_SelectedColorChanged(sender As Object, e As Infragistics.Controls.Editors.SelectedColorChangedEventArgs)
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      selectedLine.LineColour = colorPickerLine.SelectedColor.Value

    End If
  End Sub

  Private Sub cetLineStyle_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      ' The item is a LineStyle taken from the list built in BindingDataToControls; CInt turns it
      ' into its number, which is assigned back to the enum property.
      selectedLine.LineStyle = CInt(cetLineStyle.SelectedItem)
    End If
    plotObj.Refresh()
  End Sub

  ''' <summary>
  ''' Width changes only for numeric text, while the plot is refreshed on every keystroke. The
  ''' symbol scale handler below follows the same pattern.
  ''' </summary>
  Private Sub editorLineWidth_TextChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      If (IsNumeric(Me.editorLineWidth.Text)) Then
        selectedLine.LineWidth = CDbl(Me.editorLineWidth.Text)

      End If
    End If
    plotObj.Refresh()
  End Sub

  Private Sub colorPickerSymbol_SelectedColorChanged(sender As Object, e As Infragistics.Controls.Editors.SelectedColorChangedEventArgs)
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      selectedLine.SymbolColour = colorPickerSymbol.SelectedColor.Value
    End If
  End Sub

  Private Sub cetSymbolStyle_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      selectedLine.SymbolStyle = CInt(cetSymbolStyle.SelectedItem)
      ' Setting Floating and then Left again makes the legend lay itself out once more with the
      ' new symbol, as the editLegend command also does.
      plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Floating
      plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Left
    End If
    plotObj.Refresh()
  End Sub

  Private Sub editorSymbolScale_TextChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
    Dim selectedLine As DataSeries = CType(listLine.SelectedItem, DataSeries)
    If Not selectedLine Is Nothing Then
      If (IsNumeric(Me.editorSymbolScale.Text)) Then
        selectedLine.SymbolScale = CDbl(Me.editorSymbolScale.Text)

      End If
    End If
    plotObj.Refresh()
  End Sub
  ''' <summary>
  ''' Like RefreshData, this acts only while the screen is presented and clears the data of both
  ''' views.
  ''' </summary>
  Private Sub DeleteDynamicData(args As EventArgs)
    If ScreenContentControlExtension.GetIsPresented(Me) Then
      Me.FormStripChart.DeleteData()
      Me.FormHistorical.DeleteData()
    End If
  End Sub

End Class
