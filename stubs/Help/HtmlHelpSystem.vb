' Stand-in for the HTML help system (AspenTech.HtmlHelp): a topic number maps to a local help page.
Namespace AspenTech.HtmlHelp

    Public Class HtmlHelpSystem
        Private Const ContentsPage As String = "index.html"
        Private Shared ReadOnly Pages As New Dictionary(Of Integer, String) From {{199, ContentsPage}, {200, "whatsnew.html"}}

        Public ReadOnly Property HelpFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HelpPages")

        ' An unknown topic gives the contents page.
        Public Function TopicPage(topic As Integer) As String
            Dim page As String = Nothing
            Return Path.Combine(HelpFolder, If(Pages.TryGetValue(topic, page), page, ContentsPage))
        End Function

        ' Opens an address with the system's default program.
        Public Shared Sub Open(address As String)
            Process.Start(New ProcessStartInfo(address) With {.UseShellExecute = True})
        End Sub
    End Class

End Namespace
