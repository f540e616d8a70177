' Builds the Databases navigator pane from its view model: it copies the header and group key,
' turns favourites off, uses one packed icon for both the small and large image, and fixes the
' width at 200.
Imports System.Windows.Media.Imaging
Imports FlarenetInfrastructure
Imports AspenTech.Visualisation.CommonShell.Wpf
Imports AspenTech.Visualisation.CommonShell


Public Class DatabaseNavigatorView
	Inherits TreeNavigatorView


	''' <summary>
	''' Marks this as the constructor Unity uses, so the container supplies the view model.
	''' </summary>
	<Microsoft.Practices.Unity.InjectionConstructor()> _
	Public Sub New(ByVal viewModel As DatabaseNavigatorViewModel)

		MyBase.New()
		Header = viewModel.Header
		Key = viewModel.GroupKey
		IsFavoritesAllowed = False
		Me.ViewModel = viewModel
		SmallImage = New BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/FlareNet_icons_databases.png"))
		LargeImage = New BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/FlareNet_icons_databases.png"))
		Me.Width = 200.0

	End Sub


End Class
