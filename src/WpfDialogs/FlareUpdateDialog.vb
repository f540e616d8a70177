''' <summary>The updates offered after an older case was opened; only the asked ones are shown, Cancel chooses none.</summary>
Public Class FlareUpdateDialog
    Inherits DialogWindow

    ''' <summary>
    ''' Holds one entry per update that was asked. Updates that were not asked have no key here.
    ''' </summary>
    Private ReadOnly _checks As New Dictionary(Of String, CheckBox)

    Public Sub New(askApiRating As Boolean, askRecalcSources As Boolean, askRecalcNetwork As Boolean, askUpdateComponentDB As Boolean)
        MyBase.New("Update Case")
        Body.Children.Add(New TextBlock With {.Text = "This case was saved by an older version. Choose the updates to apply:", .Margin = New Thickness(4)})
        If askApiRating Then
            ' A single question adds two checks, ApiRating and ApiLiquid, which the caller reads
            ' separately.
            Ask("ApiRating", "Rate relief valves with the current API 520 method")
            Ask("ApiLiquid", "Use the current API liquid relief method")
        End If
        If askUpdateComponentDB Then Ask("ComponentDB", "Update the components from the component database")
        If askRecalcSources Then Ask("Sources", "Recalculate the sources' rated flows and outlet temperatures")
        If askRecalcNetwork Then Ask("Network", "Recalculate the network")
    End Sub

    Private Sub Ask(key As String, text As String)
        ' Every offered update starts ticked, so pressing OK straight away applies all of them.
        _checks(key) = AddCheck(text, True)
    End Sub

    Private Function Chosen(key As String) As Boolean
        ' True only when OK closed the dialog, the update was offered and its box is ticked.
        ' Cancel or an update not offered gives False, so read this after the dialog has closed.
        Return DialogResult.GetValueOrDefault() AndAlso _checks.ContainsKey(key) AndAlso _checks(key).IsChecked.GetValueOrDefault()
    End Function

    Public ReadOnly Property IsUpdateAPIRatingCode As Boolean
        Get
            Return Chosen("ApiRating")
        End Get
    End Property

    Public ReadOnly Property IsUpdateAPILiquidMethod As Boolean
        Get
            Return Chosen("ApiLiquid")
        End Get
    End Property

    Public ReadOnly Property IsRecalculateSources As Boolean
        Get
            Return Chosen("Sources")
        End Get
    End Property

    Public ReadOnly Property IsUpdateComponentDB As Boolean
        Get
            Return Chosen("ComponentDB")
        End Get
    End Property

    Public ReadOnly Property IsRecalculateNetwork As Boolean
        Get
            Return Chosen("Network")
        End Get
    End Property
End Class
