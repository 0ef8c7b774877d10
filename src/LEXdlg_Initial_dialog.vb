''' <summary>
''' The first dialog of a run: the phase text and the release in lbl_ReleaseID, over Continue (OK)
''' and Cancel (Cancel).
''' </summary>
Public Class LEXdlg_Initial_dialog
    Inherits Form

    Public lbl_ReleaseID As New Label With {.Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New(ByVal text As String)
        Me.Text = text
        Size = New Size(500, 250)
        StartPosition = FormStartPosition.CenterScreen
        Dim phase As New Label With {.Text = text, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                     .Font = New Font(Font.FontFamily, 20, FontStyle.Bold)}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.Add(New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .TabIndex = 1})
        buttons.Controls.Add(New Button With {.Text = "Continue", .DialogResult = DialogResult.OK, .TabIndex = 0})
        Controls.AddRange({phase, lbl_ReleaseID, buttons})
    End Sub
End Class
