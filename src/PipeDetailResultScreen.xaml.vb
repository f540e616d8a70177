' Shows the detailed results for one pipe, either as a table (PipeDetailResult) or as a strip
' chart (StripChartOfPipes), by swapping the screen's Content between two views built once in
' InitializeScreen. The parent screen named in the subject sets the header, the list of plot
' properties and whether the composition choice appears. Events from the injected aggregator and
' the status bar are routed to RefreshData on both views, but only while the screen is presented.
' The Format ribbon edits the chart's first frame directly: its layout, axes and series, followed
' by plotObj.Refresh. BindingDataToControls must run after FormPlot exists, and the plot handlers
' depend on the fields it fills.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows.Media
Imports AspenTech.Visualisation.CommonShell
Imports System.Windows
Imports FlarenetFramework.Common
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports WpfDialogs
Imports FlarenetFramework
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Ribbon
Imports Infragistics.Controls.Editors
Imports AspenTech.Visualisation.Controls.Plot

Partial Public Class PipeDetailResultScreen
    Inherits ScreenContentControl
    ''' <summary>
    ''' Taken from the shell's first main window in InitializeScreen. Its aggregator carries the
    ''' disable event, it is handed to both views, and it owns the legend dialog.
    ''' </summary>
    Private window As CommonShellWindow
    ''' <summary>
    ''' Which screen opened this one. It picks the header, the dropdown items and the composition
    ''' group, and it travels in every ChangeTheSeriesOfPlotEventArgs.
    ''' </summary>
    Private scrParent As en_ScreenParent
    Private pipeName As String
    ''' <summary>
    ''' plot and plotObj come from FormPlot. myGraph and graphLayout are read from frame 0 in
    ''' BindingDataToControls, so they stay Nothing until that runs, and every Format handler relies
    ''' on them.
    ''' </summary>
    Private plot As IPlot
    Private plotObj As PlotCtrl
    Private myGraph As IGraph
    Private graphLayout As IGraphLayout
    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PipeDetailResultScreenKey
        End Get
    End Property

    ''' <summary>
    ''' Registers the ribbon declared in XAML as this screen's contextual ribbon once the markup has
    ''' been loaded.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ContextualRibbons.Add(_ribbon)
    End Sub

    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The steps run in this order because each needs the one before it. The subject must be a
    ''' FlarenetScreenSubject or the casts throw. Header is set before StripChartOfPipes is built
    ''' because the chart receives Me.Header. The plot objects are only available after FormPlot is
    ''' created.
    ''' </summary>
    Public Overrides Sub InitializeScreen(ByVal container As IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)
        MyBase.InitializeScreen(container, screenSubject, screenState)

        pipeName = CType(screenSubject, FlarenetScreenSubject).PipeName
        scrParent = CType(screenSubject, FlarenetScreenSubject).ScreenParent
        ' Casts the first entry in MainWindows. The screen assumes that entry is a
        ' CommonShellWindow.
        window = CType(UnityContainer.Resolve(Of IShellApplication).MainWindows(0), CommonShellWindow)
        ' This subscription goes to the window's aggregator, not to the injected EventAggregator,
        ' and it is separate from RegisterEvents/UnregisterEvents.
        window.EventAggregator.GetEvent(Of DisableControlOfPipeDetailResultEvent).Subscribe(AddressOf Me.DisableControl)

        ' A parent value not listed here leaves Header and the composition group as the XAML set
        ' them.
        Select Case scrParent
            Case en_ScreenParent.inputoutput_screen
                Header = String.Format(FnetResources.Resources.Caption_Compositions_Detail, pipeName)
                ' Only the input/output parent lists components in the dropdown, so only it offers
                ' the molar/mass composition switch.
                groupComposition.Visibility = Windows.Visibility.Visible
            Case en_ScreenParent.properties_screen
                Header = String.Format(FnetResources.Resources.Caption_PhysicalProperty_Detail, pipeName)
                groupComposition.Visibility = Windows.Visibility.Collapsed
            Case en_ScreenParent.pipes_screen
                Header = String.Format(FnetResources.Resources.Caption_PressureFlow_Detail, pipeName)
                groupComposition.Visibility = Windows.Visibility.Collapsed

        End Select

        Dim args As New ChangeTheSeriesOfPlotEventArgs
        ' The dropdown is filled by GeneratePropertyOptions further down. This check covers the
        ' case where nothing is selected yet, which sends an empty property name.
        If ddlProperty.SelectedItem Is Nothing Then
            args.SelectedProperty = ""
        Else
            args.SelectedProperty = ddlProperty.SelectedItem.ToString
        End If

        args.ScrParent = scrParent
        ' Both views are created once and reused. The tabular view is shown first, which matches
        ' RadioTabular's state.
        _FormTabular = New WpfDialogs.PipeDetailResult(pipeName, scrParent, window)
        _FormPlot = New WpfDialogs.StripChartOfPipes(pipeName, scrParent, window, args, Me.Header)
        Content = FormTabular
        GeneratePropertyOptions(scrParent)

        ' Attached here but removed in UnregisterEvents, so closing the screen detaches it as
        ' well.
        AddHandler ChangeStatusBar.GoDoneStatus, AddressOf OnGoDoneStatus
        ShellHelpers.BindScaleTransformToZoom(Me)

        plotObj = FormPlot.plotObj
        plot = plotObj.Plot
        ' Must come last because it reads plotObj's first frame.
        BindingDataToControls()

    End Sub

    Private _FormTabular As WpfDialogs.PipeDetailResult = Nothing
    Public ReadOnly Property FormTabular() As WpfDialogs.PipeDetailResult
        Get
            Return _FormTabular
        End Get
    End Property
    Private _FormPlot As WpfDialogs.StripChartOfPipes = Nothing
    Public ReadOnly Property FormPlot() As WpfDialogs.StripChartOfPipes
        Get
            Return _FormPlot
        End Get
    End Property
