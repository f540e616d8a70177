Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports Microsoft.Practices.Composite.Events

''' <summary>The key each screen and pane is registered under: the screen's type name.</summary>
Public NotInheritable Class FlarenetScreenFactoryKeys
    ''' <summary>
    ''' Each value goes into ShowScreenEventArgs.ScreenFactoryKey when a screen or pane is
    ''' requested, so changing a value changes which registration the request names.
    ''' </summary>
    Public Const PFDScreenKey As String = "PFDScreen"
    Public Const PalettePanelKey As String = "PFDPalettePanel"
    Public Const ErrorListPanelKey As String = "ErrorListPanel"
    Public Const TracePanelKey As String = "TracePanel"
    Public Const BrowserScreenKey As String = "BrowserScreen"
    Public Const ComponentsScreenKey As String = "ComponentsScreen"
    Public Const ScenariosScreenKey As String = "ScenariosScreen"
    Public Const PipesScreenKey As String = "PipesScreen"
    Public Const SourcesScreenKey As String = "SourcesScreen"
    Public Const NodesScreenKey As String = "NodesScreen"
    Public Const DynamicSourcesScreenKey As String = "DynamicSourcesScreen"
    Public Const ComponentsDataBaseScreenKey As String = "ComponentsDataBaseScreen"
    Public Const PipeScheduleDataBaseScreenKey As String = "PipeScheduleDataBaseScreen"
    Public Const PipeFittingsDataBaseScreenKey As String = "PipeFittingsDataBaseScreen"
    Public Const PressureFlowSummaryScreenKey As String = "PressureFlowSummaryScreen"
    Public Const PhysicalPropertiesScreenKey As String = "PhysicalPropertiesScreen"
    Public Const CompositionsScreenKey As String = "CompositionsScreen"
    Public Const ScenarioSummaryScreenKey As String = "ScenarioSummaryScreen"
    Public Const KODrumsScreenKey As String = "KODrumsScreen"
    Public Const SourceSummaryScreenKey As String = "SourceSummaryScreen"
    Public Const MessagesScreenKey As String = "MessagesScreen"
    Public Const PipeDetailResultScreenKey As String = "PipeDetailResultScreen"
    Public Const ProfileScreenKey As String = "ProfileScreen"
    Public Const FlowMapScreenKey As String = "FlowMapScreen"
    Public Const DynamicVariablesScreenKey As String = "DynamicVariablesScreen"
    Public Const DataLoggerScreenKey As String = "DataLoggerScreen"
    Public Const DataLoggerChildScreenKey As String = "DataLoggerChildScreen"
    Public Const StripChartScreenKey As String = "StripChartScreen"
    Public Const HistoricalScreenKey As String = "HistoricalScreen"
End Class

''' <summary>
''' These are shared read-only properties rather than constants. ShowFormScreen builds its subjects
''' under InputAndResultsGroup.
''' </summary>
Public NotInheritable Class FlarenetNavigationGroupKeys
    Public Shared ReadOnly Property InputAndResultsGroup As String = "InputAndResultsGroup"
    Public Shared ReadOnly Property DatabasesGroup As String = "DatabasesGroup"
End Class

''' <summary>Which pipe, parent view or data logger a screen shows; equal values open the same screen.</summary>
Public Class FlarenetScreenSubject
    Inherits ScreenSubject

    ''' <summary>
    ''' Leaves GroupKey at whatever the base class sets. The strip chart subjects built during a
    ''' load use this form.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(groupKey As String)
        MyBase.New(groupKey)
    End Sub

    ''' <summary>
    ''' Any of these may be left unset; Equals compares all three as well as GroupKey.
    ''' </summary>
    Public Property PipeName As String
    Public Property ScreenParent As en_ScreenParent
    Public Property MyDataLogger As DataLoggerObject

    ''' <summary>
    ''' Subjects match only when group key, pipe name and parent agree and both refer to the same
    ''' logger object. Two distinct loggers with the same Name therefore give unequal subjects and
    ''' separate screens. VB's string = treats Nothing and an empty string as equal, so an unset
    ''' pipe name matches an empty one.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, FlarenetScreenSubject)
        Return other IsNot Nothing AndAlso other.GroupKey = GroupKey AndAlso other.PipeName = PipeName AndAlso
            other.ScreenParent = ScreenParent AndAlso other.MyDataLogger Is MyDataLogger
    End Function

    ''' <summary>
    ''' Hashes only PipeName and ScreenParent, both of which Equals compares, so equal subjects
    ''' always hash alike. Subjects that differ only in group or logger share a hash, and Equals
    ''' tells them apart. Nothing is hashed as an empty string, matching how Equals treats it.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return If(PipeName, "").GetHashCode() Xor ScreenParent.GetHashCode()
    End Function
End Class

''' <summary>Shows the panes; each exists when the call returns, since showing a screen is synchronous.</summary>
Public NotInheritable Class FlarenetPaneNames
    Public Const PFDPane As String = "PFDPane"
    Public Const PalettePane As String = "PalettePane"
    Public Const ErrorListPane As String = "ErrorListPane"
    Public Const TracePane As String = "TracePane"

    ''' <summary>
    ''' Publishes a request with a factory key, pane name and dock location, but no screen subject.
    ''' </summary>
    Private Shared Sub Show(aggregator As IEventAggregator, key As String, paneName As String, location As ScreenLocation)
        aggregator.GetEvent(Of ShowScreenEvent)().Publish(New ShowScreenEventArgs With {
            .ScreenFactoryKey = key, .PaneName = paneName, .InitialLocation = location})
    End Sub

    Public Shared Sub ShowPFDPane(aggregator As IEventAggregator)
        Show(aggregator, FlarenetScreenFactoryKeys.PFDScreenKey, PFDPane, ScreenLocation.Default)
    End Sub

    Public Shared Sub ShowPFDPalettePane(aggregator As IEventAggregator)
        ' The palette docks to the right, the error list and trace panes dock at the bottom, and
        ' the PFD takes the default location.
        Show(aggregator, FlarenetScreenFactoryKeys.PalettePanelKey, PalettePane, ScreenLocation.DockToRight)
    End Sub

    Public Shared Sub ShowErrorListPane(aggregator As IEventAggregator)
        Show(aggregator, FlarenetScreenFactoryKeys.ErrorListPanelKey, ErrorListPane, ScreenLocation.DockToBottom)
    End Sub

    Public Shared Sub ShowTracePane(aggregator As IEventAggregator)
        Show(aggregator, FlarenetScreenFactoryKeys.TracePanelKey, TracePane, ScreenLocation.DockToBottom)
    End Sub

    ''' <summary>Adds a result node under the navigator's result views for every pipe of the current case.</summary>
    Public Shared Sub ShowPipeSubNodes(aggregator As IEventAggregator)
        Dim flarenetCase = FlarenetApplication.Instance.CurrentCase
        ' With no case open, nothing is published.
        If flarenetCase Is Nothing Then Return
        ' Fires one event per pipe, with OldName left Nothing, in the order that GetUnitOperations
        ' returns the pipes. After an import the old pipe nodes have already been deleted, so this
        ' rebuilds the whole set.
        For Each pipe In flarenetCase.GetUnitOperations(Of Pipe)()
            aggregator.GetEvent(Of UpdateNavigationPaneNodeEvent)().Publish(New UpdateNavigationPaneNodeEventArgs With {
                .PipeName = pipe.Name, .NodeOperation = en_NodeOperator.Add})
        Next
    End Sub
End Class

''' <summary>The page a browser screen shows; the same page opens the same screen.</summary>
Public Class BrowserScreenSubject
    Inherits ScreenSubject

    Public Property Address As String

    ''' <summary>
    ''' Any BrowserScreenSubject, including a subclass, matches when Address is equal. GroupKey is
    ''' not compared, so the same page opens one screen whichever group asked for it.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is BrowserScreenSubject AndAlso DirectCast(obj, BrowserScreenSubject).Address = Address
    End Function

    ''' <summary>
    ''' Nothing hashes as an empty string, consistent with VB's = treating Nothing and an empty
    ''' string as the same address.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return If(Address, "").GetHashCode()
    End Function
End Class
