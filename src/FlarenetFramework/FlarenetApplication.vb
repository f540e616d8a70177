Namespace FlarenetFramework

    ''' <summary>The running application: the current case, its preferences and solver, and the per-user settings.</summary>
    Partial Public Class FlarenetApplication
        ''' <summary>
        ''' One shared instance for the whole process, created when the type is first used.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New FlarenetApplication()
        Public Shared ReadOnly Property SettingsFolder As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "NorneRex")

        Public Event NodeAdded(sender As Object, node As UnitOperationBase)
        Public Event NodeDeleted(sender As Object, node As UnitOperationBase)
        Public Event NodeUpdated(sender As Object, nodes As List(Of UnitOperationBase))
        Public Event NodeRenamed(node As UnitOperationBase, oldName As String)
        ''' <summary>Asks the window to show the flowsheet of a new case.</summary>
        Public Event InitialAndShowPFD()

        ''' <summary>
        ''' WithEvents makes the Handles clauses below follow whatever case is assigned, detaching
        ''' from the old case and attaching to the new one.
        ''' </summary>
        Private WithEvents _case As FlarenetCase
        ''' <summary>
        ''' Used only while no case is open, and created on first request.
        ''' </summary>
        Private _preferences As Preference

        ''' <summary>Nothing when no case is open.</summary>
        Public Property CurrentCase As FlarenetCase
            Get
                Return _case
            End Get
            Set(value As FlarenetCase)
                _case = value
            End Set
        End Property

        Public ReadOnly Property IsCaseExists As Boolean
            Get
                Return _case IsNot Nothing
            End Get
        End Property

        ''' <summary>True when the current case has never been saved.</summary>
        Public ReadOnly Property IsNewCase As Boolean
            Get
                Return _case IsNot Nothing AndAlso String.IsNullOrEmpty(_case.CaseFileName)
            End Get
        End Property

        Public Function GetCaseName() As String
            Return _case?.CaseFileName
        End Function

        Public Function GetSolver() As Solver
            Return _case?.CurrentSolver
        End Function

        ''' <summary>The case's preferences, or the application's when no case is open.</summary>
        Public Function GetPreferences() As Preference
            If _case IsNot Nothing Then Return _case.Preferences
            If _preferences Is Nothing Then _preferences = New Preference()
            Return _preferences
        End Function

        Public Function GetScenarios() As ScenarioList
            Return _case?.GetScenarios()
        End Function

        Public Function GetCurrentScenario() As Scenario
            Return _case?.CurrentScenario
        End Function

        Public Function GetComponents() As List(Of Component)
            Return _case?.Components
        End Function

        Public Sub CreateNewCase(showPFD As Boolean)
            ' Replacing the case drops the previous one without saving it.
            CurrentCase = New FlarenetCase()
            If showPFD Then RaiseEvent InitialAndShowPFD()
        End Sub

        Public Sub CloseFile()
            CurrentCase = Nothing
        End Sub

        ''' <summary>
        ''' Adds, for each source, a copy of the current scenario named "source only" in which every other source is
        ''' ignored; a scenario of that name already there is kept. deleteExisting first removes all scenarios.
        ''' </summary>
        Public Sub CreateAllPossibleSingleSourceScenarios(deleteExisting As Boolean)
            ' The template is captured before any clearing. If it is cleared away, the last line
            ' switches to the first new scenario.
            Dim template = _case.CurrentScenario
            Dim sources = _case.GetUnitOperations(Of SourceBase)()
            ' With no sources, nothing is cleared or added. The method requires an open case.
            If sources.Count = 0 Then Return
            If deleteExisting Then _case.ScenManager.Clear()
            For Each src In sources
                Dim name = src.Name & " only"
                ' Existing names are skipped, so of two sources with the same name only the first
                ' gets a scenario.
                If _case.ScenManager.Any(Function(s) s.Name = name) Then Continue For
                Dim scen = _case.AddScenario(name, template)
                For Each other In sources
                    ' Only src stays active. For example, with sources A, B and C, "A only"
                    ' ignores B and C.
                    scen.GetSourceData(other.UID).Ignored = other IsNot src
                Next
            Next
            ' ScenManager(0) exists here: after a clear, the first source's scenario is always
            ' added because the list was empty.
            If Not _case.ScenManager.Contains(template) Then _case.CurrentScenario = _case.ScenManager(0)
        End Sub

#Region "Per-user settings"
        ''' <summary>The saved Quick Access Toolbar tool ids; empty when none were saved.</summary>
        Public Function GetQATList() As List(Of String)
            Dim file = Path.Combine(SettingsFolder, "qat.txt")
            ' Blank lines are dropped, and a missing file yields an empty list.
            Return If(IO.File.Exists(file), IO.File.ReadAllLines(file).Where(Function(l) l <> "").ToList(), New List(Of String))
        End Function

        Public Sub UpdateQATConfigFile(ids As List(Of String))
            ' Creating an existing folder does nothing, so every save can call this.
            Directory.CreateDirectory(SettingsFolder)
            File.WriteAllLines(Path.Combine(SettingsFolder, "qat.txt"), ids)
        End Sub

        ''' <summary>Saves the flowsheet labels (one per line: name|label|label...) for new cases.</summary>
        Public Sub UpdateLabelConfigFile()
            Directory.CreateDirectory(SettingsFolder)
            File.WriteAllLines(Path.Combine(SettingsFolder, "labels.txt"),
                GetPreferences().CustomerLabelList.Select(Function(l) String.Join("|", {l.LabelName}.Concat(l.LabelUnitList))))
        End Sub

        Friend Shared Function ReadLabelConfig() As List(Of CustomerLabel)
            Dim file = Path.Combine(SettingsFolder, "labels.txt")
            If Not IO.File.Exists(file) Then Return New List(Of CustomerLabel)
            ' The first field is the label name and the remaining fields are its units. A line
            ' without '|' gives an empty unit list.
            Return IO.File.ReadAllLines(file).Where(Function(l) l <> "").Select(Function(l) l.Split("|"c)).
                Select(Function(p) New CustomerLabel With {.LabelName = p(0), .LabelUnitList = New ObjectModel.ObservableCollection(Of String)(p.Skip(1))}).ToList()
        End Function
#End Region

        ''' <summary>
        ''' Re-raises the case's events from the application, so listeners stay subscribed when the
        ''' case is replaced.
        ''' </summary>
        Private Sub CaseNodeAdded(sender As Object, node As UnitOperationBase) Handles _case.NodeAdded
            RaiseEvent NodeAdded(sender, node)
        End Sub

        Private Sub CaseNodeDeleted(sender As Object, node As UnitOperationBase) Handles _case.NodeDeleted
            RaiseEvent NodeDeleted(sender, node)
        End Sub

        Private Sub CaseNodeUpdated(sender As Object, nodes As List(Of UnitOperationBase)) Handles _case.NodeUpdated
            RaiseEvent NodeUpdated(sender, nodes)
        End Sub

        Private Sub CaseNodeRenamed(node As UnitOperationBase, oldName As String) Handles _case.NodeRenamed
            RaiseEvent NodeRenamed(node, oldName)
        End Sub
    End Class

End Namespace
