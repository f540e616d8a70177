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

        ' One help system for the application, resolved by whoever shows help.
        Public Sub Initialize() Implements IModule.Initialize
            _container.RegisterType(Of HtmlHelpSystem)(New ContainerControlledLifetimeManager())
        End Sub
    End Class

End Namespace
