' Navigator tree node that, before showing its screen, turns its screen name into the pane name in
' the show options and then runs the base node's show logic.
Imports AspenTech.Visualisation.CommonShell

Public Class PipeNode
    Inherits SimpleNavigatorTreeNode


    Private m_ScreenName As String

    Public Property ScreenName() As String
        Get
            Return m_ScreenName
        End Get
        Set(ByVal value As String)
            m_ScreenName = value
        End Set
    End Property

    ''' <summary>
    ''' Translate the ScreenName into a PaneName.
    ''' </summary>
    Protected Overrides Sub InternalExecuteShowScreen(ByVal options As ShowScreenOptions)
        If options Is Nothing Then
            options = New ShowScreenOptions()
        End If
        ' A name starting with a space keeps the pane name as supplied; otherwise "Relief Header"
        ' gives pane "Relief_Header".
        If (ScreenName.IndexOf(" ") <> 0) Then
            options.PaneName = ScreenName.Replace(" ", "_").Trim
        End If

        MyBase.InternalExecuteShowScreen(options)
    End Sub
End Class
