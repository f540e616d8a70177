Imports AspenTech.Visualisation.CommonShell

''' <summary>One data logger: its size, sample interval and variables; opens its strip chart or data view, or deletes it.</summary>
Public Class DataLoggerChild
    Inherits UserControl

    ''' <summary>
    ''' Raised only after the user confirmed and the logger was removed, so the host can close this
    ''' view.
    ''' </summary>
    Public Event ButtonDeleteClick()
    Public Event ShowStripChartScreen()
    Public Event ShowHistoricalScreen(data As DataLoggerObject)
    ''' <summary>The logger changed: its open chart and data view are rebuilt.</summary>
    Public Event RefreshScreen(data As DataLoggerObject)

    Public Property MainWindow As CommonShellWindow
    Private ReadOnly _data As DataLoggerObject

    Public Sub New(loggerName As String)
        ' First throws if no logger has this name, so the name must already exist in the solver's
        ' list.
        _data = FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects.First(Function(l) l.Name = loggerName)
        Dim body As New StackPanel With {.Margin = New Thickness(8)}
        ' NameOf yields just the member name, so each binding path is a plain property of _data,
        ' here LoggerSize.
        body.Children.Add(Field("Logger size (points)", NameOf(_data.LoggerSize)))
        body.Children.Add(Field("Sample interval (hh:mm:ss)", NameOf(_data.SampleInterval)))
        body.Children.Add(New Label With {.Content = "Variables"})
        body.Children.Add(New ListBox With {.ItemsSource = _data.VariableHistoryList, .DisplayMemberPath = "VariableReference.TagForPlotLegend", .MinHeight = 120})
        body.Children.Add(DataLogger.Row(DataLogger.NewButton("Variables...", AddressOf PickVariables),
            DataLogger.NewButton("Strip Chart", Sub() RaiseEvent ShowStripChartScreen()),
            DataLogger.NewButton("Historical", Sub() RaiseEvent ShowHistoricalScreen(_data)),
            DataLogger.NewButton("Delete", AddressOf DeleteLogger)))
        Content = body
    End Sub

    Private Function Field(label As String, path As String) As DockPanel
        Dim box As New TextBox With {.MinWidth = 120}
        ' ValidatesOnExceptions shows a value the setter rejects as a validation error instead of
        ' throwing. NotifyOnSourceUpdated makes SourceUpdated fire only after a value was actually
        ' written to _data.
        box.SetBinding(TextBox.TextProperty, New Binding(path) With {.Source = _data, .ValidatesOnExceptions = True, .NotifyOnSourceUpdated = True})
        AddHandler box.SourceUpdated, Sub()
                                          FlarenetApplication.Instance.CurrentCase.IsDirty = True
                                          RaiseEvent RefreshScreen(_data)
                                      End Sub
        Dim row As New DockPanel With {.Margin = New Thickness(0, 2, 0, 2)}
        row.Children.Add(New Label With {.Content = label, .Width = 170})
        row.Children.Add(box)
        Return row
    End Function

    Private Sub PickVariables()
        Dim dlg As New VariablesNavigator(_data, MainWindow) With {.FlagAdd = True, .Owner = MainWindow}
        ' Screens are refreshed only when the picker closes with True. Cancel or closing the
        ' window leaves them as they are.
        If dlg.ShowDialog().GetValueOrDefault() Then RaiseEvent RefreshScreen(_data)
    End Sub

    Private Sub DeleteLogger()
        ' Any answer other than Yes leaves the logger untouched.
        If MessageBox.Show("Delete the data logger " & _data.Name & "?", "Data Logger", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        DataLogger.Delete(_data, MainWindow)
        ' Raised after Delete has already removed the logger and closed its screens.
        RaiseEvent ButtonDeleteClick()
    End Sub
End Class
