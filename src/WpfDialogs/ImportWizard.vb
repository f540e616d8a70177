''' <summary>Imports a case from the program's XML exchange file (the legacy XML export, see LegacyCaseReader) as a new, unsaved case.</summary>
Public Class ImportWizard
    Inherits FileWizard

    ''' <summary>Raised after a case was imported, for the main window to show it.</summary>
    Public Shared Event ShowPFDAfterImport(isNewCase As Boolean)

    Public Sub New()
        MyBase.New("Import Case", "Choose the XML exchange file to import. The imported case replaces the current one.", "Import",
                   FnetResources.Resources.Flarent_XML_Files & " (*.xml)|*.xml", False, FnetResources.ResourceHelper.ExampleCasesFolder)
    End Sub

    Protected Overrides Function Accept(path As String) As Boolean
        Dim app = FlarenetApplication.Instance, old = app.CurrentCase
        If old IsNot Nothing AndAlso old.IsDirty AndAlso MessageBox.Show(Me, "The current case has unsaved changes. Replace it with the imported case?",
                                                                          Title, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return False
        Try
            app.CurrentCase = LegacyCaseReader.Read(path)
        Catch ex As Exception
            MessageBox.Show(Me, String.Format("{0} could not be imported. {1}", path, ex.Message), Title)
            Return False
        End Try
        RaiseEvent ShowPFDAfterImport(True)
        Return True
    End Function
End Class
