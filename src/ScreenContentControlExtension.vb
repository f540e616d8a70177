' Extends ScreenContentControl with a test for whether the screen is currently shown in the
' shell's active window.
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Unity

Namespace Global.AspenTech.Visualisation.CommonShell
Public Module ScreenContentControlExtension


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetIsPresented(screen As ScreenContentControl) As Boolean

        If screen Is Nothing Then
            Throw New ArgumentNullException("screen")
        End If

        ' The shell is resolved on every call, and the active window must be a CommonShellWindow
        ' or the cast throws.
        Dim shell = screen.UnityContainer.Resolve(Of IShellApplication)()
        Dim window = DirectCast(shell.ActiveWindow, CommonShellWindow)
        ' IIf returns Object, which is converted to Boolean on return; it is true when any screen
        ' in the window equals this one.
        Return IIf(window.FindScreen(Function(p) p.Equals(screen)) Is Nothing, False, True)

    End Function

End Module
End Namespace
