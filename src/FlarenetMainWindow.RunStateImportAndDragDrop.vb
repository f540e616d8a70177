' Manages the main window's enabled state while a calculation runs, the XML export, source-file
' imports, file drag-and-drop, and a startup check for an optional version-compare COM component.
' EnableControlsDuringRunning takes one flag: True restores the idle state, and False locks the
' ribbon, quick-access toolbar, flowsheet screen and palette so that only Stop stays usable. It
' also passes the flag to the database navigator and dynamic ribbon helpers. An import may create
' an empty case before the importer dialog opens, then either finish the new-case UI setup or
' close that case, depending on the dialog result. Drag-and-drop stores the dragged path in a
' field on DragEnter and reads it on Drop, so Drop relies on DragEnter having run for the same
' gesture.
Imports System.ComponentModel
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports Infragistics.Windows.Ribbon
Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports System.Drawing.Printing
Imports FnetUtilities
Imports DataServices
Imports WpfDialogs
Imports InfragisticsWPF.DataPresenter.Labels
Imports InfragisticsWPF.DataPresenter
Imports AspenTech.Visualisation.CommonShell.Infrastructure.Wpf
Imports FlarenetShell.Tools.Diagnostic
Imports AspenTech.HtmlHelp.HelpIntegration
Imports System.Windows
Imports System.Windows.Input

