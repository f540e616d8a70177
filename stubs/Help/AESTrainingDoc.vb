' Stand-in for the training and documentation launcher (AspenTech.AESTraining): opens the addresses
' with the system's default program.
Namespace AspenTech.AESTraining.AESTrainingDoc

    Public Class AESTrainingDoc
        Private Const Site As String = "https://support.vendor.example/"

        Public Sub OpenTraining(product As String, version As String)
            Open("training", product, version)
        End Sub

        Public Sub OpenDocumentation(product As String, family As String, component As String, build As String, version As String)
            Open("documentation", product, version)
        End Sub

        Private Shared Sub Open(kind As String, product As String, version As String)
            HtmlHelp.HtmlHelpSystem.Open(Site & kind & "?product=" & Uri.EscapeDataString(product) & "&version=" & Uri.EscapeDataString(version))
        End Sub
    End Class

End Namespace
