' Shell bootstrapper that keeps the base container setup and supplies a FlarenetModuleCatalog as
' the module catalog.
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Presentation
Imports Microsoft.Practices.Composite.Modularity
Imports Common.HelperFunctions
Imports Microsoft.Practices.Composite.UnityExtensions
Imports AspenTech.Visualisation.CommonShell

Public Class FlarenetBootstrapper
    Inherits CommonShellBootstrapper

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub ConfigureContainer()
        MyBase.ConfigureContainer()

    End Sub

    Protected Overrides Function GetModuleCatalog() As IModuleCatalog
        ' Each call returns a new catalog instance.
        Return New FlarenetModuleCatalog()
    End Function

End Class