Partial Public Class FlarenetMainWindow
    Inherits CommonShellWindow

    ''' <summary>
    ''' Enable controls after stop or during running.
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Private Sub EnableControlsDuringRunning(ByVal status As Boolean)
        ' True means no run is active, so the Run tooltip shows as active and the Stop tooltip as
        ' disabled; False swaps them.
        If status Then
            Me.ToolTipRun.Content = ResourcesXaml.ToolTip_Active_Run
            Me.ToolTipStop.Content = ResourcesXaml.ToolTip_Disabled_Stop
        Else
            Me.ToolTipRun.Content = ResourcesXaml.ToolTip_Disabled_Run
            Me.ToolTipStop.Content = ResourcesXaml.ToolTip_Active_Stop
        End If

        ' Every control below follows status directly except the Stop buttons, which take its
        ' inverse, so only one of Run and Stop is usable at a time.
        Me.applicationMenu.IsEnabled = status
        Me.ribbongroupClipboard.IsEnabled = status
        Me.btnOptions.IsEnabled = status
        Me.btnRun.IsEnabled = status
        Me.menuRun.IsEnabled = status
        Me.btnStop.IsEnabled = Not status
        Me.btnModelCheck.IsEnabled = status
        ' The calculation mode combo needs both an idle state and the dynamic toggle unchecked, so
        ' it stays disabled after a run ends while dynamic mode is on.
        Me.ComboBoxToolCalculationMode.IsEnabled = status And btnToggleDynamic.IsChecked.Value = False
        Me.ComboBoxToolScenarios.IsEnabled = status
        Me.menuImportSources.IsEnabled = status
        Me.btnImportSetup.IsEnabled = status
        Me.btnExportSetup.IsEnabled = status
        Me.menuSummaries.IsEnabled = status
        Me.ComboBoxToolUnits.IsEnabled = status
        Me.btDynamicAssistantWizard.IsEnabled = status

        'Disable PFD palette and set it in your ribbontab settings for whether to enable it or disabled it
        Me.PFD.IsEnabled = status
        Me.ribbongroupBuild.IsEnabled = status
        Me.ribbongroupTool.IsEnabled = status

        ' Quick-access items mirror the ribbon: the item whose TargetId is "Stop" gets the inverse
        ' of status, and every other item gets status.
        For Each item As QatPlaceholderTool In Me.quickaccesstoolbar.Items
            If item.TargetId <> "Stop" Then
                item.IsEnabled = status
            Else
                item.IsEnabled = Not status
            End If
        Next

        EnableDatabaseNavigatorView(status)
        EnableDynamicRibbonGroup(status)

        ' The palette panel and the flowsheet screen may not be open, so each is looked up and
        ' changed only when found.
        Dim s As ScreenContentControl = FindScreen(Function(p) TypeOf p Is PFDPalettePanel)
        If Not s Is Nothing Then
            s.IsEnabled = status
        End If

        Dim pfdScreen = FindScreen(Function(p) TypeOf p Is PFDScreen)
        If Not pfdScreen Is Nothing Then
            ' These ribbon items live inside the flowsheet screen, so they are found by name there
            ' rather than through the window's fields; only zoomGroup is checked for Nothing
            ' before its cast.
            CType(pfdScreen.FindName("pfdRibbonGroup"), RibbonGroup).IsEnabled = status
            If Not pfdScreen.FindName("zoomGroup") Is Nothing Then
                CType(pfdScreen.FindName("zoomGroup"), RibbonGroup).IsEnabled = status
            End If
            CType(pfdScreen.FindName("btnRun"), ButtonTool).IsEnabled = status
            CType(pfdScreen.FindName("btnStop"), ButtonTool).IsEnabled = Not status
            CType(pfdScreen.FindName("btnModelCheck"), ButtonTool).IsEnabled = status
            CType(pfdScreen.FindName("ComboBoxToolCalculationMode"), ComboEditorTool).IsEnabled = status
            CType(pfdScreen.FindName("ComboBoxToolScenarios"), ComboEditorTool).IsEnabled = status

            ' The flowsheet drawing is a Windows Forms control hosted in WPF, so its cursor and
            ' the Forms current cursor are set separately from the WPF window cursor set at the
            ' end.
            If status Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                CType(pfdScreen, PFDScreen)._formHost.Child.Cursor = System.Windows.Forms.Cursors.Default
            Else
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                CType(pfdScreen, PFDScreen)._formHost.Child.Cursor = System.Windows.Forms.Cursors.WaitCursor
            End If

            ' Disabling the hosted child blocks mouse and keyboard input on the drawing while a
            ' run is in progress.
            CType(pfdScreen, PFDScreen)._formHost.Child.Enabled = status

        End If


        If status Then
            Me.Cursor = Cursors.Arrow
        Else
            Me.Cursor = Cursors.Wait
        End If

    End Sub

    ''' <summary>
    ''' Enable and disable database navigator view menu according to status.
    ''' If the view is disabled, all database screens should be closed.
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Private Sub EnableDatabaseNavigatorView(ByVal status As Boolean)
        Dim e As New EnableDatabaseNavigatorViewEventArgs(status)
        ' Views that subscribe to this event follow the same enabled flag as the main window.
        EventAggregator.GetEvent(Of EnableDatabaseNavigatorViewEvent)().Publish(e)

        ' Disabling closes any open components, pipe schedule or pipe fittings database screen;
        ' enabling reopens nothing.
        If Not status Then
            CloseScreens(Function(p) p.ScreenFactoryKey = FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey _
                         OrElse p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey _
                         OrElse p.ScreenFactoryKey = FlarenetScreenFactoryKeys.PipeFittingsDataBaseScreenKey)
        End If

    End Sub

    Private Sub PFDResetValuesOnXYAxis()
        ' Publishes a reset of the flowsheet axis values to subscribers; HandleImportSourceFile
        ' calls this before every import.
        Dim e As New PFDResetValuesOnXYAxisEventArgs()
        EventAggregator.GetEvent(Of PFDResetValuesOnXYAxisEvent)().Publish(e)
    End Sub

#Region "Handle import ,export operation"
    ''' <summary>
    ''' This way to export xml is just used for temporal purpose.
    ''' </summary>
    ''' <param name="defaultFilePath"></param>
    ''' <remarks></remarks>
    Private Sub HandleOldXMLExport(Optional ByVal defaultFilePath As String = Nothing)

        ' If the work directory in preferences no longer exists, the dialog starts in the resource
        ' working folder instead.
        Dim initialFolder As String = FlarenetApplication.Instance.GetPreferences().WorkDir
        If Not System.IO.Directory.Exists(initialFolder) Then
            initialFolder = ResourceHelper.AspenWorkingFolder
        End If

        Dim oDlg As New System.Windows.Forms.SaveFileDialog()
        oDlg.Title = FnetResources.Resources.Flarent_All_Files
        oDlg.InitialDirectory = initialFolder
        oDlg.Filter = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} (*.xml)|*.xml", FnetResources.Resources.Flarent_XML_Files)
        oDlg.RestoreDirectory = True

        ' A supplied default path overrides the folder chosen above and fills in the file name, so
        ' "folder\case.xml" opens in "folder" with "case.xml" already entered.
        If Not String.IsNullOrEmpty(defaultFilePath) Then
            oDlg.FilterIndex = 1
            oDlg.InitialDirectory = IO.Path.GetDirectoryName(defaultFilePath)
            oDlg.FileName = IO.Path.GetFileName(defaultFilePath)
        End If

        If oDlg.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' The export is written in the TcA_Scms unit set; the user's unit is saved first and
            ' restored in Finally, so it comes back even when the export throws.
            Dim userUnits As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
            FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.TcA_Scms)

            Try
                FlarenetApplication.Instance.CreateOldXML(oDlg.FileName)
            Catch ex As Exception
                ' The types are compared exactly, so only these two exception types show their own
                ' message; any other exception, including subclasses of these two, shows the
                ' generic export error text.
                If ex.GetType.Equals(GetType(UnauthorizedAccessException)) _
                Or ex.GetType.Equals(GetType(Exceptions.DataInvalidException)) Then
                    System.Windows.Forms.MessageBox.Show(ex.Message)
                Else
                    System.Windows.Forms.MessageBox.Show(FnetResources.Resources.Error_OldXmlExport)
                End If
            Finally
                FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(userUnits)
            End Try
        End If
        oDlg = Nothing
    End Sub

    ''' <summary>
    ''' Runs one importer chosen by name. If no case is open, an empty case is created first as the
    ''' import target, and the dialog result decides whether that case is kept.
    ''' </summary>
    Private Sub HandleImportSourceFile(ByVal name As String)
        PFDResetValuesOnXYAxis()

        Dim ImportSource As ImportSourcesBase = Nothing
        Dim isNewCase As Boolean = False
        If FlarenetApplication.Instance.IsCaseExists = False Then
            FlarenetApplication.Instance.CloseFile()
            FlarenetApplication.Instance.CreateNewCase(False)
            isNewCase = True
        End If

        ' A name not listed here leaves ImportSource as Nothing, so nothing further happens,
        ' although any case created above stays open.
        Select Case name
            Case "TextFile"
                ImportSource = New ImportText

            Case "HysysDepressuringUtility"
                ImportSource = New ImportHYSYSDepressuringUtility

            Case "HysysStream"
                ImportSource = New ImportHysys

            Case "HysysReliefValve"
                ImportSource = New ImportSimulatorReliefValve

            Case "AspenPlus"
                ImportSource = New ImportAspenPlus

            Case "AspenDynamics"
                ImportSource = New ImportAspenDynamics

        End Select

        If Not ImportSource Is Nothing Then
            ' Importer events are routed to the window so that imported unit operations are added
            ' to, removed from or updated on the flowsheet; unrecognized pure components go to
            ' WpfDialogs.ComponentManager.HypoEditor.
            AddHandler ImportSource.AddUOToPFD, AddressOf AddUOToPFD
            AddHandler ImportSource.DeleteUOFromPFD, AddressOf DeleteUOFromPFD

            AddHandler ImportSource.UnrecognizedPureComponent, AddressOf WpfDialogs.ComponentManager.HypoEditor

            AddHandler ImportSource.UpdateUOFromImportEvent, AddressOf NodeUpdatedFromEditor

            ShowNewDialog(ImportSource)

            If isNewCase Then
                ' For a case created here, an accepted dialog runs the same UI setup as opening a
                ' case (menus, title, calculation mode, units, dynamic toggle, scenarios); a
                ' rejected dialog closes the empty case again.
                If ImportSource.DialogResult Then
                    EnableAllMenus(True)
                    SavePhasePropertiesChanged(FlarenetApplication.Instance.GetPreferences.ViewPhaseProperties <> Common.en_ViewPhaseProperties.No_View)
                    RemoveInvalidInfo(False)
                    UpdateTitle(FnetResources.Resources.Default_File_Name)

                    InitializeCalculationMode()
                    InitializeUnits()
                    CalculationModeCheckState(FlarenetApplication.Instance.GetSolver.CalculationMode)
                    InitializeDynamicModeButton()
                    RefreshScenariosTool()

                    '' Need to set edit status again
                    PrepareEditStatus()
                    If Not FlarenetApplication.Instance.CurrentCase Is Nothing Then
                        ' Removing the handler before adding it leaves exactly one subscription,
                        ' even when the case was already wired, so a scenario change is not
                        ' handled twice; the status bar handlers below follow the same pattern.
                        RemoveHandler FlarenetApplication.Instance.CurrentCase.CurrentScenarioChanged, AddressOf Me.HandleCurrentScenarioChangedEvent
                        AddHandler FlarenetApplication.Instance.CurrentCase.CurrentScenarioChanged, AddressOf Me.HandleCurrentScenarioChangedEvent
                    End If

                    '' Add to handle edit status event again, it seems that it doesn't work when starting importing.
                    RemoveHandler ChangeStatusBar.GoEditStatus, AddressOf UpdateStatus
                    RemoveHandler ChangeStatusBar.GoInitialStatus, AddressOf PrepareEditStatus
                    AddHandler ChangeStatusBar.GoEditStatus, AddressOf UpdateStatus
                    AddHandler ChangeStatusBar.GoInitialStatus, AddressOf PrepareEditStatus

                    ShowPFD()
                ElseIf isNewCase Then
                    FlarenetApplication.Instance.CloseFile()
                End If
            End If

            ' This step runs for every importer, whether or not the case is new: the data is
            ' imported only on an accepted dialog, and otherwise ImportCancel is called.
            If ImportSource.DialogResult Then
                ImportSource.ImportSourceData()
            Else
                ImportSource.ImportCancel()
            End If
        End If
    End Sub

