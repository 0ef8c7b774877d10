Imports Modified_TruSEQ_DNA_Library_PrepMacros.vbproj

Public Class HostTests
    <Fact>
    Public Sub DrivesADialog()
        Dim f As New Form
        Dim b As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        f.Controls.Add(b)
        WhenShown(Of Form)(Sub(x) Click(x, "OK"))
        Assert.Equal(DialogResult.OK, f.ShowDialog())
    End Sub
End Class
