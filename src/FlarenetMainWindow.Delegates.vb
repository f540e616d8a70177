' Declares event delegate signatures for the main window: a dynamic-mode change handler that
' receives the sender, and four parameterless PFD zoom handlers.
Imports AspenTech.Visualisation.CommonShell

Partial Public Class FlarenetMainWindow
    Inherits CommonShellWindow

#Region "Events"
    Public Delegate Sub DynamicModeChangedEventHandler(ByVal sender As Object)
    Public Delegate Sub PFDDragZoomEventHandler()
    Public Delegate Sub PFDZoomAllEventHandler()
    Public Delegate Sub PFDZoomInEventHandler()
    Public Delegate Sub PFDZoomOutEventHandler()
#End Region

End Class
