Imports FlarenetInfrastructure
Imports AspenTech.Visualisation.CommonShell

''' <summary>
''' Screen that hosts the components grid. The grid loads when shown; the main window runs the "Update" command after the
''' component manager changed the components.
''' </summary>
Partial Public Class ComponentsScreen
    Inherits ScreenContentControl

    Private ReadOnly _Form As New WpfDialogs.Components()

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.ComponentsScreenKey
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Header = FnetResources.Resources.Caption_Components
    End Sub

    Public ReadOnly Property Form As WpfDialogs.Components
        Get
            Return _Form
        End Get
    End Property

    Public Overrides Sub RunCommand(commandName As String, parameter As Object)
        If commandName = "Update" Then _Form.RefreshData() Else MyBase.RunCommand(commandName, parameter)
    End Sub
End Class
