''' <summary>The current case's description; for a new case it is the first form shown.</summary>
Public Class DocumentationEditor
    Inherits DialogWindow

    Private ReadOnly _text As TextBox

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(isNewCase As Boolean)
        MyBase.New(If(isNewCase, "New Case - Description", "Case Description"))
        _text = AddTextBox("Description", FlarenetApplication.Instance.CurrentCase.Description, 12)
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim c = FlarenetApplication.Instance.CurrentCase
        If c.Description <> _text.Text Then
            c.Description = _text.Text
            c.IsDirty = True
        End If
        Return True
    End Function
End Class
