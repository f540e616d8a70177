' Routes command names to the actions that carry them out, through one Select Case in
' ExecuteCommand. Most names open a dialog, show a form screen by its factory key, toggle a docked
' pane, or hand off to a handler method. Several names have an R-prefixed alias or also accept the
' screen key itself. The Solve and Stop branches read the dynamic toggle button to choose between
' the dynamic and steady-state paths, and switch the status bar labels through
' ChangeStatusLabelClickRun and ChangeStatusLabelClickStop. The zoom commands only raise events,
' and the remaining helpers open training material, a browser or the dynamic solver dialogs.
Imports FlarenetInfrastructure
Imports System.ComponentModel
Imports FlarenetFramework.Common
Imports FlarenetFramework
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.AESTraining

Imports Infragistics.Windows.Ribbon

Partial Public Class FlarenetMainWindow
    Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow

    ''' <summary>
    ''' Raised by ExecuteCommand for ZoomInView. The window does no zooming here and leaves that to
    ''' whatever handlers subscribe.
    ''' </summary>
    Public Event PFDZoomIn As PFDZoomInEventHandler

#Region "Command"

    ''' <summary>
    ''' Compares the name against each Case in order and runs only the first match. A name with no
    ''' matching Case is ignored without error. Several Cases also list a screen factory key
    ''' constant, so that key string dispatches the same way as its short name.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal command As String)
        Select Case command
            Case "New"
                ' The current case is replaced only when ConfirmAbandonCurrentCase returns True.
                ' Otherwise New leaves everything as it is.
                If ConfirmAbandonCurrentCase() Then CreateNewCase()
            Case "Open"
                OpenCase()
            Case "Exit"
                Me.Close()
            Case "Close"
                CloseCase()
            Case "Save"
                SaveFile()
            Case "SaveAsMenu", "SaveAs"
                ' Save As compresses only when the FileCompression preference is True. Any other
                ' value saves uncompressed. The omitted first argument takes its default.
                SaveFile(, True, FlareNetApplication.Instance.GetPreferences.FileCompression = en_FileCompression.True)
            Case "SaveAsCompressed"
                ' Unlike SaveAs, this always requests compression and ignores the FileCompression
                ' preference.
                SaveFile(, True, True)

            ' Each import and export command also answers to an R-prefixed name, so both spellings
            ' reach the same handler.
            Case "ImportWizard", "RImportWizard"
                Me.ShowNewDialog(New WpfDialogs.ImportWizard)
            Case "ExportWizard", "RExportWizard"
                ShowNewDialog(New WpfDialogs.ExportWizard)
            Case "OldXMLExport", "ROldXMLExport"
                HandleOldXMLExport()
            Case "TextFile", "RTextFile"
                ' Each import command passes its own name, without the R prefix, as the source
                ' kind.
                HandleImportSourceFile("TextFile")
            Case "HysysStream", "RHysysStream"
                HandleImportSourceFile("HysysStream")
            Case "HysysReliefValve", "RHysysReliefValve"
                HandleImportSourceFile("HysysReliefValve")
            Case "HysysDepressuringUtility", "RHysysDepressuringUtility"
                HandleImportSourceFile("HysysDepressuringUtility")
            Case "AspenPlus", "RAspenPlus"
                HandleImportSourceFile("AspenPlus")
            Case "AspenDynamics", "RAspenDynamics"
                HandleImportSourceFile("AspenDynamics")
            Case "ScenarioManager"
                ScenarioManager()
            Case "PipeManager"
                PipeManager()
            Case "NodeManager"
                NodeManager()
            Case "ComponentManager"
                ComponentManager()


            Case "ViewComponents"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.ComponentsScreenKey)
            Case "ViewScenarios"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.ScenariosScreenKey)
            Case "ViewPipes"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.PipesScreenKey)
            Case "ViewSources"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.SourcesScreenKey)
            Case "ViewNodes"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.NodesScreenKey)
            Case "ViewKODrums"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.KODrumsScreenKey)
            Case "ViewSourceSummary"
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.SourceSummaryScreenKey)
            ' Because both the short name and the factory key constant are listed, either string
            ' opens this screen.
            Case "ComponentsDataBase", FlarenetInfrastructure.FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey)
            Case "PipeScheduleDataBase", FlarenetInfrastructure.FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey)
            Case "PipeFittingsDataBase", FlarenetInfrastructure.FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey)

            Case "ProcessFlowsheet"
                ShowPFD()
            Case "PFDToolbox", "ModelPalette"
                ' Acts as a toggle: a palette that is open gets closed, and one that is not open
                ' gets shown.
                Dim paletteWindow As ScreenContentControl

                ' FindScreen yields Nothing when no screen of this panel type is open, and that
                ' selects the show branch.
                paletteWindow = FindScreen(Function(s) TypeOf (s) Is PFDPalettePanel)

                If paletteWindow Is Nothing Then
                    FlarenetInfrastructure.FlarenetPaneNames.ShowPFDPalettePane(Me.EventAggregator)
                    ' The show call is used as a statement, so the new pane is found by a second
                    ' lookup. This relies on the pane being registered by the time
                    ' ShowPFDPalettePane returns.
                    paletteWindow = FindScreen(Function(s) TypeOf (s) Is PFDPalettePanel)
                    ' PaneClosing is hooked only on panes that this branch shows.
                    AddHandler paletteWindow.Closing, AddressOf PaneClosing
                Else

                    CloseScreen(paletteWindow)

                End If

            ' Uses the same show-or-close toggle as the palette, applied to the error list pane.
            Case "ErrorList"
                Dim errorListWindow As ScreenContentControl
                errorListWindow = FindScreen(Function(s) TypeOf (s) Is ErrorListPanel)
                If errorListWindow Is Nothing Then
                    FlarenetInfrastructure.FlarenetPaneNames.ShowErrorListPane(Me.EventAggregator)
                    errorListWindow = FindScreen(Function(s) TypeOf (s) Is ErrorListPanel)
                    AddHandler errorListWindow.Closing, AddressOf PaneClosing

                Else
                    CloseScreen(errorListWindow)
                End If
            ' Uses the same show-or-close toggle, applied to the trace pane.
            Case "Trace"
                Dim traceWindow As ScreenContentControl
                traceWindow = FindScreen(Function(s) TypeOf (s) Is TracePanel)
                If traceWindow Is Nothing Then
                    FlarenetInfrastructure.FlarenetPaneNames.ShowTracePane(Me.EventAggregator)
                    traceWindow = FindScreen(Function(s) TypeOf (s) Is TracePanel)
                    AddHandler traceWindow.Closing, AddressOf PaneClosing

                Else
                    CloseScreen(traceWindow)
                End If


            Case "Solve"
                ' The run goes ahead unless the mode is Design or Debottleneck and the user
                ' answers No to the rerun prompt. AndAlso short-circuits, so Rating mode never
                ' shows the prompt. Example: in DesignMode a Yes answer makes the inner expression
                ' False, Not turns it True, and the run proceeds.
                If Not ((FlareNetApplication.Instance.GetSolver.CalculationMode = en_CalculationMode.DebottleneckMode OrElse FlareNetApplication.Instance.GetSolver.CalculationMode = en_CalculationMode.DesignMode) AndAlso System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_RunCase_DesignAndDebottleneckMode + Constants.vbCrLf + FnetResources.ResourcesMessage.Message_CalculationAgain_Confirmation_Part2, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, Forms.MessageBoxButtons.YesNo, Forms.MessageBoxIcon.Question) = Forms.DialogResult.No) Then
                    ' IsChecked is a nullable Boolean. Comparing it with True treats an unset
                    ' state like unchecked, which sends it to the steady-state Solve.
                    If btnToggleDynamic.IsChecked = True Then

                        DynamicRun()
                        ' The label switch comes after DynamicRun because
                        ' ChangeStatusLabelClickRun shows the time label only once the solver
                        ' reports IsRunning.
                        ChangeStatusLabelClickRun()

                    Else
                        Solve()

                    End If
                End If
            Case "Stop"
                ' Stop reads the toggle again. If the toggle is flipped between Solve and Stop,
                ' Stop takes the other path from the one the run used.
                If btnToggleDynamic.IsChecked = True Then
                    ' Labels are restored before DynamicStop, which is the reverse of the order
                    ' used when running.
                    ChangeStatusLabelClickStop()
                    DynamicStop()
                Else
                    Abort()
                End If
            Case "Options"
                Options()
            Case "ModelCheck"
                ShowNewDialog(New WpfDialogs.ModelCheck)
            Case "PressureFlowSummary", FlarenetInfrastructure.FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey)
            Case "Messages", FlarenetInfrastructure.FlarenetScreenFactoryKeys.MessagesScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.MessagesScreenKey)
            Case "KODrums", FlarenetInfrastructure.FlarenetScreenFactoryKeys.KODrumsScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.KODrumsScreenKey)
            Case "SourceSummary", FlarenetInfrastructure.FlarenetScreenFactoryKeys.SourceSummaryScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.SourceSummaryScreenKey)
            Case "PhysicalProperties", FlarenetInfrastructure.FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey)
            Case "Compositions", FlarenetInfrastructure.FlarenetScreenFactoryKeys.CompositionsScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.CompositionsScreenKey)
            Case "ScenarioSummary", FlarenetInfrastructure.FlarenetScreenFactoryKeys.ScenarioSummaryScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.ScenarioSummaryScreenKey)
            Case "Profile", FlarenetInfrastructure.FlarenetScreenFactoryKeys.ProfileScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.ProfileScreenKey)
            Case "FlowMap", FlarenetInfrastructure.FlarenetScreenFactoryKeys.FlowMapScreenKey
                Me.ShowFormScreen(FlarenetInfrastructure.FlarenetScreenFactoryKeys.FlowMapScreenKey)
            Case "Preferences", "RPreferences"
                Preference()
            Case "Description"
                ShowNewDialog(New WpfDialogs.DocumentationEditor)
            Case "Print"
                ShowNewDialog(New WpfDialogs.FormPrint)
            Case "PrinterSetup"
                SetupPrinter()
            Case "SetPassword"
                ShowNewDialog(New WpfDialogs.PasswordEditor)
            Case "Cut"
                ExecuteCut()
            Case "Copy"
                ExecuteCopy()
            Case "Paste"
                ExecutePaste()

            Case "VersionCompare"
                ExecuteVersionCompare()

            Case "Contents"
                ' Passes the Contents button as the sender with no event arguments, reusing the
                ' help provider's command handler.
                FnetUtilities.HelpProvider.Executed(btnContents, Nothing)

            Case "TechnicalSupport"
                TechnicalSupport()
            Case "About"
                PopupHelpAbout()
            Case "PipeClass"
                PipeClass()
            Case "UpdateRatedFlow"
                UpdateRatedFlow()
            Case "AddSingleSS"
                AddSingleSS()
            Case "RefreshST"
                RefreshSourceOutletTemperature()
            Case "IgnoreZFS"
                IgnoreZFS()
            Case "RestoreZFS"
                RestoreZFS()
            Case "UpdateHypoProperties"
                UpdateHypoProperties()
            Case "API2000Method"
                API2000Method()
            Case "DynamicMode"
                OnDynamicsToggleClick()
            Case "Integrator"
                Me.IntegratorOptions()

            Case "DynamicSolverOption"

                NewSolverOptions()
            Case "DynamicAssistantWizard"
                OnDynamicAssistantClick()
            Case "Whatsnew"
                FnetResources.HTMLHelp.HtmlHelpExecuted(200)

            Case "OpenHelp"
                FnetResources.HTMLHelp.HtmlHelpExecuted(FnetUtilities.HelpProvider.ContentsTopic)

            Case "Example"
                ' Passes the example-cases folder to OpenCase, whereas the Open command calls it
                ' with no argument.
                OpenCase(FnetResources.ResourceHelper.ExampleCasesFolder)
            Case "Group"

            Case "Support"
                OpenUriWithDefaultBrowser("https://support.vendor.example")
            Case "Homepage"

            Case "Chat"
                OpenUriWithDefaultBrowser("https://support.vendor.example/webteamasp/My/FrameDef.asp?/webteamasp/WebContact.asp")
            Case "Tosupport"
                OpenUriWithDefaultBrowser("https://support.vendor.example/webteamasp/My/FrameDef.asp?/webteamasp/NewIssue.asp")
            Case "CheckforUpdates"
                OpenUriWithDefaultBrowser("https://support.vendor.example/updates")
            Case "Train"
                ExecuteTrainingCommand()
            Case "Tutorial"
                OpenUriWithDefaultBrowser("https://support.vendor.example/webteamasp/My/Kb_ProductType.asp?type='TUTORIAL'&TypeName=AnimatedTutorials&family=0&product=4&ProductName=Aspen Flare System Analyzer&keywords=''&browse=1")
            Case "Documentation"
                OnDocumentationClick()
            Case "RatingMode"
                ' The three mode commands differ only in the mode they pass to SetCalculationMode.
                ' That mode later decides whether Solve asks for confirmation.
                SetCalculationMode(en_CalculationMode.RatingMode)
            Case "DesignMode"
                SetCalculationMode(en_CalculationMode.DesignMode)
            Case "DebottleneckMode"
                SetCalculationMode(en_CalculationMode.DebottleneckMode)
            Case "ZoomInView"
                ' Zoom commands only raise events, so they have no effect when nothing has
                ' subscribed.
                RaiseEvent PFDZoomIn()
            Case "ZoomOutView"
                RaiseEvent PFDZoomOut()
            Case "DragZoomView"
                RaiseEvent PFDDragZoom()
            Case "ZoomAllView"
                RaiseEvent PFDZoomAll()
        End Select
    End Sub

    ''' <summary>
    ''' Pauses the calling thread for 100 ms, then swaps the mode label for the time label, but only
    ''' if the solver is still running at that moment. A run that has already ended leaves both
    ''' labels as they were.
    ''' </summary>
    Public Sub ChangeStatusLabelClickRun()

        Thread.Sleep(100)
        If FlareNetApplication.Instance.GetSolver.IsRunning Then
            lblTime.Visibility = Visibility.Visible
            lblMode.Visibility = Visibility.Collapsed

            ' Bindings under grid1 take the statusBarTime field as their source.
            grid1.DataContext = statusBarTime
        End If

    End Sub
    ''' <summary>
    ''' Reverses ChangeStatusLabelClickRun unconditionally, whether or not the time label had been
    ''' shown.
    ''' </summary>
    Public Sub ChangeStatusLabelClickStop()
        lblTime.Visibility = Visibility.Collapsed
        lblMode.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Builds a new training document object on every request and opens training for fixed product
    ''' name and version strings.
    ''' </summary>
    Private Sub ExecuteTrainingCommand()
        Dim doc As New AESTrainingDoc.AESTrainingDoc()
        doc.OpenTraining("Aspen Flare System Analyzer", "V12")
    End Sub
    ''' <summary>
    ''' 打开训练文档
    ''' </summary>
    Private Sub OnDocumentationClick()
        ' Creates a fresh object per click and passes an empty string as the third argument,
        ' alongside fixed product and version strings.
        Dim doc As New AESTrainingDoc.AESTrainingDoc()
        doc.OpenDocumentation("Aspen Flare System Analyzer", "Aspen Flare System Analyzer", String.Empty, "38.0.0.380", "V12.0")

    End Sub
    ''' <summary>
    ''' Process.Start is given a URL string rather than an executable, so opening it depends on the
    ''' shell's default handler. Any exception is caught and reported in a message box, so callers
    ''' never see it.
    ''' </summary>
    Public Sub OpenUriWithDefaultBrowser(ByVal url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(FnetResources.ResourcesMessage.Message_FailedToStartBrowser, "Aspen Flare System Analyzer V12")
        End Try
    End Sub
    Private Sub IntegratorOptions()
        ' The dialog receives the solver's Dynamic.Integrator object directly.
        Dim integratorDialog As New WpfDialogs.Integrator(FlareNetApplication.Instance.GetSolver.Dynamic.Integrator)
        AddHandler integratorDialog.ResetClick, AddressOf OnResetClicked
        Me.ShowNewDialog(integratorDialog)
        ' Publishes the interval-changed event each time ShowNewDialog returns, whether or not any
        ' value was edited. Subscribers therefore receive a notice even when nothing changed.
        Me.EventAggregator.GetEvent(Of OnIntegratorIntervalChanged).Publish(New EventArgs())
    End Sub
    Private Sub NewSolverOptions()

        ' Hands the solver's Dynamic object to the editor. Unlike IntegratorOptions, no event is
        ' published after the dialog.
        Me.ShowNewDialog(New WpfDialogs.SolverOptionsEditor(FlareNetApplication.Instance.GetSolver.Dynamic))
    End Sub

#End Region
End Class
