''' <summary>Sets, changes or (with an empty new password) clears the current case's password; Unlock asks for it when the case is opened.</summary>
Public Class PasswordEditor
    Inherits DialogWindow

    Private ReadOnly _old, _new, _confirm As PasswordBox

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>unlock: asks only for the current password.</summary>
    Private Sub New(unlock As Boolean)
        MyBase.New("Case Password")
        If FlarenetApplication.Instance.CurrentCase.Password <> "" Then _old = AddRow("Current password", New PasswordBox())
        If unlock Then Return
        _new = AddRow("New password (empty clears)", New PasswordBox())
        _confirm = AddRow("Confirm new password", New PasswordBox())
    End Sub

    ''' <summary>True when the opened current case has no password or the user gives it; False when the user cancels.</summary>
    Public Shared Function Unlock(owner As Window) As Boolean
        Return FlarenetApplication.Instance.CurrentCase.Password = "" OrElse New PasswordEditor(True) With {.Owner = owner}.ShowDialog() = True
    End Function

    Protected Overrides Function Apply() As Boolean
        Dim c = FlarenetApplication.Instance.CurrentCase
        If _old IsNot Nothing AndAlso _old.Password <> c.Password Then Return Refuse("The current password is wrong.")
        If _new Is Nothing Then Return True
        If _new.Password <> _confirm.Password Then Return Refuse("The new password and its confirmation differ.")
        c.Password = _new.Password
        c.IsDirty = True
        Return True
    End Function
End Class
