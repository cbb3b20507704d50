Namespace Dialogs

    ''' <summary>
    ''' Shows the running program's product name and version.
    ''' </summary>
    Public Class AboutDialog
        Inherits Form

        Public Sub New()
            Text = "About " & Util.AssemblyInfo.Product()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(280, 100)
            ' The text is two lines: the product name, then "Version" and the application's
            ' product version.
            Dim info As New Label With {.Bounds = New Rectangle(12, 12, 256, 40),
                .Text = String.Format("{0}{1}Version {2}", Util.AssemblyInfo.Product(), Environment.NewLine, Application.ProductVersion)}
            ' The left edge 193 is 280 - 12 - 75, so the button's right edge lines up with the
            ' label's at 268; its DialogResult closes the dialog when it is shown modally.
            Dim ok As New Button With {.Bounds = New Rectangle(193, 65, 75, 23), .Text = "OK", .DialogResult = DialogResult.OK}
            Controls.AddRange(New Control() {info, ok})
            AcceptButton = ok
        End Sub

    End Class

End Namespace
