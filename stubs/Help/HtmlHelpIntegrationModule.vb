' Stand-in for the HTML help system (AspenTech.HtmlHelp): the module that the application's catalog loads.
Imports Microsoft.Practices.Composite.Modularity
Imports Microsoft.Practices.Unity

Namespace AspenTech.HtmlHelp.HelpIntegration

    Public Class HtmlHelpIntegrationModule
        Implements IModule

        Private ReadOnly _container As IUnityContainer

        Public Sub New(container As IUnityContainer)
            _container = container
        End Sub

        Public Sub Initialize() Implements IModule.Initialize
        End Sub
    End Class

End Namespace
