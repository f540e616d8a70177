''' <summary>The dynamic run's clock: step, display interval and end time (0 runs until stopped) in seconds; Reset goes back to time 0 with the logged data cleared.</summary>
Public Class Integrator
    Inherits DialogWindow

    ''' <summary>
    ''' Raised after the integrator's own Reset has run, so listeners see time 0 and the cleared
    ''' data.
    ''' </summary>
    Public Event ResetClick()
    Private ReadOnly _values As DynamicValue()
    Private ReadOnly _boxes As New List(Of TextBox)

    Public Sub New(ig As FlarenetFramework.Integrator)
        MyBase.New("Integrator")
        ' This order must match the three labels below and the indexes in Apply: 0 is the step, 1
        ' is the display interval and 2 is the end time.
        _values = {ig.StepSize, ig.DisplayInterval, ig.EndTime}
        Dim now As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
        now.SetBinding(TextBlock.TextProperty, New Binding("Value") With {.Source = ig.CurrentTime})
        AddRow("Current time (s)", now)
        For Each t In {"Step size (s)", "Display interval (s)", "End time (s, 0: none)"}
            ' The box count before Add is used as the index, so the first label gets StepSize, the
            ' second DisplayInterval and the third EndTime.
            _boxes.Add(AddTextBox(t, CStr(_values(_boxes.Count).Value)))
        Next
        AddButton("Reset", Sub()
                               ig.Reset()
                               RaiseEvent ResetClick()
                           End Sub)
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim v(2) As Double
        For i = 0 To 2
            ' The step and display interval must be above 0. The end time may be 0. For example, a
            ' step of 0 is refused, and an end time of 0 is accepted.
            If Not Double.TryParse(_boxes(i).Text, v(i)) OrElse v(i) < 0 OrElse (i < 2 AndAlso v(i) = 0) Then Return Refuse("The step and the display interval must be positive, the end time 0 or more.")
        Next
        ' Values are written only after all three have parsed, so a refusal leaves every setting
        ' as it was.
        For i = 0 To 2
            _values(i).Value = v(i)
        Next
        Return True
    End Function
End Class
