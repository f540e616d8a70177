Imports System.Reflection
Imports System.Text.RegularExpressions
Imports FlarenetFramework.Common

''' <summary>
''' The editable fields of model objects, found by reflection: the scalar read/write properties (shown in display units
''' where the property has a Unit attribute) and, for source data, one mole fraction "x:component" per case component.
''' </summary>
Public Class ModelFields
    Private Const Fraction As String = "x:"
    Private Shared ReadOnly Skip As String() = {"UID", "Dirty"}
    Private Shared ReadOnly Scalars As Type() = {GetType(String), GetType(Double), GetType(Integer), GetType(Boolean)}
    Private Shared ReadOnly Cache As New Dictionary(Of Type, List(Of PropertyInfo))

    Private Shared Function Properties(t As Type) As List(Of PropertyInfo)
        SyncLock Cache
            Dim list As List(Of PropertyInfo) = Nothing
            If Not Cache.TryGetValue(t, list) Then
                list = t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.GetSetMethod() IsNot Nothing AndAlso
                    p.GetIndexParameters().Length = 0 AndAlso Not Skip.Contains(p.Name) AndAlso (p.PropertyType.IsEnum OrElse Scalars.Contains(p.PropertyType))).
                    OrderBy(Function(p) If(p.Name = "Name", 0, 1)).ToList()
                Cache(t) = list
            End If
            Return list
        End SyncLock
    End Function

    Private Shared Function Prop(obj As Object, key As String) As PropertyInfo
        Return Properties(obj.GetType()).FirstOrDefault(Function(p) p.Name = key)
    End Function

    Public Shared Function Keys(obj As Object) As List(Of String)
        Dim list = Properties(obj.GetType()).Select(Function(p) p.Name).ToList()
        Dim c = FlarenetApplication.Instance.CurrentCase
        If TypeOf obj Is SourceData AndAlso c IsNot Nothing Then list.AddRange(c.Components.Select(Function(k) Fraction & k.Name))
        Return list
    End Function

    ''' <summary>The field's type, or Nothing when obj has no such field.</summary>
    Public Shared Function ValueType(obj As Object, key As String) As Type
        If key.StartsWith(Fraction) Then Return If(TypeOf obj Is SourceData, GetType(Double), Nothing)
        Return Prop(obj, key)?.PropertyType
    End Function

    Public Shared Function UnitType(obj As Object, key As String) As en_UnitType
        Return If(key.StartsWith(Fraction), en_UnitType.None, UnitConverter.UnitTypeOf(obj.GetType(), key))
    End Function

    Public Shared Function UnitText(obj As Object, key As String) As String
        Return If(key.StartsWith(Fraction), "mole frac", UnitConverter.UnitText(UnitType(obj, key)))
    End Function

    Public Shared Function Caption(obj As Object, key As String, Optional withUnit As Boolean = True) As String
        Dim text = If(key.StartsWith(Fraction), key.Substring(Fraction.Length), Regex.Replace(key, "(?<=[a-z])(?=[A-Z])", " ")), unit = UnitText(obj, key)
        Return text & If(withUnit AndAlso unit <> "", " [" & unit & "]", "")
    End Function

    ''' <summary>The choices of an enum field or a pipe's size and schedule; Nothing for a free field.</summary>
    Public Shared Function Options(obj As Object, key As String) As List(Of EnumItem)
        Dim t = ValueType(obj, key)
        If t IsNot Nothing AndAlso t.IsEnum Then Return GetEnumItems(t)
        Dim p = TryCast(obj, Pipe), list As List(Of String) = Nothing
        If p IsNot Nothing AndAlso key = "NominalSize" Then list = DataServices.PipeDataService.NominalSizes(p.Material)
        If p IsNot Nothing AndAlso key = "Schedule" Then list = DataServices.PipeDataService.SchedulesOf(p.Material, p.NominalSize)
        Return list?.Select(Function(s) New EnumItem With {.Description = s, .Value = s}).ToList()
    End Function

    Public Shared Function GetValue(obj As Object, key As String) As Object
        If key.StartsWith(Fraction) Then
            Dim x As Double
            DirectCast(obj, SourceData).Composition.TryGetValue(key.Substring(Fraction.Length), x)
            Return x
        End If
        Dim v = Prop(obj, key).GetValue(obj), q = UnitType(obj, key)
        Return If(q = en_UnitType.None, v, UnitConverter.ToDisplay(q, CDbl(v)))
    End Function

    ''' <summary>Display input (text, enum value or number) as the field's type, still in display units; numbers are read in the invariant culture, as the bindings show them. Throws when it does not parse.</summary>
    Public Shared Function Parse(obj As Object, key As String, value As Object) As Object
        Dim t = ValueType(obj, key)
        If t Is GetType(String) Then Return If(value, "").ToString()
        If value Is Nothing OrElse value.ToString().Trim() = "" Then Throw New FormatException("A value is required.")
        If t.IsEnum Then Return If(TypeOf value Is String, [Enum].Parse(t, CStr(value), True), [Enum].ToObject(t, value))
        Dim v = Convert.ChangeType(value, t, Globalization.CultureInfo.InvariantCulture)
        If key.StartsWith(Fraction) AndAlso (CDbl(v) < 0 OrElse CDbl(v) > 1) Then Throw New FormatException("A mole fraction lies between 0 and 1.")
        Return v
    End Function

    ''' <summary>Sets a field from display input. The model marks itself modified; a mole fraction marks the current scenario and case.</summary>
    Public Shared Sub SetValue(obj As Object, key As String, value As Object)
        Dim v = Parse(obj, key, value)
        If key.StartsWith(Fraction) Then
            DirectCast(obj, SourceData).Composition(key.Substring(Fraction.Length)) = CDbl(v)
            Dim c = FlarenetApplication.Instance.CurrentCase
            If c IsNot Nothing AndAlso Not c.ScenManager.IsDirtyDisabled Then
                c.CurrentScenario.Dirty = True
                c.IsDirty = True
            End If
            Return
        End If
        Dim q = UnitType(obj, key)
        Prop(obj, key).SetValue(obj, If(q = en_UnitType.None, v, UnitConverter.FromDisplay(q, CDbl(v))))
    End Sub

    ''' <summary>The binding path of a row field (indexer, with the path's special characters escaped).</summary>
    Public Shared Function PathOf(key As String) As String
        Return "[" & Regex.Replace(key, "[\[\],^()]", "^$0") & "]"
    End Function
End Class

''' <summary>
''' One grid row over some model objects (a source and its data in the current scenario, a pipe, a scenario...). Its
''' indexer reads and writes their fields by key in display units; "key?" gives the field's choices, and "key@n" only the
''' field whose unit type is n. Every write changes the model at once and raises Edited.
''' </summary>
Public Class ModelRow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Edited(row As ModelRow, key As String)

    Public Sub New(ParamArray objects As Object())
        Me.Objects = objects
    End Sub

    Public ReadOnly Property Objects As Object()

    ''' <summary>The object holding the field, and the field's bare key.</summary>
    Public Function Owner(ByRef key As String) As Object
        Dim parts = key.Split("@"c)
        key = parts(0)
        Dim k = key
        Return Objects.FirstOrDefault(Function(o) ModelFields.ValueType(o, k) IsNot Nothing AndAlso
                                          (parts.Length = 1 OrElse CInt(ModelFields.UnitType(o, k)).ToString() = parts(1)))
    End Function

    Default Public Property Item(key As String) As Object
        Get
            Dim choices = key.EndsWith("?"), k = key.TrimEnd("?"c)
            Dim o = Owner(k)
            If o Is Nothing Then Return Nothing
            Return If(choices, ModelFields.Options(o, k), ModelFields.GetValue(o, k))
        End Get
        Set(value As Object)
            Dim k = key, o = Owner(k)
            If o Is Nothing Then Return
            ModelFields.SetValue(o, k, value)
            Refresh()
            RaiseEvent Edited(Me, k)
        End Set
    End Property

    Public Sub Refresh()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Item[]"))
    End Sub
End Class

''' <summary>
''' The staged edits of an editor over several rows: a field shows the rows' common value (Nothing when they differ),
''' a write is checked and kept, and Apply writes the kept values to every row.
''' </summary>
Public Class EditBuffer
    Public Event Changed()

    Public Sub New(rows As List(Of ModelRow))
        Me.Rows = rows
    End Sub

    Public ReadOnly Property Rows As List(Of ModelRow)
    Public ReadOnly Property Pending As New Dictionary(Of String, Object)
    Public ReadOnly Property Invalid As New HashSet(Of String)

    ''' <summary>The fields of the first row's objects; Name only when there is one row.</summary>
    Public Function Keys() As List(Of String)
        Return Rows(0).Objects.SelectMany(Function(o) ModelFields.Keys(o)).Distinct().Where(Function(k) Rows.Count = 1 OrElse k <> "Name").ToList()
    End Function

    Default Public Property Item(key As String) As Object
        Get
            If Pending.ContainsKey(key) Then Return Pending(key)
            If key.EndsWith("?") Then Return Rows(0)(key)
            Dim values = Rows.Select(Function(r) r(key)).Distinct().ToList()
            Return If(values.Count = 1, values(0), Nothing)
        End Get
        Set(value As Object)
            Try
                Pending(key) = ModelFields.Parse(Rows(0).Owner(key), key, value)
                Invalid.Remove(key)
            Catch
                Invalid.Add(key)
                Throw
            Finally
                RaiseEvent Changed()
            End Try
        End Set
    End Property

    Public Sub Apply()
        For Each r In Rows
            For Each kv In Pending
                r(kv.Key) = kv.Value
            Next
        Next
    End Sub
End Class
