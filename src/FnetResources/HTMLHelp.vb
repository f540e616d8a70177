' The program's help, opened through the help system that the help module registers in the container.
Public NotInheritable Class HTMLHelp
    Private Shared _help As HtmlHelpSystem

    Public Shared Sub initHelpSystem(container As IUnityContainer)
        _help = container.Resolve(Of HtmlHelpSystem)()
    End Sub

    ' True on the first start of each program version; a marker file in the working folder remembers it.
    Public Shared Function ShowWhatsNewOnLoad() As Boolean
        Dim marker = Path.Combine(ResourceHelper.AspenWorkingFolder, "WhatsNew." & GetType(HTMLHelp).Assembly.GetName().Version.ToString() & ".shown")
        If File.Exists(marker) Then Return False
        File.WriteAllText(marker, String.Empty)
        Return True
    End Function

    Public Shared Sub HtmlHelpExecuted(topic As Integer)
        _help.ShowTopic(topic)
    End Sub

    Public Shared Sub closeHelpSystem()
        _help = Nothing
    End Sub
End Class