#Region " Events"
    Private _eventAggregator As IEventAggregator

    ''' <summary>
    ''' Property injection target for Unity. The setter moves the five subscriptions from the old
    ''' aggregator to the new one. Assigning the same instance again is ignored, so subscriptions
    ''' are never doubled.
    ''' </summary>
    <Dependency()>
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            If _eventAggregator IsNot value Then
                Dim oldValue As IEventAggregator = _eventAggregator
                If oldValue IsNot Nothing Then
                    UnregisterEvents(oldValue)
                End If
                _eventAggregator = value
                If _eventAggregator IsNot Nothing Then
                    RegisterEvents(_eventAggregator)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Besides the aggregator events, this also detaches the status-bar handler that
    ''' InitializeScreen attached.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        RemoveHandler ChangeStatusBar.GoDoneStatus, AddressOf OnGoDoneStatus
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf Me.OnUpdateDynamicDataEvent)
    End Sub
    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf Me.OnUpdateDynamicDataEvent)
    End Sub
    ''' <summary>
    ''' This and the handlers below refresh both views only while the screen is presented, so hidden
    ''' screens skip the work.
    ''' </summary>
    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If
    End Sub

    Public Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If

    End Sub

    ''' <summary>
    ''' Raised by ChangeStatusBar.GoDoneStatus rather than by the aggregator. Its effect is the same
    ''' refresh of both views.
    ''' </summary>
    Public Sub OnGoDoneStatus()
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)

        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If
    End Sub
    ''' <summary>
    ''' The argument is written straight to IsEnabled. True turns the four controls on and False
    ''' turns them off. The property dropdown and the Format tab are not affected.
    ''' </summary>
    Public Sub DisableControl(ByVal enabled As Boolean)
        RadioTabular.IsEnabled = enabled
        RadioPlot.IsEnabled = enabled
        btnToggleSwitchPhases.IsEnabled = enabled
        btExcel.IsEnabled = enabled
    End Sub

    ''' <summary>
    ''' Queues RefreshData on this control's dispatcher at ApplicationIdle priority, so the refresh
    ''' runs once that dispatcher has no higher-priority work, not inside the publisher's call.
    ''' </summary>
    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub
    Private Sub RefreshData()
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            FormTabular.RefreshData()
            FormPlot.RefreshData()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Broadcasts "Extend" when the toggle is checked and "Group" when it is not. Listeners decide
    ''' what those strings mean.
    ''' </summary>
    Private Sub btnToggleSwitchPhases_Click(sender As Object, e As RoutedEventArgs)
        If btnToggleSwitchPhases.IsChecked Then
            EventAggregator.GetEvent(Of SwitchPhasesClicked).Publish("Extend")

        Else
            EventAggregator.GetEvent(Of SwitchPhasesClicked).Publish("Group")
        End If
    End Sub

    ''' <summary>
    ''' Always exports from the tabular view, even while the chart is the visible Content.
    ''' </summary>
    Private Sub btExcel_Click(sender As Object, e As RoutedEventArgs)

        FormTabular.ExportToExcel()

    End Sub

    ''' <summary>
    ''' Calls FormPlot.SubscribeEvents first, then closes the base screen, then drops this screen's
    ''' aggregator and status-bar subscriptions.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal args As EventArgs)
        FormPlot.SubscribeEvents()
        MyBase.OnClosed(args)

        If _eventAggregator IsNot Nothing Then
            UnregisterEvents(_eventAggregator)
        End If
    End Sub

