''' <summary>Sets, changes or (with an empty new password) clears the current case's password.</summary>
Public Class PasswordEditor
    Inherits DialogWindow

    Private ReadOnly _old, _new, _confirm As PasswordBox

    Public Sub New()
        MyBase.New("Case Password")
        If FlarenetApplication.Instance.CurrentCase.Password <> "" Then _old = AddRow("Current password", New PasswordBox())
        _new = AddRow("New password (empty clears)", New PasswordBox())
        _confirm = AddRow("Confirm new password", New PasswordBox())
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim c = FlarenetApplication.Instance.CurrentCase
        If _old IsNot Nothing AndAlso _old.Password <> c.Password Then Return Refuse("The current password is wrong.")
        If _new.Password <> _confirm.Password Then Return Refuse("The new password and its confirmation differ.")
        c.Password = _new.Password
        c.IsDirty = True
        Return True
    End Function
End Class
