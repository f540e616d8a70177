''' <summary>Exports the current case to the program's XML exchange file (the legacy XML export, in the TcA_Scms unit set).</summary>
Public Class ExportWizard
    Inherits FileWizard

    Public Sub New()
        MyBase.New("Export Case", "Choose the XML exchange file to write the current case to.", "Export",
                   FnetResources.Resources.Flarent_XML_Files & " (*.xml)|*.xml", True, FnetResources.ResourceHelper.AspenWorkingFolder)
    End Sub

    Protected Overrides Function Accept(path As String) As Boolean
        Try
            FlarenetApplication.Instance.CreateOldXML(path)
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, FnetResources.Resources.Error_OldXmlExport & " " & ex.Message, Title)
            Return False
        End Try
    End Function
End Class
