' Builds the module list for the shell: the base catalog's modules first, then those found in this
' assembly, then the HTML help integration module added by name and assembly-qualified type name.
Imports Microsoft.Practices.Composite.Modularity
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetInfrastructure
Imports AspenTech.HtmlHelp.HelpIntegration

Public Class FlarenetModuleCatalog
    Inherits ModuleCatalog

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " ModuleCatalog - Overrides "

    Protected Overrides Sub InnerLoad()
        MyBase.InnerLoad()

        ' Load all modules from this assembly.
        Me.AddModulesFromAssembly(Me.GetType().Assembly)

        ' Load the Htmlhelp module.
        Me.AddModule("AspenTech.HtmlHelp.HelpIntegration.HtmlHelpIntegrationModule", GetType(HtmlHelpIntegrationModule).AssemblyQualifiedName)

    End Sub

#End Region

End Class
