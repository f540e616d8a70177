Imports FlarenetFramework.Common

''' <summary>
''' Puts the picked candidate sources into a case's current scenario: a valve of that name and type is updated, one of
''' the other type is replaced, a missing one is added. Components are taken from the case, else from the component
''' database, else the user is asked (UnrecognizedPureComponent); one still unknown is left out with a warning.
''' </summary>
Public Class ImportSourceMapper
    Public Event AddUOToPFD(type As Integer, valveName As String)
    Public Event DeleteUOFromPFD(uo As UnitOperationBase)
    Public Event UpdateUOFromImportEvent(sender As Object, nodes As List(Of UnitOperationBase))
    Public Event UnrecognizedPureComponent(componentName As String)

    Public Sub Import(flareCase As FlarenetCase, sources As IEnumerable(Of ImportSource), sender As Object)
        Dim updated As New List(Of UnitOperationBase)
        Dim known As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each s In sources.Where(Function(x) x.Selected AndAlso x.Problem = "").ToList()
            Dim op = TryCast(flareCase.FindUnitOperation(s.Name), SourceBase)
            If op IsNot Nothing AndAlso (TypeOf op Is ReliefValve) <> (s.ValveType <> 0) Then
                RaiseEvent DeleteUOFromPFD(op)
                flareCase.DeleteUnitOperation(op, sender)
                op = Nothing
            End If
            Dim isNew = op Is Nothing
            If isNew Then op = If(s.ValveType = 0, CType(New ControlValve(), SourceBase), New ReliefValve())
            Dim d = flareCase.CurrentScenario.GetSourceData(op.UID)
            d.MassFlow = UnitConverter.FromDisplay(en_UnitType.MassFlow, s.MassFlow.Value, en_Units.SI)
            If s.Pressure.HasValue Then d.Pressure = UnitConverter.FromDisplay(en_UnitType.Pressure, s.Pressure.Value, en_Units.SI)
            If s.Temperature.HasValue Then d.Temperature = UnitConverter.FromDisplay(en_UnitType.Temperature, s.Temperature.Value, en_Units.SI)
            If s.Composition.Count > 0 Then d.Composition.Clear()
            For Each c In s.Composition
                If Not known.ContainsKey(c.Key) Then known(c.Key) = CaseComponent(flareCase, c.Key)
                If known(c.Key) Is Nothing Then
                    flareCase.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgWarning,
                        String.Format("{0}: the component {1} is unknown and was left out of the composition.", s.Name, c.Key), Nothing, s.Name))
                Else
                    d.Composition(known(c.Key)) = c.Value
                End If
            Next
            If isNew Then
                op.Name = s.Name
                flareCase.AddUnitOperation(op, sender)
                RaiseEvent AddUOToPFD(s.ValveType, op.Name)
            Else
                updated.Add(op)
            End If
        Next
        flareCase.ScenManager.SetDirtyStatus(True)
        If updated.Count > 0 Then RaiseEvent UpdateUOFromImportEvent(sender, updated)
    End Sub

    ''' <summary>The case's name of the component, adding it from the database or by asking the user; Nothing if still unknown.</summary>
    Private Function CaseComponent(flareCase As FlarenetCase, name As String) As String
        Dim find = Function() flareCase.Components.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        If find() Is Nothing Then
            Dim db = DataServices.ComponentDataService.Find(name)
            If db IsNot Nothing Then flareCase.AddComponent(db) Else RaiseEvent UnrecognizedPureComponent(name)
        End If
        Return find()?.Name
    End Function
End Class