#End Region

#Region "Handle some button status"
    Private Sub EnableDynamicRibbonGroup(ByVal status As Boolean)
        ' The three dynamic-mode controls follow the same flag as the rest of the ribbon during a
        ' run.
        Me.btnToggleDynamic.IsEnabled = status
        Me.btnIntegrator.IsEnabled = status
        Me.btnSOptions.IsEnabled = status

    End Sub

#End Region


#Region "Handle drag and drop"

    Public Sub New()
        Try
            ' Any exception from InitializeComponent is swallowed, so construction carries on to
            ' the steps below.
            Me.InitializeComponent()
        Catch ex As Exception

        End Try

        'Load default values
        DefaultValue.GetDefaultValueDictionary()
        ' The version-compare button is set once here, at construction.
        InitializeVersionComparison()

        ' Without AllowDrop the window raises no DragEnter or Drop events, and the handlers below
        ' never run.
        Me.AllowDrop = True
    End Sub

    ''' <summary>
    ''' Shared between DragEnter and Drop: DragEnter clears it at the start of each gesture and then
    ''' fills it, and Drop opens whatever it holds.
    ''' </summary>
    Private m_DragFilePath As String = String.Empty 'To store the file full path which is being dragged
    Private Sub FlarenetMainWindow_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnter
        Dim arrPathDrop As String() = Nothing
        m_DragFilePath = String.Empty

        If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop, False) Then
            arrPathDrop = CType(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop, False), String())

            ' When several files are dragged together, only the first path is used.
            m_DragFilePath = arrPathDrop(0) 'Get only first File

            ' The copy effect is shown only for paths whose format CaseFileUtility recognizes; any
            ' other file, and any data that is not a file, shows no-drop.
            If Not FileFormatOption.Invalid = CaseFileUtility.GetFileFormat(m_DragFilePath) Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub

    Private Sub FlarenetMainWindow_DragLeave(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragLeave
        ' DragLeave clears the effect but keeps m_DragFilePath; the next DragEnter resets it.
        e.Effects = DragDropEffects.None
    End Sub

    Private Sub FlarenetMainWindow_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop
        ' With no case open, the file is opened directly, without the format check used in the
        ' other branches.
        If FlarenetApplication.Instance.CurrentCase Is Nothing Then
            Me.OpenFile(m_DragFilePath)
        Else

            ' A case with no unsaved changes is replaced without asking; a file of invalid format
            ' is ignored.
            If Not FlarenetApplication.Instance.CurrentCase.IsDirty Then
                Select Case CaseFileUtility.GetFileFormat(m_DragFilePath)
                    Case FileFormatOption.Invalid
                        Exit Sub
                    Case Else
                        Me.OpenFile(m_DragFilePath)
                End Select
                Exit Sub
            End If

            ' With unsaved changes, Yes saves first, No discards the changes and Cancel keeps the
            ' current case; the third button, Cancel, is the default.
            Select Case System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_ConfirmDiscardChange,
                                                      "Aspen Flare System Analyzer", System.Windows.Forms.MessageBoxButtons.YesNoCancel,
                                                      System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button3)

                Case Forms.DialogResult.Cancel
                    Exit Sub
                Case Forms.DialogResult.Yes
                    ' If the save does not succeed, the dragged file is not opened, so the unsaved
                    ' changes are kept.
                    If Not Me.SaveFile(Nothing, False, False) Then
                        Exit Sub
                    End If

                    Select Case CaseFileUtility.GetFileFormat(m_DragFilePath)
                        Case FileFormatOption.Invalid
                            Exit Sub
                        Case Else
                            Me.OpenFile(m_DragFilePath)
                    End Select
                    Exit Sub
                Case Forms.DialogResult.No
                    Select Case CaseFileUtility.GetFileFormat(m_DragFilePath)
                        Case FileFormatOption.Invalid
                            Exit Sub
                        Case Else
                            Me.OpenFile(m_DragFilePath)
                    End Select
            End Select
        End If
    End Sub

