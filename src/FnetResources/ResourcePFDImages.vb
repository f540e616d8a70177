' The flowsheet images of the palette and the importers: blank placeholders for the Windows Forms flowsheet.
Public NotInheritable Class ResourcePFDImages
    ''' <summary>
    ''' AddNode finds an operation's image by reflection, reading the shared property named after
    ''' the operation's type plus "0", such as Pipe0 for Pipe. A type without a matching property
    ''' gets its own new blank 32 by 32 bitmap instead.
    ''' </summary>
    Public Shared ReadOnly Property Pipe0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property ReliefValve0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property ControlValve0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property Connector0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property Tee0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property OrificePlate0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property FlowBleed0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property HorizontalSeparator0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property VerticalSeparator0 As Bitmap = New Bitmap(32, 32)
    Public Shared ReadOnly Property FlareTip0 As Bitmap = New Bitmap(32, 32)
End Class
