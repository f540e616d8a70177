''' <summary>
''' Opens dynamic mode: rates the scenarios the user picks (UpdateScenarioEvent; the owner calls
''' GenerateScenariosFinalDataGrid when the run ends) and shows their summary. Closing it other than by Finish raises
''' DynamicAssistantWizardCanceled, which returns the case to steady state.
''' </summary>
Public Class DynamicAssistantWizard
    Inherits DialogWindow

    Public Event UpdateScenarioEvent(scenarios As List(Of Scenario))
    Public Shared Event DynamicAssistantWizardCanceled(sender As Object)

    Private ReadOnly _picks As New ListBox With {.Height = 120}
    Private ReadOnly _summary As New ScenarioSummary With {.Height = 180, .Width = 560}
    Private ReadOnly _rate As New Button With {.Content = "Rate", .HorizontalAlignment = HorizontalAlignment.Left, .Width = 80}

    Public Sub New(window As Window)
        MyBase.New("Dynamic Assistant")
        Dim c = FlarenetApplication.Instance.CurrentCase
        For Each s As Scenario In c.GetScenarios()
            _picks.Items.Add(New CheckBox With {.Content = s.Name, .Tag = s, .IsChecked = s Is c.CurrentScenario})
        Next
        AddRow("Scenarios to rate first", _picks)
        AddRow("", _rate)
        AddRow("Rated scenarios", _summary)
        AddHandler _rate.Click, AddressOf Rate
        OkButton.Content = "Finish"
    End Sub

    Private Sub Rate()
        Dim list = _picks.Items.Cast(Of CheckBox)().Where(Function(b) b.IsChecked.GetValueOrDefault()).Select(Function(b) DirectCast(b.Tag, Scenario)).ToList()
        If list.Count = 0 Then
            Refuse("Pick a scenario to rate.")
            Return
        End If
        _rate.IsEnabled = False
        RaiseEvent UpdateScenarioEvent(list)
    End Sub

    ''' <summary>The rating ended: the summary shows the rated scenarios.</summary>
    Public Sub GenerateScenariosFinalDataGrid()
        _rate.IsEnabled = True
        _summary.RefreshData()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        If Not DialogResult.GetValueOrDefault() Then RaiseEvent DynamicAssistantWizardCanceled(Me)
    End Sub
End Class
