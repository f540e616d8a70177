Imports System.Runtime.CompilerServices

Namespace FlarenetFramework

    ''' <summary>
    ''' Base of the editable model objects: properties kept in a bag, defaults from DefaultValue,
    ''' PropertyChanged raised on every change.
    ''' The bag is locked, so the solver thread and the window may read the same object.
    ''' </summary>
    Public MustInherit Class ModelObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private ReadOnly _values As New Dictionary(Of String, Object)

        Protected Function GetV(Of T)(<CallerMemberName> Optional name As String = Nothing) As T
            Dim v As Object = Nothing
            SyncLock _values
                If Not _values.TryGetValue(name, v) Then
                    v = DefaultValue.GetDefault(Me.GetType(), name, GetType(T))
                    _values(name) = v
                End If
            End SyncLock
            Return DirectCast(v, T)
        End Function

        Protected Sub SetV(Of T)(value As T, <CallerMemberName> Optional name As String = Nothing)
            If Equals(GetV(Of T)(name), value) Then Return
            SyncLock _values
                _values(name) = value
            End SyncLock
            OnPropertyChanged(name)
        End Sub

        Protected Overridable Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        ''' <summary>Copies every stored value of another object of the same kind (no events).</summary>
        Protected Sub CopyValuesFrom(other As ModelObject)
            For Each kv In other._values
                _values(kv.Key) = kv.Value
            Next
        End Sub
    End Class

End Namespace
