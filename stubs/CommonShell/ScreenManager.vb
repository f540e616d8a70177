' Stand-in for the CommonShell shell framework: the screens of a shell window, their tabs and panes, and their saved layout.
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

Namespace AspenTech.Visualisation.CommonShell.Infrastructure.Wpf

    ' Documents are tabs in the middle; docked screens are tabs in the left, right and bottom panes.
    Public Class ScreenManager

        Private ReadOnly _window As CommonShellWindow
        Private ReadOnly _hosts As New Dictionary(Of ScreenLocation, TabControl)
        Friend ReadOnly Workspace As New DockPanel()

        Friend Sub New(window As CommonShellWindow)
            _window = window
            Workspace.Children.Add(window.NavigatorBar)
            For Each location In {ScreenLocation.DockToBottom, ScreenLocation.DockToLeft, ScreenLocation.DockToRight, ScreenLocation.Default}
                Dim host As New TabControl()
                If location = ScreenLocation.DockToBottom Then host.Height = 200 Else If location <> ScreenLocation.Default Then host.Width = 250
                If location <> ScreenLocation.Default Then
                    host.Visibility = Visibility.Collapsed
                    DockPanel.SetDock(host, If(location = ScreenLocation.DockToBottom, Dock.Bottom, If(location = ScreenLocation.DockToLeft, Dock.Left, Dock.Right)))
                End If
                AddHandler host.SelectionChanged, Sub(sender, e) If e.OriginalSource Is host Then OnSelectionChanged(host)
                _hosts.Add(location, host)
                Workspace.Children.Add(host)
            Next
        End Sub

        Public ReadOnly Property ActiveScreen As ScreenContentControl
        Public ReadOnly Property ActiveDocumentScreen As ScreenContentControl

        Private ReadOnly Property Tabs As IEnumerable(Of TabItem)
            Get
                Return _hosts.Values.SelectMany(Function(h) h.Items.OfType(Of TabItem)())
            End Get
        End Property

        Public ReadOnly Property Screens As IEnumerable(Of ScreenContentControl)
            Get
                Return Tabs.Select(Function(t) DirectCast(t.Content, ScreenContentControl))
            End Get
        End Property

        ' Activates the open screen for this key, pane and subject, or creates, initializes and shows a new one.
        Public Function ShowScreen(screenFactoryKey As String, paneName As String, subject As ScreenSubject, state As ScreenState,
                                   location As ScreenLocation, size As Size, createNewTab As Boolean) As ScreenContentControl
            Dim screen = Screens.FirstOrDefault(Function(s) s.ScreenFactoryKey = screenFactoryKey AndAlso s.PaneName = paneName AndAlso Equals(s.ScreenSubject, subject))
            If screen Is Nothing Then
                If Not createNewTab AndAlso Not String.IsNullOrEmpty(paneName) Then
                    Dim previous = FindScreenByPaneName(paneName, False)
                    If previous IsNot Nothing Then CloseScreen(previous)
                End If
                screen = _window.Container.Resolve(Of IScreenFactoryCatalog)().CreateScreen(screenFactoryKey)
                screen.ScreenFactoryKey = screenFactoryKey
                screen.PaneName = paneName
                screen.Location = location
                screen.InitializeScreen(_window.Container, subject, state)
                Dim host = _hosts(location)
                If location = ScreenLocation.DockToBottom Then
                    If size.Height > 0 Then host.Height = size.Height
                ElseIf location <> ScreenLocation.Default AndAlso size.Width > 0 Then
                    host.Width = size.Width
                End If
                Dim title As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
                title.SetBinding(TextBlock.TextProperty, New Binding("Header") With {.Source = screen})
                Dim closeButton As New Button With {.Content = "×", .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(3, 0, 3, 0),
                    .BorderThickness = New Thickness(0), .Background = Brushes.Transparent}
                AddHandler closeButton.Click, Sub() CloseScreen(screen)
                Dim header As New StackPanel With {.Orientation = Orientation.Horizontal}
                header.Children.Add(title)
                header.Children.Add(closeButton)
                AddHandler screen.GotKeyboardFocus, Sub() _ActiveScreen = screen
                host.Items.Add(New TabItem With {.Header = header, .Content = screen})
                host.Visibility = Visibility.Visible
            End If
            Activate(screen)
            Return screen
        End Function

        Public Function FindScreenByPaneName(paneName As String, activate As Boolean) As ScreenContentControl
            Dim screen = Screens.FirstOrDefault(Function(s) s.PaneName = paneName)
            If activate AndAlso screen IsNot Nothing Then Me.Activate(screen)
            Return screen
        End Function

        Public Sub Activate(screen As ScreenContentControl)
            Dim tab = Tabs.First(Function(t) t.Content Is screen)
            DirectCast(tab.Parent, TabControl).SelectedItem = tab
            _ActiveScreen = screen
        End Sub

        ' False when the screen is not open here or a Closing handler cancels.
        Public Function CloseScreen(screen As ScreenContentControl) As Boolean
            Dim tab = Tabs.FirstOrDefault(Function(t) t.Content Is screen)
            If tab Is Nothing OrElse Not screen.CanClose() Then Return False
            Dim host = DirectCast(tab.Parent, TabControl)
            host.Items.Remove(tab)
            tab.Content = Nothing
            If host IsNot _hosts(ScreenLocation.Default) AndAlso host.Items.Count = 0 Then host.Visibility = Visibility.Collapsed
            If _ActiveScreen Is screen Then _ActiveScreen = _ActiveDocumentScreen
            screen.RaiseClosed()
            Return True
        End Function

        Private Sub OnSelectionChanged(host As TabControl)
            Dim screen = TryCast(TryCast(host.SelectedItem, TabItem)?.Content, ScreenContentControl)
            If screen IsNot Nothing Then _ActiveScreen = screen
            If host Is _hosts(ScreenLocation.Default) AndAlso screen IsNot _ActiveDocumentScreen Then
                Dim old = _ActiveDocumentScreen
                _ActiveDocumentScreen = screen
                _window.RaiseActiveDocumentScreenChanged(old, screen)
            End If
        End Sub

        ' A subject is written through its simple read/write properties; a screen whose subject holds anything else is left out.
        Friend Function SaveScreens() As String
            Return New XElement("Screens", From s In Screens Where IsWritable(s.ScreenSubject) Select New XElement("Screen",
                New XAttribute("Key", s.ScreenFactoryKey), New XAttribute("Pane", If(s.PaneName, "")),
                New XAttribute("Location", s.Location), New XAttribute("Zoom", s.Zoom),
                If(s.ScreenSubject Is Nothing, Nothing, New XElement("Subject", New XAttribute("Type", s.ScreenSubject.GetType().AssemblyQualifiedName),
                    From p In SubjectProperties(s.ScreenSubject) Let v = p.GetValue(s.ScreenSubject) Where v IsNot Nothing Select New XAttribute(p.Name, v))))).ToString()
        End Function

        Friend Sub RestoreScreens(settings As String)
            _window.CloseAllScreens()
            For Each saved In XElement.Parse(settings).Elements("Screen")
                Dim subject As ScreenSubject = Nothing
                Dim savedSubject = saved.Element("Subject")
                If savedSubject IsNot Nothing Then
                    subject = DirectCast(Activator.CreateInstance(Type.GetType(savedSubject.@Type, True)), ScreenSubject)
                    For Each p In SubjectProperties(subject)
                        Dim value = savedSubject.Attribute(p.Name)?.Value
                        If value Is Nothing Then Continue For
                        p.SetValue(subject, If(p.PropertyType.IsEnum, [Enum].Parse(p.PropertyType, value), Convert.ChangeType(value, p.PropertyType, CultureInfo.InvariantCulture)))
                    Next
                End If
                ShowScreen(saved.@Key, saved.@Pane, subject, New ScreenState With {.Zoom = XmlConvert.ToDouble(saved.@Zoom)},
                           CType([Enum].Parse(GetType(ScreenLocation), saved.@Location), ScreenLocation), New Size(), True)
            Next
        End Sub

        Private Shared Function IsSimple(type As Type) As Boolean
            Return type.IsPrimitive OrElse type.IsEnum OrElse type Is GetType(String) OrElse type Is GetType(Decimal)
        End Function

        Private Shared Function SubjectProperties(subject As ScreenSubject) As IEnumerable(Of PropertyInfo)
            Return subject.GetType().GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso IsSimple(p.PropertyType))
        End Function

        Private Shared Function IsWritable(subject As ScreenSubject) As Boolean
            Return subject Is Nothing OrElse subject.GetType().GetProperties().All(
                Function(p) IsSimple(p.PropertyType) OrElse Not p.CanRead OrElse p.GetIndexParameters().Length > 0 OrElse p.GetValue(subject) Is Nothing)
        End Function
    End Class

End Namespace