#Region "Plot "
    ''' <summary>
    ''' Each screen keeps its own counter. At 0 it means the auto-scaled axis ranges have not been
    ''' captured yet for the current property; cbtManual_Click captures them once and raises it to 1.
    ''' </summary>
    Private axisRangeSaveCount As Integer = 0
    ''' <summary>
    ''' A new property starts again in auto scale. The counter is reset so the next Manual click
    ''' captures the new property's ranges. Manual mode is turned off, its editors are cleared, and
    ''' the series-format editors are emptied.
    ''' </summary>
    Private Sub ddlProperty_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        axisRangeSaveCount = 0
        'default is auto scale for plot
        If cbtManual.IsChecked Then
            cbtManual.IsChecked = False
            tetMinX.IsEnabled = False
            tetMinY.IsEnabled = False
            tetMaxX.IsEnabled = False
            tetMaxY.IsEnabled = False
            cetScaleX.IsEnabled = False
            cetScaleY.IsEnabled = False
            tetMinX.Text = ""
            tetMinY.Text = ""
            tetMaxX.Text = ""
            tetMaxY.Text = ""
        End If

        Dim args As New ChangeTheSeriesOfPlotEventArgs

        args.SelectedProperty = ddlProperty.SelectedItem.ToString
        args.ScrParent = scrParent
        ' FormPlot.MyArgs is kept equal to the published args, so the chart and the subscribers
        ' see the same property and parent.
        FormPlot.MyArgs = args
        EventAggregator.GetEvent(Of ChangeTheSeriesOfPlot).Publish(args)
        'disbale editing for series
        Dim seriesList As New List(Of AspenTech.Visualisation.Controls.Plot.DataSeries)
        If myGraph.DataSeriesCollection.Count > 0 Then
            For Each item As DataSeries In myGraph.DataSeriesCollection
                seriesList.Add(item)
            Next
        End If
        listLine.ItemsSource = seriesList
        listLine.DisplayMemberPath = "Label"
        ' With the selection cleared, any change handlers fired by resetting the editors find no
        ' selected series and write nothing to a series.
        listLine.SelectedItem = Nothing
        colorPickerLine.SelectedColor = Colors.Black
        cetLineStyle.SelectedItem = Nothing
        editorLineWidth.Text = ""
        colorPickerSymbol.SelectedColor = Colors.Black
        cetSymbolStyle.SelectedItem = Nothing
        editorSymbolScale.Text = ""
    End Sub
    ''' <summary>
    ''' Fills the dropdown with the property names offered for the given parent. The chosen text is
    ''' sent as SelectedProperty. A parent value not handled here leaves ItemsSource unset.
    ''' </summary>
    Private Sub GeneratePropertyOptions(ByVal screenParent As en_ScreenParent)
        Dim cboItems As New List(Of String)
        If screenParent = en_ScreenParent.pipes_screen Then
            cboItems.Add("Pressure")
            cboItems.Add("Temperature")
            cboItems.Add("Velocity")
            cboItems.Add("Mass Flow")
            cboItems.Add("Hold Up")
            cboItems.Add("Heat Transfer")
            Me.ddlProperty.ItemsSource = cboItems
            Return

        End If

        If screenParent = en_ScreenParent.properties_screen Then
            cboItems.Add("Density")
            cboItems.Add("Enthalpy")
            cboItems.Add("Entropy")
            cboItems.Add("Fraction")
            cboItems.Add("Heat Capacity")
            cboItems.Add("Mol Wt")
            cboItems.Add("Surface Tension")
            cboItems.Add("Therm Cond")
            cboItems.Add("Viscosity")
            cboItems.Add("Z Factor")
            Me.ddlProperty.ItemsSource = cboItems
            Return
        End If
        ' Each component name is trimmed, so the dropdown text has no surrounding spaces when it
        ' is sent as SelectedProperty.
        If screenParent = en_ScreenParent.inputoutput_screen Then
            'generate all of componemt list from FLARENET
            For Each com As Component In FlarenetApplication.Instance.GetComponents()
                cboItems.Add(com.Name.Trim)
            Next
            Me.ddlProperty.ItemsSource = cboItems
        End If
    End Sub

    'For selection radio button compostion
    Private Sub RadioMolar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Code 0 is given to both views so the table and the chart stay on the same composition
        ' basis, and then both are refreshed. RadioMass uses code 1 the same way.
        FormPlot.Composition = 0
        FormTabular.CompositionNo = 0
        FormPlot.RefreshData()
        FormTabular.RefreshData()
    End Sub

    Private Sub RadioMass_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        FormPlot.Composition = 1
        FormTabular.CompositionNo = 1
        FormPlot.RefreshData()
        FormTabular.RefreshData()
    End Sub

#Region "Button and Combobox Ribbon "
    ''' <summary>
    ''' The property dropdown and the Format tab only apply to the chart, and the phase toggle only
    ''' to the table. The two radio handlers set them in opposite states.
    ''' </summary>
    Private Sub RadioTabular_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Content = FormTabular
        ddlProperty.IsEnabled = False
        btnToggleSwitchPhases.IsEnabled = True
        tabFormat.Visibility = Windows.Visibility.Collapsed
    End Sub
    Private Sub RadioPlot_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Content = FormPlot
        ddlProperty.IsEnabled = True
        btnToggleSwitchPhases.IsEnabled = False
        tabFormat.Visibility = Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Size applies only to "Title" and "Lengend", spelled as in BindingDataToControls. For the two
    ''' axis entries SetFontSizeBinding disables this combo, so nothing is written. The cast works
    ''' because the items are the Doubles added in BindingDataToControls.
    ''' </summary>
    Private Sub ComboBoxToolFontSize_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If ComboBoxToolPlotTags.SelectedItem.ToString <> "Axis Labels" AndAlso ComboBoxToolPlotTags.SelectedItem.ToString <> "Axis Scales" Then
            'different from font Family Combobox, Font Size just uses one
            If ComboBoxToolPlotTags.SelectedItem.ToString = "Title" Then
                graphLayout.TitlePointSize = CType(ComboBoxToolFontSize.SelectedItem, Double)

            ElseIf ComboBoxToolPlotTags.SelectedItem.ToString = "Lengend" Then
                graphLayout.LegendPointSize = CType(ComboBoxToolFontSize.SelectedItem, Double)
            End If

        End If
        plotObj.Refresh()
    End Sub
    ''' <summary>
    ''' Axis entries change both the X axis (TimeAxis) and the Y axis (CustomAxis1). "Axis Labels"
    ''' sets the axis title font and "Axis Scales" sets the tick-label font.
    ''' </summary>
    Private Sub ComboBoxToolFontFamliys_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If ComboBoxToolPlotTags.SelectedItem.ToString = "Axis Labels" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).TitleFontFamily = ComboBoxToolFontFamliys.SelectedItem
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).TitleFontFamily = ComboBoxToolFontFamliys.SelectedItem
        ElseIf ComboBoxToolPlotTags.SelectedItem.ToString = "Axis Scales" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).LabelFontFamily = ComboBoxToolFontFamliys.SelectedItem
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).LabelFontFamily = ComboBoxToolFontFamliys.SelectedItem
        ElseIf ComboBoxToolPlotTags.SelectedItem.ToString = "Title" Then
            graphLayout.TitleFontFamily = ComboBoxToolFontFamliys.SelectedItem

        ElseIf ComboBoxToolPlotTags.SelectedItem.ToString = "Lengend" Then
            graphLayout.LegendFontFamily = ComboBoxToolFontFamliys.SelectedItem
        End If
        plotObj.Refresh()
    End Sub
    ''' <summary>
    ''' Loads the font combos from the element picked in the tag combo. Axis entries read only the
    ''' time axis, because the font handler keeps both axes the same. Setting SelectedItem here can
    ''' fire the font handlers, which write the same value back and refresh.
    ''' </summary>
    Sub SetFontSizeBinding(bindingTarget As String)

        If bindingTarget = "Title" Then
            ComboBoxToolFontFamliys.SelectedItem = (graphLayout.TitleFontFamily)
            ComboBoxToolFontSize.SelectedItem = (graphLayout.TitlePointSize)
            ComboBoxToolFontSize.IsEnabled = True
        ElseIf bindingTarget = "Lengend" Then
            ComboBoxToolFontFamliys.SelectedItem = (graphLayout.LegendFontFamily)
            ComboBoxToolFontSize.SelectedItem = (graphLayout.LegendPointSize)
            ComboBoxToolFontSize.IsEnabled = True
        ElseIf bindingTarget = "Axis Labels" Then
            ComboBoxToolFontFamliys.SelectedItem = (myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).TitleFontFamily)
            ComboBoxToolFontSize.IsEnabled = False
        ElseIf bindingTarget = "Axis Scales" Then
            ComboBoxToolFontFamliys.SelectedItem = (myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).LabelFontFamily)
            ComboBoxToolFontSize.IsEnabled = False
        End If
    End Sub

    Private Sub ComboBoxToolPlotTags_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))

        ' Choosing an element only updates the editors. Nothing in the plot changes until a font
        ' combo changes.
        SetFontSizeBinding(ComboBoxToolPlotTags.SelectedItem.ToString)

    End Sub

    ''' <summary>
    ''' Caches the graph and layout of frame 0 for all the Format handlers, then fills every ribbon
    ''' editor with its choices and defaults. Manual range editing starts off, with its editors
    ''' disabled.
    ''' </summary>
    Public Sub BindingDataToControls()

        myGraph = plotObj.Plot.Frames(0).GraphLayout.Graph
        graphLayout = plotObj.Plot.Frames(0).GraphLayout

        FormatRibbonGroup2.DataContext = plotObj
        Dim plotElementNames As New List(Of String)
        plotElementNames.Add("Axis Labels")
        plotElementNames.Add("Axis Scales")
        plotElementNames.Add("Lengend")
        plotElementNames.Add("Title")
        ComboBoxToolPlotTags.ItemsSource = plotElementNames
        ' Starts on "Axis Labels", which is one of the elements whose font size cannot be edited.
        ComboBoxToolPlotTags.SelectedItem = "Axis Labels"

        ' get the avaibalbe font frmo the machine
        Dim fontFamilies As List(Of System.Windows.Media.FontFamily) = New List(Of System.Windows.Media.FontFamily)
        ' The family list holds the installed system fonts, shown by their Source name.
        For Each ff As System.Windows.Media.FontFamily In System.Windows.Media.Fonts.SystemFontFamilies
            fontFamilies.Add(ff)
        Next
        ComboBoxToolFontFamliys.ItemsSource = fontFamilies
        ComboBoxToolFontFamliys.DisplayMemberPath = "Source"

        Dim FontSizeCollections As List(Of Double) = New List(Of Double)
        ' The loop bounds are inclusive, so the combo offers 25 whole-number sizes, from 6.0 to
        ' 30.0.
        For optionSize As Integer = 6 To 30
            FontSizeCollections.Add(CDbl(optionSize))
        Next
        ComboBoxToolFontSize.ItemsSource = FontSizeCollections

        Dim gridType As List(Of String) = New List(Of String)
        gridType.Add("Mesh")
        gridType.Add("Vertical")
        gridType.Add("Horizontal")
        gridType.Add("No grid")
        cetType.ItemsSource = gridType
        ' These defaults only select the combo item. The grid and series styling change when the
        ' matching SelectionChanged handlers run.
        cetType.SelectedItem = "Mesh"


        Dim gridDisplay As List(Of String) = New List(Of String)
        gridDisplay.Add("Lines+Markers")
        gridDisplay.Add("Lines Only")
        gridDisplay.Add("Markers Only")
        cetDisplay.ItemsSource = gridDisplay
        cetDisplay.SelectedItem = "Lines+Markers"


        ' Only one scale option exists, so the X and Y scale combos share this single-item list.
        Dim axisScale As List(Of String) = New List(Of String)
        axisScale.Add("Linear")

        cetScaleX.ItemsSource = axisScale
        cetScaleX.SelectedItem = "Linear"
        cetScaleY.ItemsSource = axisScale
        cetScaleY.SelectedItem = "Linear"
        tetMinX.IsEnabled = False
        tetMinY.IsEnabled = False
        tetMaxX.IsEnabled = False
        tetMaxY.IsEnabled = False
        cetScaleX.IsEnabled = False
        cetScaleY.IsEnabled = False

        'line style
        Dim lineStyles As New List(Of LineStyle)
        lineStyles.Add(LineStyle.None)
        lineStyles.Add(LineStyle.Straight)
        lineStyles.Add(LineStyle.StepRight)
        lineStyles.Add(LineStyle.StepLeft)
        lineStyles.Add(LineStyle.StepCenter)
        lineStyles.Add(LineStyle.Spline)
        cetLineStyle.ItemsSource = lineStyles


        Dim symbolStyles As New List(Of SymbolStyle)
        symbolStyles.Add(SymbolStyle.None)
        symbolStyles.Add(SymbolStyle.Triangle)
        symbolStyles.Add(SymbolStyle.Rectangle)
        symbolStyles.Add(SymbolStyle.Circle)
        symbolStyles.Add(SymbolStyle.Diamond)
        symbolStyles.Add(SymbolStyle.Cross)
        symbolStyles.Add(SymbolStyle.Plus)
        symbolStyles.Add(SymbolStyle.UpSpike)
        symbolStyles.Add(SymbolStyle.DownSpike)
        cetSymbolStyle.ItemsSource = symbolStyles

        ' This is the first series snapshot for the line list. ddlProperty_SelectedItemChanged
        ' rebuilds it the same way.
        Dim seriesList As New List(Of AspenTech.Visualisation.Controls.Plot.DataSeries)
        If myGraph.DataSeriesCollection.Count > 0 Then
            For Each item As DataSeries In myGraph.DataSeriesCollection
                seriesList.Add(item)
            Next
        End If
        listLine.ItemsSource = seriesList
        listLine.DisplayMemberPath = "Label"
    End Sub
    ''' <summary>
    ''' The auto-scaled X/Y ranges captured by the first Manual click for the current property.
    ''' Unchecking Manual restores them.
    ''' </summary>
    Private oldMinAxisX As Double
    Private oldMinAxisY As Double
    Private oldMaxAxisX As Double
    Private oldMaxAxisY As Double
    ''' <summary>
    ''' On the first click for a property the current ranges are saved. For example, an auto X range
    ''' of 0 to 120 is saved; the user then types 10 to 50 and unchecks Manual, and the X axis goes
    ''' back to 0 to 120. Checking Manual fills the editors with the axes' current limits.
    ''' </summary>
    Private Sub cbtManual_Click(sender As Object, e As RoutedEventArgs)
        Dim AxisX As IGraphAxis = myGraph.Axes.GetAxis(PlotAxisID.TimeAxis)
        Dim AxisY As IGraphAxis = myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1)
        If axisRangeSaveCount = 0 Then
            oldMinAxisX = AxisX.DataRange.Minimum.Value
            oldMinAxisY = AxisY.DataRange.Minimum.Value
            oldMaxAxisX = AxisX.DataRange.Maximum.Value
            oldMaxAxisY = AxisY.DataRange.Maximum.Value
            axisRangeSaveCount += 1
        End If

        If cbtManual.IsChecked Then
            tetMinX.IsEnabled = True
            tetMinY.IsEnabled = True
            tetMaxX.IsEnabled = True
            tetMaxY.IsEnabled = True
            cetScaleX.IsEnabled = True
            cetScaleY.IsEnabled = True
            tetMinX.Text = AxisX.DataRange.Minimum.Value.ToString
            tetMinY.Text = AxisY.DataRange.Minimum.Value.ToString
            tetMaxX.Text = AxisX.DataRange.Maximum.Value.ToString
            tetMaxY.Text = AxisY.DataRange.Maximum.Value.ToString
        Else
            tetMinX.IsEnabled = False
            tetMinY.IsEnabled = False
            tetMaxX.IsEnabled = False
            tetMaxY.IsEnabled = False
            cetScaleX.IsEnabled = False
            cetScaleY.IsEnabled = False
            tetMinX.Text = ""
            tetMinY.Text = ""
            tetMaxX.Text = ""
            tetMaxY.Text = ""

            ' Restores the saved limits on both axes. These are the values from the first click,
            ' not any limits typed in later.
            AxisX.DataRange.SetAbsolute(oldMinAxisX, oldMaxAxisX, False)
            AxisY.DataRange.SetAbsolute(oldMinAxisY, oldMaxAxisY, False)
        End If
        plotObj.Refresh()
    End Sub

    ''' <summary>
    ''' A grid is shown by painting its major grid LightGray and hidden by making it Transparent.
    ''' "Vertical" keeps only the time-axis grid and "Horizontal" keeps only the Y-axis grid.
    ''' </summary>
    Private Sub cetType_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If cetType.SelectedItem.ToString = "Mesh" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.LightGray)
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.LightGray)
        ElseIf cetType.SelectedItem.ToString = "Vertical" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.LightGray)
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.Transparent)
        ElseIf cetType.SelectedItem.ToString = "Horizontal" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.Transparent)
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.LightGray)
        ElseIf cetType.SelectedItem.ToString = "No grid" Then
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.Transparent)
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).SetVisualElementColour(PlotAxisVisualElements.MajorGrid, Colors.Transparent)
        End If
        plotObj.Refresh()
    End Sub


    ''' <summary>
    ''' Applies to every series at once and overwrites any line or symbol style set per series.
    ''' Markers are always triangles. The plot is refreshed even when there are no series.
    ''' </summary>
    Private Sub cetDisplay_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        If myGraph.DataSeriesCollection.Count > 0 Then
            If cetDisplay.SelectedItem.ToString = "Lines+Markers" Then
                For Each item As DataSeries In myGraph.DataSeriesCollection
                    item.SymbolStyle = SymbolStyle.Triangle
                    item.LineStyle = LineStyle.Straight
                Next
            ElseIf cetDisplay.SelectedItem.ToString = "Lines Only" Then
                For Each item As DataSeries In myGraph.DataSeriesCollection
                    item.SymbolStyle = SymbolStyle.None
                    item.LineStyle = LineStyle.Straight
                Next
            ElseIf cetDisplay.SelectedItem.ToString = "Markers Only" Then
                For Each item As DataSeries In myGraph.DataSeriesCollection
                    item.SymbolStyle = SymbolStyle.Triangle
                    item.LineStyle = LineStyle.None
                Next
            End If
        End If

        plotObj.Refresh()
    End Sub

    ''' <summary>
    ''' Ribbon clicks route here. A ButtonTool is identified by its Id and a ToolMenuItem by its
    ''' Name. ExecuteCommand matches either string, and an unmatched string does nothing.
    ''' </summary>
    Private Sub OnButtonToolClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim ButtonTool As ButtonTool = TryCast(e.OriginalSource, ButtonTool)

        Dim MenuItem As ToolMenuItem = TryCast(e.OriginalSource, ToolMenuItem)

        If ButtonTool IsNot Nothing Then
            ExecuteCommand(ButtonTool.Id)

        ElseIf MenuItem IsNot Nothing Then
            ExecuteCommand(MenuItem.Name)

        End If
    End Sub


    Private Sub ExecuteCommand(ByVal command As String)
        Select Case command
            ' Each toggle item below sets its element on or off from the item's checked state,
            ' then refreshes the plot.
            Case "tmiTitle"
                If tmiTitle.IsChecked Then
                    plot.Frames(0).GraphLayout.TitlePosition = GraphTitlePosition.Centre
                Else
                    plot.Frames(0).GraphLayout.TitlePosition = GraphTitlePosition.None
                End If
                plotObj.Refresh()

            Case "tmiLegend"
                If tmiLegend.IsChecked Then
                    plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Right
                Else
                    plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.None
                End If
                plotObj.Refresh()

            Case "tmiXAxis"
                If tmiXAxis.IsChecked Then
                    myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).Title = "Time [seconds]"
                Else
                    myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).Title = Nothing
                End If
                plotObj.Refresh()

            Case "tmiYAxis"
                If tmiYAxis.IsChecked Then
                    myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).Title = "Value"
                Else
                    myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).Title = Nothing
                End If
                plotObj.Refresh()
            ' Opens the legend editor as a modal dialog over the shell window. Afterwards the
            ' legend position goes to None and then to Right, so the legend ends on the right even
            ' if tmiLegend had hidden it.
            Case "editLegend"
                Dim legend As New LegendText(myGraph, Me.window)
                If window IsNot Nothing Then legend.Owner = window
                legend.WindowStartupLocation = WindowStartupLocation.CenterOwner
                legend.ShowDialog()
                plotObj.Plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.None
                plotObj.Plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Right
                plotObj.Refresh()
        End Select
    End Sub
    ''' <summary>
    ''' Committed on focus loss. Numeric text becomes a valid RRangeValue used as the axis minimum.
    ''' Any other text, such as "abc", is replaced by the axis's current minimum. The three handlers
    ''' below do the same for the other limits.
    ''' </summary>
    Private Sub tetMinX_LostFocus(sender As Object, e As RoutedEventArgs)
        If IsNumeric(tetMinX.Text) Then
            Dim xRange As New RRangeValue
            xRange.Value = tetMinX.Text.ToDouble
            xRange.Valid = True
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).DataRange.Minimum = xRange
            plotObj.Refresh()
        Else
            tetMinX.Text = myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).DataRange.Minimum.Value.ToString
        End If
    End Sub
    Private Sub tetMinY_LostFocus(sender As Object, e As RoutedEventArgs)
        If IsNumeric(tetMinY.Text) Then
            Dim yRange As New RRangeValue
            yRange.Value = tetMinY.Text.ToDouble
            yRange.Valid = True
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).DataRange.Minimum = yRange
            plotObj.Refresh()
        Else
            tetMinY.Text = myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).DataRange.Minimum.Value.ToString
        End If
    End Sub
    Private Sub tetMaxX_LostFocus(sender As Object, e As RoutedEventArgs)
        If IsNumeric(tetMaxX.Text) Then
            Dim xRange As New RRangeValue
            xRange.Value = tetMaxX.Text.ToDouble
            xRange.Valid = True
            myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).DataRange.Maximum = xRange
            plotObj.Refresh()
        Else
            tetMaxX.Text = myGraph.Axes.GetAxis(PlotAxisID.TimeAxis).DataRange.Maximum.Value.ToString
        End If
    End Sub
    Private Sub tetMaxY_LostFocus(sender As Object, e As RoutedEventArgs)
        If IsNumeric(tetMaxY.Text) Then
            Dim yRange As New RRangeValue
            yRange.Value = tetMaxY.Text.ToDouble
            yRange.Valid = True
            myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).DataRange.Maximum = yRange
            plotObj.Refresh()
        Else
            tetMaxY.Text = myGraph.Axes.GetAxis(PlotAxisID.CustomAxis1).DataRange.Maximum.Value.ToString
        End If
    End Sub


    ''' <summary>
    ''' Writes the picked colour to the selected series only. No series is changed when none is
    ''' selected. Unlike most handlers here, it does not call plotObj.Refresh.
    ''' </summary>
    Private Sub colorPickerLine_SelectedColorChanged(ByVal sender As System.Object, ByVal e As SelectedColorChangedEventArgs)

        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            curSeriesSelected.LineColour = colorPickerLine.SelectedColor
        End If
    End Sub


    ''' <summary>
    ''' The combo holds LineStyle values, so its selection is assigned straight to the series.
    ''' </summary>
    Private Sub cetLineStyle_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            curSeriesSelected.LineStyle = cetLineStyle.SelectedItem
        End If
        plotObj.Refresh()
    End Sub


    Private Sub editorLineWidth_TextChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of String))
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            ' The text is read as a number, 0 while it is empty or not one. When no series is
            ' selected, as after the reset in ddlProperty_SelectedItemChanged, the assignment is
            ' skipped.
            curSeriesSelected.LineWidth = editorLineWidth.Text.ToDouble
        End If
        plotObj.Refresh()
    End Sub


    ''' <summary>
    ''' Same rule as the line colour: only the selected series changes, and the plot is not
    ''' refreshed here.
    ''' </summary>
    Private Sub colorPickerSymbol_SelectedColorChanged(ByVal sender As System.Object, ByVal e As SelectedColorChangedEventArgs)
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            curSeriesSelected.SymbolColour = colorPickerSymbol.SelectedColor
        End If
    End Sub


    ''' <summary>
    ''' After the style change the legend position goes to None and then to Right, so the legend
    ''' ends on the right.
    ''' </summary>
    Private Sub cetSymbolStyle_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            curSeriesSelected.SymbolStyle = cetSymbolStyle.SelectedItem
            plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.None
            plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Right
        End If
        plotObj.Refresh()
    End Sub

    Private Sub editorSymbolScale_TextChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of String))
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            ' As with line width, the text is read as a number for SymbolScale, and nothing is
            ' written when no series is selected.
            curSeriesSelected.SymbolScale = editorSymbolScale.Text.ToDouble
        End If
        plotObj.Refresh()
    End Sub

    ''' <summary>
    ''' Loads the selected series' line and symbol settings into the editors. Setting the editors
    ''' can fire their own change handlers, which write the same values back to that series.
    ''' listLine_SelectionChanged does the same.
    ''' </summary>
    Private Sub listLine_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            colorPickerLine.SelectedColor = curSeriesSelected.LineColour
            cetLineStyle.SelectedItem = curSeriesSelected.LineStyle
            editorLineWidth.Text = curSeriesSelected.LineWidth
            colorPickerSymbol.SelectedColor = curSeriesSelected.SymbolColour
            cetSymbolStyle.SelectedItem = curSeriesSelected.SymbolStyle
            editorSymbolScale.Text = curSeriesSelected.SymbolScale
        End If
    End Sub


    ''' <summary>
    ''' Same loading as listLine_SelectedItemChanged, wired to the standard SelectionChanged event.
    ''' </summary>
    Private Sub listLine_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim curSeriesSelected As DataSeries = listLine.SelectedItem
        If curSeriesSelected IsNot Nothing Then
            colorPickerLine.SelectedColor = curSeriesSelected.LineColour
            cetLineStyle.SelectedItem = curSeriesSelected.LineStyle
            editorLineWidth.Text = curSeriesSelected.LineWidth
            colorPickerSymbol.SelectedColor = curSeriesSelected.SymbolColour
            cetSymbolStyle.SelectedItem = curSeriesSelected.SymbolStyle
            editorSymbolScale.Text = curSeriesSelected.SymbolScale
        End If
    End Sub

#End Region

#End Region


End Class
