' Supplies the Databases navigation group: a header, a group key and three tree nodes, one each
' for the components, pipe schedule and fittings database editors. The constructor builds the
' nodes before it subscribes, so an enable or disable message can find them. Each message then
' sets the IsEnabled of every one of those nodes it finds to the message's status.
Imports System.Collections.ObjectModel
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports AspenTech.Visualisation.CommonShell


Public Class DatabaseNavigatorViewModel
	Inherits SimpleTreeNavigatorViewModel

	''' <summary>
	''' The aggregator is used only during construction, where it is handed to each node and to the
	''' subscription. It is not stored on the view model.
	''' </summary>
	Public Sub New(ByVal eventAggregator As IEventAggregator)
		MyBase.New()

		CreateDatabaseViewsNode(eventAggregator)
		SubscribeEvents(eventAggregator)
	End Sub


	Public ReadOnly Property Header() As String
		Get
			Return FnetResources.Resources.Header_DatabasesNavigationGroup
		End Get
	End Property

	Public ReadOnly Property GroupKey() As String
		Get
			Return FlarenetNavigationGroupKeys.DatabasesGroup
		End Get

	End Property


	Private Sub CreateDatabaseViewsNode(ByVal eventAggregator As IEventAggregator)
		AddChildNode(Children, eventAggregator, FnetResources.Resources.Caption_Components_DataBase_Editor, FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey, "DatabaseComponents-16.ico")
		AddChildNode(Children, eventAggregator, FnetResources.Resources.Caption_Pipe_Schedule_DataBase_Editor, FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey, "DatabasePipeSchedule-16.ico")
		AddChildNode(Children, eventAggregator, FnetResources.Resources.Caption_Fittings_DataBase_Editor, FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey, "DatabasePipeFittings-16.ico")
	End Sub

	Private Sub AddChildNode(ByVal collection As NavigatorTreeNodeCollection, ByVal eventAggregator As IEventAggregator, ByVal text As String, ByVal factoryKey As String, ByVal imageFile As String)
		Dim treeNode As New SimpleNavigatorTreeNode()

		treeNode.Text = text
		treeNode.EventAggregator = eventAggregator
		treeNode.ScreenFactoryKey = factoryKey
		' Every node's subject carries this navigator's group key, so the screen it opens is given
		' the Databases group key.
		treeNode.ScreenSubject = New FlarenetScreenSubject(GroupKey)

		' A null or empty image name leaves Image unset.
		If Not String.IsNullOrEmpty(imageFile) Then
			Dim bitmap As System.Windows.Media.Imaging.BitmapImage = Nothing
			' Any failure while building the bitmap is swallowed and bitmap stays Nothing. The
			' node is then added without an image instead of stopping the navigator from being
			' built.
			Try
				bitmap = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/" & imageFile))
			Catch ex As Exception
			End Try
			treeNode.Image = bitmap
		End If

		collection.Add(treeNode)
	End Sub

	Private Sub SubscribeEvents(ByVal eventAggregator As IEventAggregator)
		eventAggregator.GetEvent(Of EnableDatabaseNavigatorViewEvent)().Subscribe(AddressOf EnableDatabaseNavigatorView)
	End Sub

	Private Sub EnableDatabaseNavigatorView(ByVal args As EnableDatabaseNavigatorViewEventArgs)

		Dim enabled As Boolean = args.Status

		' Each node is found by its factory key, taking the first match only. A missing node is
		' skipped and raises no error.
		Dim componentDB As SimpleNavigatorTreeNode = Children.OfType(Of SimpleNavigatorTreeNode).FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey)
		If Not componentDB Is Nothing Then
			componentDB.IsEnabled = enabled
		End If

		Dim pipeScheduleDB As SimpleNavigatorTreeNode = Children.OfType(Of SimpleNavigatorTreeNode).FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey)
		If Not pipeScheduleDB Is Nothing Then
			pipeScheduleDB.IsEnabled = enabled
		End If

		Dim pipeFittingsDB As SimpleNavigatorTreeNode = Children.OfType(Of SimpleNavigatorTreeNode).FirstOrDefault(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey)
		If Not pipeFittingsDB Is Nothing Then
			pipeFittingsDB.IsEnabled = enabled
		End If

	End Sub

End Class
