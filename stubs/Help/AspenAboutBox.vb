' Stand-in for the about box component (ASPENABOUTBOXLib): a plain window showing the program's name,
' versions and copyright years.
Namespace ASPENABOUTBOXLib

    Public Class AspenAboutBox
        Public Property AppName As String
        Public Property AppVersion As String
        Public Property ExternalVersion As String
        Public Property BeginCopyDate As String
        Public Property EndCopyDate As String

        Public Sub Show()
            Using form As New Form With {.Text = "About " & AppName, .Width = 320, .Height = 180, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                         .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                form.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter,
                    .Text = String.Format("{0} {1}{2}Version {3}{2}Copyright © {4}-{5}", AppName, ExternalVersion, Environment.NewLine, AppVersion, BeginCopyDate, EndCopyDate)})
                form.Controls.Add(ok)
                form.AcceptButton = ok
                form.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
