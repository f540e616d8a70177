' The program's help, opened through the help system that the help module registers in the container.
Public NotInheritable Class HTMLHelp
    Private Shared _help As HtmlHelpSystem
    Private Shared _eventAggregator As IEventAggregator

    Public Shared Sub initHelpSystem(container As IUnityContainer)
        _help = container.Resolve(Of HtmlHelpSystem)()
        _eventAggregator = container.Resolve(Of IEventAggregator)()
    End Sub

    ' True on the first start of each program version; a marker file in the working folder remembers it.
    Public Shared Function ShowWhatsNewOnLoad() As Boolean
        Dim marker = Path.Combine(ResourceHelper.AspenWorkingFolder, "WhatsNew." & GetType(HTMLHelp).Assembly.GetName().Version.ToString() & ".shown")
        If File.Exists(marker) Then Return False
        File.WriteAllText(marker, String.Empty)
        Return True
    End Function

    ' The topic's local page opens in the browser screen.
    Public Shared Sub HtmlHelpExecuted(topic As Integer)
        _eventAggregator.GetEvent(Of ShowScreenEvent)().Publish(New ShowScreenEventArgs With {
            .ScreenFactoryKey = FlarenetScreenFactoryKeys.BrowserScreenKey,
            .ScreenSubject = New BrowserScreenSubject With {.Address = _help.TopicPage(topic)}})
    End Sub

    Public Shared Sub closeHelpSystem()
        _help = Nothing
    End Sub
End Class
