''' <summary>What a palette button drags onto the flowsheet: the unit operation type to create and its image.</summary>
Public Class DragItem
    ''' <summary>imageIndex names the image variant; the flowsheet draws the one given.</summary>
    Public Sub New(dataType As Type, icon As Image, imageIndex As Integer)
        Me.DataType = dataType
        Me.Icon = icon
    End Sub

    Public ReadOnly Property DataType As Type
    Public ReadOnly Property Icon As Image
End Class
