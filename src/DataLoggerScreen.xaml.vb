' Hosts a DataLogger form as the content of a shell screen, scaled with the shell zoom and titled
' from a resource caption. The form is built in the constructor, but it gets its MainWindow only
' in InitializeScreen. That window is the first main window of the shell application, resolved
' through the container, so the form has no main window until the shell initializes the screen.
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Unity

Imports WpfDialogs

Partial Public Class DataLoggerScreen
    Inherits ScreenContentControl

    Private window As CommonShellWindow

    Private _Form As DataLogger = Nothing
    Public Overloads Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetInfrastructure.FlarenetScreenFactoryKeys.DataLoggerScreenKey
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        _Form = New DataLogger
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Data_Logger
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
    End Sub
    Public Overrides Sub InitializeScreen(ByVal container As Microsoft.Practices.Unity.IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)
        ' The base call runs first because it supplies the UnityContainer that the next line
        ' resolves from.
        MyBase.InitializeScreen(container, screenSubject, screenState)
        Dim fnetApp = MyBase.UnityContainer.Resolve(Of IShellApplication)()
        ' Index 0 needs at least one open main window, and CType throws if that window is not a
        ' CommonShellWindow.
        window = CType(fnetApp.MainWindows(0), CommonShellWindow)
        _Form.MainWindow = window
    End Sub

    Public ReadOnly Property Form() As DataLogger
        Get
            Return _Form
        End Get
    End Property

End Class