#End Region


#Region "Windows Manager"
    Private m_IsComponentWindowOpened As Boolean = False
    Private m_IsComponentManagerWindowOpened As Boolean = False
    Private m_IsPipeManagerWindowOpened As Boolean = False
    Private m_IsNodeManagerWindowOpened As Boolean = False
    Private m_IsScenarioManagerWindowOpened As Boolean = False
    Private m_IsImportWizardWindowOpened As Boolean = False
    Private m_IsExportWizardWindowOpened As Boolean = False


    '' Multiple import sources are opened, so need to be able to have multiple windows open.
    Private m_IsImportHysysOpened As Boolean = False

    Private m_IsImportTextOpened As Boolean = False

    Private m_IsImportAspenPlusOpened As Boolean = False

    Private m_IsImportAspenDynamicsOpened As Boolean = False

#End Region

    Private m_SolveTimer As New Stopwatch
    ''' <summary>
    ''' OnResetClicked sets its CurrentTime text back to zero.
    ''' </summary>
    Private statusBarTime As New DynamicSolver

    Private Sub InitializeDynamicModeButton()
        ' CurrentCase is used without a null check, so a case must already exist when this is
        ' called.
        btnToggleDynamic.IsChecked = FlarenetApplication.Instance.CurrentCase.IsDynamicMode
    End Sub

    Private Sub OnResetClicked()

        ' The concatenation gives "Current Time:0 seconds"; the event then asks subscribers to
        ' delete dynamic data.
        statusBarTime.CurrentTime = "Current Time:" & 0 & " " & "seconds"
        Me.EventAggregator.GetEvent(Of DeleteDynamicDataEvent).Publish(New EventArgs)
    End Sub

    Public Overrides Sub ExecuteShowHelp()
        ' Help opens from here only when no case is open; with a case open, this override does
        ' nothing.
        If FlarenetApplication.Instance.CurrentCase Is Nothing Then
            HelpProvider.Executed(Me, Nothing)
        End If
    End Sub

    Private Sub InitializeVersionComparison()
        btnVersionCompare.IsEnabled = CanExecuteVersionCompare()
    End Sub


    Private Function CanExecuteVersionCompare() As Boolean
        Try
            ' Version compare is enabled only if the COM class with this CLSID can be created and
            ' exposes a Start method. Any failure, including an unregistered class, leaves it
            ' disabled. The instance is made only to ask, and is released at once.
            Dim versionCompareType As Type = Type.GetTypeFromCLSID(New Guid("78503812-4570-42E6-98EF-CF72CF793EBB"))
            If (versionCompareType IsNot Nothing) Then
                Dim o As Object = Activator.CreateInstance(versionCompareType)
                Try
                    Return HasComMethod(o, "Start")
                Finally
                    Runtime.InteropServices.Marshal.ReleaseComObject(o)
                End Try
            End If
        Catch ex As Exception
            'ignore
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Whether a COM object has a member of this name. Reflection on a COM class's type finds none, so the object's
    ''' IDispatch is asked.
    ''' </summary>
    Private Shared Function HasComMethod(comObject As Object, name As String) As Boolean
        ' GetIDsOfNames writes one DISPID per requested name, so a one-element array matches the
        ' single name passed with a count of 1.
        Dim dispIds(0) As Integer
        ' The call returns an HRESULT, and only 0 gives True, so an unknown name gives False. If
        ' the object lacks IDispatch, the cast throws, and CanExecuteVersionCompare catches this
        ' and leaves the button disabled.
        Return DirectCast(comObject, IDispatch).GetIDsOfNames(Guid.Empty, {name}, 1, 0, dispIds) = 0
    End Function

    ''' <summary>
    ''' Declared as IUnknown-based, so the methods map to vtable slots in declaration order;
    ''' GetTypeInfoCount and GetTypeInfo must stay ahead of GetIDsOfNames to keep it in its slot,
    ''' even though nothing here calls them.
    ''' </summary>
    <Runtime.InteropServices.ComImport, Runtime.InteropServices.Guid("00020400-0000-0000-C000-000000000046"),
        Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IDispatch
        Sub GetTypeInfoCount(ByRef count As Integer)
        Sub GetTypeInfo(index As Integer, lcid As Integer, ByRef typeInfo As IntPtr)
        ''' <summary>
        ''' PreserveSig returns the HRESULT as the result instead of turning a failure into an
        ''' exception, which lets HasComMethod compare it to 0.
        ''' </summary>
        <Runtime.InteropServices.PreserveSig>
        Function GetIDsOfNames(ByRef iid As Guid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray, ArraySubType:=Runtime.InteropServices.UnmanagedType.LPWStr)> names As String(),
                               count As Integer, lcid As Integer, <Runtime.InteropServices.Out> dispIds As Integer()) As Integer
    End Interface

End Class
