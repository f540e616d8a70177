''' <summary>
''' Shell application whose constructor turns off multiple main windows and selects pseudo-tab
''' navigation in the shared CommonShellPreferences, and which reports FlarenetMainWindow as its
''' main window type.
''' </summary>
Public Class FlarenetShellApplication
    Inherits AspenTech.Visualisation.CommonShell.CommonShellApplication

    Public Sub New(ByVal container As Microsoft.Practices.Unity.IUnityContainer)
        MyBase.New(container)

        AspenTech.Visualisation.CommonShell.CommonShellPreferences.MultipleMainWindowsEnabled = False
        AspenTech.Visualisation.CommonShell.CommonShellPreferences.NavigationMode = AspenTech.Visualisation.CommonShell.ShellNavigationMode.PseudoTabs
    End Sub

    Protected Overrides ReadOnly Property ShellMainWindowType() As System.Type
        Get
            Return GetType(FlarenetMainWindow)
        End Get
    End Property
End Class
