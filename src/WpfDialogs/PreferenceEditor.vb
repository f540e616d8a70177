Imports FlarenetFramework.Common

''' <summary>Edits the preferences (the case's when a case is open, else the application's).</summary>
Public Class PreferenceEditor
    Inherits DialogWindow

    Private ReadOnly _pref As Preference
    Private ReadOnly _units, _priority As ComboBox
    Private ReadOnly _decimals, _workDir As TextBox
    Private ReadOnly _phases, _compress As CheckBox

    Public Sub New(pref As Preference, caseLoaded As Boolean, owner As Window)
        MyBase.New(If(caseLoaded, "Case Preferences", "Application Preferences"))
        Me.Owner = owner
        _pref = pref
        ' Units offers values of 0 and up, and priority only values above 0. Each combo is read
        ' back by SelectedValue in Apply.
        _units = AddEnumCombo("Units", pref.Units, Function(v) v >= 0)
        _decimals = AddTextBox("Results decimal places", pref.ResultsDecimals.ToString())
        _workDir = AddTextBox("Work folder", pref.WorkDir)
        _priority = AddEnumCombo("Dynamic refresh priority", pref.Priority, Function(v) v > 0)
        _phases = AddCheck("View phase properties", pref.ViewPhaseProperties = en_ViewPhaseProperties.View)
        _compress = AddCheck("Compress case files", pref.FileCompression = en_FileCompression.True)
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim decimals As Integer
        ' All checks run before any field is written, so a refused entry leaves the preference
        ' unchanged. For example, "11", "-1" and "2.5" are refused, and "4" is accepted.
        If Not Integer.TryParse(_decimals.Text, decimals) OrElse decimals < 0 OrElse decimals > 10 Then Return Refuse("Decimal places must be a whole number from 0 to 10.")
        ' An empty work folder is allowed. Any other text must name an existing directory.
        If _workDir.Text <> "" AndAlso Not IO.Directory.Exists(_workDir.Text) Then Return Refuse("The work folder does not exist.")
        ' The edits go straight into the Preference object passed in, which is the case's or the
        ' application's depending on the caller.
        _pref.Units = CType(SelectedValue(_units), en_Units)
        _pref.ResultsDecimals = decimals
        _pref.WorkDir = _workDir.Text
        _pref.Priority = CType(SelectedValue(_priority), Threading.DispatcherPriority)
        ' A checked box maps to the View or True enum value, and anything else maps to No_View or
        ' False.
        _pref.ViewPhaseProperties = If(_phases.IsChecked, en_ViewPhaseProperties.View, en_ViewPhaseProperties.No_View)
        _pref.FileCompression = If(_compress.IsChecked, en_FileCompression.True, en_FileCompression.False)
        Return True
    End Function
End Class
