' Builds a tree navigator from its view model, taking the header and group key from it. Favorites
' are turned off, both icons load one image and the width is at least 200.
Imports System.Windows.Media.Imaging
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Unity

Public Class InputAndResultsNavigatorView
   Inherits TreeNavigatorView

   <InjectionConstructor>
   Public Sub New(navigatorViewModel As InputAndResultsNavigatorViewModel)
      MyBase.New()

      Header = navigatorViewModel.Header
      Key = navigatorViewModel.GroupKey

      IsFavoritesAllowed = False

      ViewModel = navigatorViewModel

      SmallImage = New BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/FlareNet_icons_views.png"))
      LargeImage = New BitmapImage(New Uri("pack://application:,,,/FnetResources;component/OtherImages/FlareNet_icons_views.png"))

      MinWidth = 200

   End Sub
End Class
