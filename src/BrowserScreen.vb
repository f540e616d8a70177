Imports FlarenetInfrastructure
Imports Microsoft.Practices.Unity

''' <summary>Shows a page (a help topic) in WPF's own browser control.</summary>
Public Class BrowserScreen
    Inherits ScreenContentControl

    ''' <summary>
    ''' The browser is created with the screen and is its whole content; InitializeScreen only
    ''' points it at an address.
    ''' </summary>
    Private ReadOnly _browser As New WebBrowser()

    Public Sub New()
        Content = _browser
    End Sub

    Public Shared Function CreateScreen() As ScreenContentControl
        Return New BrowserScreen()
    End Function

    ''' <summary>
    ''' screenSubject must be a BrowserScreenSubject, or DirectCast throws, and its address must be
    ''' an absolute URI for New Uri. The header is the file name without extension:
    ''' "C:\Help\topic.htm" gives "topic".
    ''' </summary>
    Public Overrides Sub InitializeScreen(container As IUnityContainer, screenSubject As ScreenSubject, screenState As ScreenState)
        MyBase.InitializeScreen(container, screenSubject, screenState)
        Dim address = DirectCast(screenSubject, BrowserScreenSubject).Address
        Header = IO.Path.GetFileNameWithoutExtension(address)
        _browser.Navigate(New Uri(address))
    End Sub
End Class
