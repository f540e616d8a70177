' Navigator tree node that, before showing its screen, turns the data logger name into a pane name
' and passes the options to the base node's show logic.
Imports AspenTech.Visualisation.CommonShell

Public Class DataloggerNode
    Inherits SimpleNavigatorTreeNode
    Private _DataLoggerName As String
    Public Property DataLoggerName() As String
        Get
            Return _DataLoggerName
        End Get
        Set(ByVal value As String)
            _DataLoggerName = value
        End Set
    End Property
    ''' <summary>
    ''' Translate the DataLoggerName into a PaneName.
    ''' </summary>
    Protected Overrides Sub InternalExecuteShowScreen(ByVal options As ShowScreenOptions)
        If options Is Nothing Then
            options = New ShowScreenOptions()
        End If
        ' A name starting with a space keeps the pane name as supplied; otherwise "Flare Gas"
        ' gives pane "StripChartFlare_Gas".
        If (DataLoggerName.IndexOf(" ") <> 0) Then
            options.PaneName = "StripChart" + DataLoggerName.Replace(" ", "_").Trim
        End If

        MyBase.InternalExecuteShowScreen(options)
    End Sub
End Class
