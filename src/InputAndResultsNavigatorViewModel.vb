' Builds the navigation tree for the inputs and results group and keeps it in step with
' application events published through the event aggregator. The constructor creates four
' top-level nodes, each holding leaf nodes that carry the aggregator, a screen factory key and a
' FlarenetScreenSubject tagged with GroupKey. Pipe events add, rename or remove pipe-detail
' children under three results leaves: physical properties, pressure/flow summary and
' compositions. Data-logger events do the same for strip-chart children under the data logger
' leaf. The handlers find their parent leaf by its position in Children and then by
' ScreenFactoryKey, and scenario and solver state decide whether the pipe children are shown.
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Composite.Events
Imports FnetResources
Imports FlarenetInfrastructure
Imports System.Windows.Media.Imaging

Public Class InputAndResultsNavigatorViewModel
    Inherits SimpleTreeNavigatorViewModel


    ''' <summary>
    ''' Aggregator shared by every node built here and by the subscriptions. Each leaf receives this
    ''' same instance, either from the field or from the constructor argument it was copied from.
    ''' </summary>
    Private m_eventAggregator As IEventAggregator

    ''' <summary>
    ''' The creation order fixes the top-level indexes: 0 is inputs, 1 is results summary, 2 is
    ''' databases, 3 is dynamics. UpdateSubNode, DeleteAllPipeNodes and SetPipeNodeStatus reach the results
    ''' node as Children(1), and the data-logger handlers the dynamics node as Children(3), so reordering
    ''' these calls breaks them.
    ''' </summary>
    Public Sub New(eventAggregator As IEventAggregator)
        ' Must be assigned before the Create calls, since three of them read the field. Otherwise
        ' their leaves would get Nothing as their aggregator.
        Me.m_eventAggregator = eventAggregator
        CreateInputsViewsNode()
        CreateSummaryViewsNode()
        CreateDatabaseViewsNode(eventAggregator)
        CreateDynamicViewsNode()
        ' Subscriptions come after the tree is built because every handler indexes Children
        ' directly and would fail on an empty tree. The overload with an argument wires only the
        ' database event, and the one without wires all the rest through the field.
        SubscribeEvents(eventAggregator)
        SubscribeEvents()
    End Sub

    Public ReadOnly Property Header As String
        Get
            Return Resources.Header_InputAndResultsNavigationGroup
        End Get
    End Property

    ''' <summary>
    ''' Every FlarenetScreenSubject created in this class, for fixed leaves, pipe nodes and
    ''' strip-chart nodes alike, is constructed with this key.
    ''' </summary>
    Public ReadOnly Property GroupKey As String
        Get
            Return FlarenetNavigationGroupKeys.InputAndResultsGroup
        End Get
    End Property

    ''' <summary>
    ''' Top-level index 0. The parent node itself gets no factory key, event aggregator or subject;
    ''' only its five leaves do.
    ''' </summary>
    Private Sub CreateInputsViewsNode()
        Dim node = New SimpleNavigatorTreeNode()
        node.Text = Resources.Caption_NavigationInputsNode
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Components, FlarenetScreenFactoryKeys.ComponentsScreenKey, "DataComponents-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Pipes, FlarenetScreenFactoryKeys.PipesScreenKey, "Pipes-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Scenarios, FlarenetScreenFactoryKeys.ScenariosScreenKey, "Scenario-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Sources, FlarenetScreenFactoryKeys.SourcesScreenKey, "Sources-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Nodes, FlarenetScreenFactoryKeys.NodesScreenKey, "Nodes-16.ico")
        Me.Children.Add(node)
    End Sub

    ''' <summary>
    ''' Uses the aggregator passed in rather than the field, though the constructor passes the same
    ''' instance. The three leaves it creates are the ones EnableDatabaseNavigatorView toggles.
    ''' </summary>
    Private Sub CreateDatabaseViewsNode(ByVal eventAggregator As IEventAggregator)
        Dim node = New SimpleNavigatorTreeNode()
        node.Text = Resources.Header_DatabasesNavigationGroup
        AddChildNode(node.Children, eventAggregator, Resources.Caption_Components_DataBase_Editor, FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey, "DatabaseComponents-16.ico")
        AddChildNode(node.Children, eventAggregator, Resources.Caption_Pipe_Schedule_DataBase_Editor, FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey, "DatabasePipeSchedule-16.ico")
        AddChildNode(node.Children, eventAggregator, Resources.Caption_Fittings_DataBase_Editor, FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey, "DatabasePipeFittings-16.ico")
        Me.Children.Add(node)
    End Sub

    ''' <summary>
    ''' Top-level index 1. Its physical properties, pressure/flow summary and compositions leaves
    ''' are the parents of all pipe-detail nodes. The order of the leaves within this node does not
    ''' matter, because the handlers look them up by factory key.
    ''' </summary>
    Private Sub CreateSummaryViewsNode()
        Dim node = New SimpleNavigatorTreeNode()
        node.Text = Resources.Caption_NavigationResultsNode
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Messages, FlarenetScreenFactoryKeys.MessagesScreenKey, "ResultsMessages-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Pressure_Flow_Summary, FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey, "ResultsPressureFlowSummary2-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Physical_Properties, FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey, "ResultsPhysicalProperties-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Compositions, FlarenetScreenFactoryKeys.CompositionsScreenKey, "ResultsCompositions-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_View_Profile, FlarenetScreenFactoryKeys.ProfileScreenKey, "ResultsProfilePlot-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Flow_Map, FlarenetScreenFactoryKeys.FlowMapScreenKey, "ResultsFlowMap-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Scenario_Summary, FlarenetScreenFactoryKeys.ScenarioSummaryScreenKey, "ResultsScenarioSummary-16.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_KODrums, FlarenetScreenFactoryKeys.KODrumsScreenKey, "KODrumSummary.ico")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_SourceSummary, FlarenetScreenFactoryKeys.SourceSummaryScreenKey, "SourceSummary.ico")
        Me.Children.Add(node)
    End Sub

    ''' <summary>
    ''' Top-level index 3. An empty image name makes AddChildNode skip the image entirely. The data
    ''' logger leaf is the parent of all strip-chart nodes.
    ''' </summary>
    Private Sub CreateDynamicViewsNode()
        Dim node = New SimpleNavigatorTreeNode()
        node.Text = Resources.Caption_NavigationDynamicNode
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Data_Logger, FlarenetScreenFactoryKeys.DataLoggerScreenKey, "")
        AddChildNode(node.Children, m_eventAggregator, Resources.Caption_Dynamic_Source, FlarenetScreenFactoryKeys.DynamicSourcesScreenKey, "")
        Me.Children.Add(node)
    End Sub


    ''' <summary>
    ''' Creates one leaf and appends it to the given collection. The image is loaded from the
    ''' OtherImages folder of the FnetResources assembly via a pack URI.
    ''' </summary>
    Private Sub AddChildNode(collection As NavigatorTreeNodeCollection, eventAggregator As IEventAggregator,
                             text As String, factoryKey As String, imageFile As String)


        Dim node As New SimpleNavigatorTreeNode()
        node.Text = text
        node.EventAggregator = eventAggregator
        node.ScreenFactoryKey = factoryKey
        node.ScreenSubject = New FlarenetScreenSubject(Me.GroupKey)
        ' With a null or empty name the Image property is never assigned.
        If Not String.IsNullOrEmpty(imageFile) Then
            Dim image As BitmapImage = Nothing
            ' If the BitmapImage constructor throws, the exception is swallowed and the node gets
            ' Nothing as its image. The node is still added, so a bad icon name does not stop the
            ' tree from being built.
            Try
                image = New BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/" & imageFile))
            Catch ex As Exception

            End Try

            node.Image = image
        End If

        collection.Add(node)
    End Sub

    ''' <summary>
    ''' DisablePipeNodesEvent is routed to DisableAllPipeNodes, and ExpendDataLoggerNodesEvent to
    ''' ExpandDataLoggerNodes.
    ''' </summary>
    Private Sub SubscribeEvents()

        m_eventAggregator.GetEvent(Of SavePhasePropertiesChangedEvent).Subscribe(AddressOf SavePhasePropertiesChanged)
        m_eventAggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        m_eventAggregator.GetEvent(Of DisablePipeNodesEvent).Subscribe(AddressOf Me.DisableAllPipeNodes)
        m_eventAggregator.GetEvent(Of UpdateNavigationPaneNodeEvent).Subscribe(AddressOf UpdateSubNode)
        m_eventAggregator.GetEvent(Of DeletePipeNodesEvent).Subscribe(AddressOf DeleteAllPipeNodes)
        m_eventAggregator.GetEvent(Of AddDataLoggerChildNodeWhenLoadEvent).Subscribe(AddressOf AddDataLoggerChildNodeWhenLoad)
        m_eventAggregator.GetEvent(Of AddDataLoggerChildNodeEvent).Subscribe(AddressOf AddDataLoggerChildNode)
        m_eventAggregator.GetEvent(Of SelectDataLoggerChildNodeEvent).Subscribe(AddressOf SelectDataLoggerChildNode)
        m_eventAggregator.GetEvent(Of DeleteDataLoggerChildNodeEvent).Subscribe(AddressOf DeleteDataLoggerChildNode)
        m_eventAggregator.GetEvent(Of ExpendDataLoggerNodesEvent).Subscribe(AddressOf ExpandDataLoggerNodes)
        m_eventAggregator.GetEvent(Of UpdateDataLoggerNameEvent).Subscribe(AddressOf UpdateDataLoggerName)
        m_eventAggregator.GetEvent(Of DeleteAllDataLoggerNodesEvent).Subscribe(AddressOf DeleteAllDataLoggerNodes)

    End Sub
    Private Sub SubscribeEvents(eventAggregator As IEventAggregator)
        eventAggregator.GetEvent(Of EnableDatabaseNavigatorViewEvent).Subscribe(AddressOf EnableDatabaseNavigatorView)
    End Sub

    ''' <summary>
    ''' Enables or disables the physical properties and compositions leaves and their direct
    ''' children together, using args.Status. The pressure/flow summary leaf is left untouched. A
    ''' leaf that cannot be found is skipped rather than causing an error.
    ''' </summary>
    Private Sub SavePhasePropertiesChanged(args As SavePhasePropertiesChangedEventArgs)
        Dim status As Boolean = args.Status
        Dim nodes = Children(1).Children
        Dim node As SimpleNavigatorTreeNode

        node = nodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey)

        If node IsNot Nothing Then
            node.IsEnabled = status
            For Each pNode As SimpleNavigatorTreeNode In node.Children
                pNode.IsEnabled = status
            Next
        End If

        node = nodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.CompositionsScreenKey)

        If node IsNot Nothing Then
            node.IsEnabled = status
            For Each cNode As SimpleNavigatorTreeNode In node.Children
                cNode.IsEnabled = status
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same construction as AddDataLoggerChildNode, used when loading. It ends by collapsing the
    ''' data logger leaf instead of selecting the new child. It assumes the data logger leaf exists
    ''' under Children(3).
    ''' </summary>
    Private Sub AddDataLoggerChildNodeWhenLoad(args As AddDataLoggerChildNodeEventArgs)
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)

        Dim node = New SimpleNavigatorTreeNode()
        Dim screensubject = New FlarenetScreenSubject(Me.GroupKey)
        screensubject.MyDataLogger = args.MyDataLogger
        node.ScreenFactoryKey = FlarenetScreenFactoryKeys.StripChartScreenKey
        ' The subject name is the logger name with its spaces removed. For example, "Logger 1"
        ' becomes "StripChartLogger1". Trim then strips only any other leading or trailing
        ' whitespace that remains.
        screensubject.PipeName = "StripChart" + args.MyDataLogger.Name.Replace(" ", "").Trim()
        node.Text = args.MyDataLogger.Name
        node.EventAggregator = m_eventAggregator
        node.ScreenSubject = screensubject
        dataLoggerNode.Children.Add(node)
        dataLoggerNode.IsExpanded = False

    End Sub
    ''' <summary>
    ''' Adds a strip-chart child for a newly created logger and selects it. Nothing checks for an
    ''' existing child with the same name, so a repeated name gives two children.
    ''' </summary>
    Private Sub AddDataLoggerChildNode(args As AddDataLoggerChildNodeEventArgs)
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)

        Dim node = New SimpleNavigatorTreeNode()
        Dim screensubject = New FlarenetScreenSubject(Me.GroupKey)
        screensubject.MyDataLogger = args.MyDataLogger
        node.ScreenFactoryKey = FlarenetScreenFactoryKeys.StripChartScreenKey
        screensubject.PipeName = "StripChart" + args.MyDataLogger.Name.Replace(" ", "").Trim()
        node.Text = args.MyDataLogger.Name
        node.EventAggregator = m_eventAggregator
        node.ScreenSubject = screensubject
        dataLoggerNode.Children.Add(node)
        node.IsSelected = True
    End Sub
    ''' <summary>
    ''' Selects every child whose Text equals nodeName exactly, so duplicate names all become
    ''' selected. Other children are not deselected here.
    ''' </summary>
    Private Sub SelectDataLoggerChildNode(nodeName As String)
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)
        For Each node As SimpleNavigatorTreeNode In dataLoggerNode.Children
            If node.Text = nodeName Then
                node.IsSelected = True
            End If
        Next


    End Sub
    ''' <summary>
    ''' Removes only the first child whose Text matches with an ordinal, case-sensitive comparison.
    ''' If there is no match, nothing happens.
    ''' </summary>
    Private Sub DeleteDataLoggerChildNode(name As String)
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)
        Dim node = dataLoggerNode.Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.Text.Equals(name))
        If node IsNot Nothing Then
            dataLoggerNode.Children.Remove(node)
        End If

    End Sub
    Private Sub ExpandDataLoggerNodes()
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)
        dataLoggerNode.IsExpanded = True
    End Sub
    ''' <summary>
    ''' Renames whichever strip-chart child is currently selected, or does nothing if none is. Only
    ''' the displayed Text changes, while the subject's PipeName keeps the name it was given when
    ''' the node was created.
    ''' </summary>
    Private Sub UpdateDataLoggerName(newName As String)
        Dim dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)
        Dim nodes = dataLoggerNode.Children.OfType(Of SimpleNavigatorTreeNode)()
        Dim myNode As SimpleNavigatorTreeNode = nodes.FirstOrDefault(Function(p) p.IsSelected)
        If myNode IsNot Nothing Then
            myNode.Text = newName
        End If

    End Sub
    ''' <summary>
    ''' Applies one add, delete or rename operation to the same pipe under each of the three results
    ''' leaves. Each leaf passes its own screen parent, so the copies get distinct screen names.
    ''' </summary>
    Private Sub UpdateSubNode(args As UpdateNavigationPaneNodeEventArgs)
        Dim pipeName As String = args.PipeName
        Dim oldName As String = args.OldName
        Dim screenParent As FlarenetFramework.Common.en_ScreenParent
        Dim operation As FlarenetFramework.Common.en_NodeOperator = args.NodeOperation
        Dim resultNodes = Me.Children(1).Children
        ' Attaches ScenarioPropertyChanged to whichever scenario is current at the time of this
        ' call. Later CollectDetailedResults changes on that scenario then show or hide the pipe
        ' children.
        AddHandler FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentScenario.PropertyChanged, AddressOf Me.ScenarioPropertyChanged
        Dim node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey)

        screenParent = FlarenetFramework.Common.en_ScreenParent.PhysicalProperty
        UpdateSubNodeInternal(node, m_eventAggregator, pipeName, oldName, FlarenetScreenFactoryKeys.PipeDetailResultScreenKey, screenParent, operation)

        node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey)

        screenParent = FlarenetFramework.Common.en_ScreenParent.PressureFlowSummary
        UpdateSubNodeInternal(node, m_eventAggregator, pipeName, oldName, FlarenetScreenFactoryKeys.PipeDetailResultScreenKey, screenParent, operation)

        node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.CompositionsScreenKey)

        screenParent = FlarenetFramework.Common.en_ScreenParent.Composition
        UpdateSubNodeInternal(node, m_eventAggregator, pipeName, oldName, FlarenetScreenFactoryKeys.PipeDetailResultScreenKey, screenParent, operation)


    End Sub

    ''' <summary>
    ''' Clears the pipe children of all three results leaves. It assumes each leaf exists, because
    ''' it dereferences the lookup result without a check.
    ''' </summary>
    Private Sub DeleteAllPipeNodes()
        Dim resultNodes = Me.Children(1).Children

        Dim node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey)
        node.Children.Clear()
        node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey)
        node.Children.Clear()
        node = resultNodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.CompositionsScreenKey)
        node.Children.Clear()


    End Sub

    ''' <summary>
    ''' First collapses all four top-level nodes, not only the dynamics one. It then removes every
    ''' strip-chart child from the data logger leaf.
    ''' </summary>
    Private Sub DeleteAllDataLoggerNodes()
        Dim dataNodes = Children
        Dim dataLoggerNode As SimpleNavigatorTreeNode

        For Each treeNode In dataNodes
            treeNode.IsExpanded = False
        Next

        dataLoggerNode = Children(3).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.DataLoggerScreenKey)
        If dataLoggerNode.Children.Count > 0 Then
            dataLoggerNode.Children.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Disabling here means hiding the pipe children and collapsing their parents through
    ''' SetPipeNodeStatus, not setting IsEnabled.
    ''' </summary>
    Private Sub DisableAllPipeNodes()
        Me.SetPipeNodeStatus(False)
    End Sub
    ''' <summary>
    ''' Sets IsEnabled on each of the three database editor leaves under Children(2) from
    ''' args.Status. Any leaf that cannot be found is skipped.
    ''' </summary>
    Private Sub EnableDatabaseNavigatorView(args As EnableDatabaseNavigatorViewEventArgs)
        Dim status As Boolean = args.Status

        Dim node As SimpleNavigatorTreeNode

        node = Children(2).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey)
        If node IsNot Nothing Then
            node.IsEnabled = status
        End If

        node = Children(2).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey)
        If node IsNot Nothing Then
            node.IsEnabled = status
        End If

        node = Children(2).Children.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey)
        If node IsNot Nothing Then
            node.IsEnabled = status
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on the operation. Add and Delete are matched explicitly, and every other value is
    ''' treated as a rename from oldname to text. Add always uses the field aggregator and the
    ''' pipe-detail key.
    ''' </summary>
    Private Sub UpdateSubNodeInternal(node As SimpleNavigatorTreeNode, eventAggregator As IEventAggregator,
                             text As String, oldname As String, factoryKey As String, parentscreen As FlarenetFramework.Common.en_ScreenParent, operation As FlarenetFramework.Common.en_NodeOperator)


        Select Case operation
            Case FlarenetFramework.Common.en_NodeOperator.Add
                AddPipeChildNode(node.Children, m_eventAggregator, text, FlarenetScreenFactoryKeys.PipeDetailResultScreenKey, parentscreen)
            Case FlarenetFramework.Common.en_NodeOperator.Delete
                DeletePipeChildNode(node, text)
            Case Else
                UpdatePipeChildNode(node, oldname, text)
        End Select
    End Sub
    ''' <summary>
    ''' Creates a PipeNode whose ScreenName is the parent prefix plus the pipe name. Its subject
    ''' records the pipe name and the parent screen. Nothing checks for duplicates, so adding the
    ''' same pipe twice gives two children.
    ''' </summary>
    Private Sub AddPipeChildNode(collection As NavigatorTreeNodeCollection, eventAggregator As IEventAggregator,
                             text As String, factoryKey As String, parentscreen As FlarenetFramework.Common.en_ScreenParent)
        Dim node As New PipeNode() With {.ScreenName = GeneratePipeScreenKey(parentscreen, text)}
        Dim screensubject = New FlarenetScreenSubject(Me.GroupKey)
        screensubject.PipeName = text
        screensubject.ScreenParent = parentscreen
        node.Text = text
        node.EventAggregator = eventAggregator
        node.ScreenFactoryKey = factoryKey
        node.ScreenSubject = screensubject


        collection.Add(node)
    End Sub
    ''' <summary>
    ''' Removes the first child whose Text equals name using an ordinal, case-sensitive comparison.
    ''' If there is no match, nothing happens.
    ''' </summary>
    Private Sub DeletePipeChildNode(node As SimpleNavigatorTreeNode, name As String)
        Dim pipeToDelete As SimpleNavigatorTreeNode
        pipeToDelete = node.Children.OfType(Of SimpleNavigatorTreeNode).FirstOrDefault(Function(p) p.Text.Equals(name))
        If pipeToDelete IsNot Nothing Then
            node.Children.Remove(pipeToDelete)
        End If

    End Sub
    ''' <summary>
    ''' Only PipeNode children are searched. Text and the subject's PipeName both become the new
    ''' name, but ScreenName keeps the value built from the old name.
    ''' </summary>
    Private Sub UpdatePipeChildNode(node As SimpleNavigatorTreeNode, oldname As String, newname As String)
        Dim pipenode = node.Children.OfType(Of PipeNode)().FirstOrDefault(Function(p) p.Text.Equals(oldname))
        If pipenode IsNot Nothing Then
            pipenode.Text = newname

            CType(pipenode.ScreenSubject, FlarenetScreenSubject).PipeName = newname
        End If
    End Sub

    ''' <summary>
    ''' Maps the parent screen to a prefix, so PhysicalProperty with pipe "P1" gives "PropertyP1"
    ''' and Composition gives "CompositionP1". Every other value, including PressureFlowSummary,
    ''' falls through to the "Pressure" prefix, giving "PressureP1".
    ''' </summary>
    Private Function GeneratePipeScreenKey(parentScreen As FlarenetFramework.Common.en_ScreenParent, pipeName As String) As String
        Dim screenName As String
        Select Case parentScreen
            Case FlarenetFramework.Common.en_ScreenParent.PhysicalProperty
                screenName = "Property" + pipeName
            Case FlarenetFramework.Common.en_ScreenParent.Composition
                screenName = "Composition" + pipeName
            Case Else ' FlarenetFramework.Common.en_ScreenParent.PressureFlowSummary
                screenName = "Pressure" + pipeName
        End Select

        Return screenName

    End Function
    ''' <summary>
    ''' Reacts only to CollectDetailedResults, matched case-insensitively. When the solver engine is
    ''' Flarenet the pipe children are hidden whatever the value. Otherwise they follow the
    ''' property's boolean value, so true shows and expands them.
    ''' </summary>
    Private Sub ScenarioPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim oScenario As FlarenetFramework.Scenario = CType(sender, FlarenetFramework.Scenario)

        If String.Compare(e.PropertyName, "CollectDetailedResults", True) = 0 Then
            Dim collectResultsPropVar = CType(oScenario.PropertyByName(e.PropertyName), FlarenetFramework.BooleanSimVar)
            If FlarenetFramework.FlarenetApplication.Instance.GetSolver().SolverEngine = FlarenetFramework.Common.en_SolverOption.Flarenet Then
                Me.SetPipeNodeStatus(False)
            Else
                Me.SetPipeNodeStatus(collectResultsPropVar.Value)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the same rule to the scenario that has just become current. Flarenet hides the pipe
    ''' children, and any other solver uses that scenario's CollectDetailedResults.
    ''' </summary>
    Private Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If FlarenetFramework.FlarenetApplication.Instance.GetSolver().SolverEngine = FlarenetFramework.Common.en_SolverOption.Flarenet Then
            Me.SetPipeNodeStatus(False)
        Else
            Me.SetPipeNodeStatus(FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults)
        End If
    End Sub

    ''' <summary>
    ''' For each of the three results leaves, sets IsExpanded and every child's IsVisible to the
    ''' same flag. The leaves themselves stay visible. It assumes all three leaves exist and that
    ''' every child can be cast to SimpleNavigatorTreeNode.
    ''' </summary>
    Private Sub SetPipeNodeStatus(visible As Boolean)

        Dim node As SimpleNavigatorTreeNode = Nothing
        Dim nodes = Children(1).Children
        Dim childnode As NavigatorTreeNode

        node = nodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey)
        node.IsExpanded = visible
        For Each childnode In node.Children
            CType(childnode, SimpleNavigatorTreeNode).IsVisible = visible
        Next

        node = nodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey)
        node.IsExpanded = visible
        For Each childnode In node.Children
            CType(childnode, SimpleNavigatorTreeNode).IsVisible = visible
        Next

        node = nodes.OfType(Of SimpleNavigatorTreeNode)().FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.CompositionsScreenKey)
        node.IsExpanded = visible
        For Each childnode In node.Children
            CType(childnode, SimpleNavigatorTreeNode).IsVisible = visible
        Next


    End Sub

End Class
