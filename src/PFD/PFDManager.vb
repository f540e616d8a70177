''' <summary>The diagram of a flowsheet form: the AddFlow control, its zoom, the scroll position last synchronised and the annotations' look.</summary>
Public Class PFDManager
    Private ReadOnly _form As PFDMainForm
    Public ReadOnly AddFlow1 As New AddFlow With {.Dock = DockStyle.Fill, .AllowDrop = True}
    Public Property Scroll_X As Integer
    Public Property Scroll_Y As Integer

    Friend Sub New(form As PFDMainForm)
        _form = form
        ' Ctrl+wheel zooms: the screen then puts the view back where it was before the wheel scrolled it.
        AddHandler AddFlow1.Scroll, Sub(s, e) If Control.ModifierKeys <> Keys.Control Then ScrollChanged()
    End Sub

    Public Property ZoomFactor As Double
        Get
            Return AddFlow1.ZoomFactor
        End Get
        Set(value As Double)
            AddFlow1.ZoomFactor = value
        End Set
    End Property

    Public Sub ScrollChanged()
        Scroll_X = AddFlow1.ScrollPosition.X
        Scroll_Y = AddFlow1.ScrollPosition.Y
    End Sub

    ''' <summary>Redraws an annotation's node with its text, font, size, style and colour.</summary>
    Public Sub UpdateAnnotation(ann As Annotation)
        Dim n = AddFlow1.Nodes.FirstOrDefault(Function(k) k.Tag Is ann)
        If n Is Nothing Then Return
        n.Font = New Font(ann.PfdFontName, Math.Max(1, ann.PfdFontSize), ann.PfdFontStyle)
        n.TextColor = ann.PfdColor
        n.Text = ann.Text
        n.Size = TextRenderer.MeasureText(If(ann.Text = "", " ", ann.Text), n.Font) + New Size(4, 4)
        _form.SaveLayout()
    End Sub
End Class
