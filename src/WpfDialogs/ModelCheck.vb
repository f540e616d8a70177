''' <summary>Runs the solver's start checks and data checks on the current case and lists what they find.</summary>
Public Class ModelCheck
    Inherits DialogWindow

    Public Sub New()
        MyBase.New("Model Check")
        ' Removes the second button, so only OK remains. It is relabelled Close and, with
        ' IsCancel, also answers Esc.
        Buttons.Children.RemoveAt(1)
        OkButton.Content = "Close"
        OkButton.IsCancel = True
        Dim solver = FlarenetApplication.Instance.GetSolver()
        Dim message As String = ""
        Dim lines As New List(Of String)
        If solver Is Nothing Then
            lines.Add("No case is open.")
        Else
            If solver.SensibleToStart(message, Nothing) Then lines.Add("The model is ready to run.")
            ' SensibleToStart returns its errors in message, one per line. They are split on CRLF
            ' or LF and each gets the prefix "Error: ".
            lines.AddRange(If(message, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(m) "Error: " & m))
            ' Only the MsgWarning findings of CheckModel are listed. Other error types from it are
            ' not shown.
            lines.AddRange(solver.CheckModel(Nothing).Where(Function(m) m.ErrorType = en_ErrorType.MsgWarning).Select(Function(m) "Warning: " & m.Message))
        End If
        AddRow("Findings", New ListBox With {.ItemsSource = lines, .Height = 240, .Width = 480})
    End Sub
End Class
