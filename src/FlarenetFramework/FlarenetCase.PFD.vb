Imports System.Drawing

Namespace FlarenetFramework

    Partial Public Class FlarenetCase
        ''' <summary>The flowsheet's node places, pipe routes and annotations, one per line (written and read by the PFD).</summary>
        Public Property PFDLayout As String = ""
    End Class

    ''' <summary>A text placed on the flowsheet.</summary>
    Public Class Annotation
        Public Property Text As String = ""
        Public Property PfdFontName As String = FlarenetApplication.Instance.GetPreferences().PfdFontName
        Public Property PfdFontSize As Single = FlarenetApplication.Instance.GetPreferences().PfdFontSize
        Public Property PfdColor As Color = FlarenetApplication.Instance.GetPreferences().PfdFontColor
        Public Property PfdFontStyle As FontStyle
    End Class

End Namespace
