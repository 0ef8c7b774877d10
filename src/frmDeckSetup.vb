''' <summary>
''' The start screen naming the application: Start (OK), or Abort, which sets IsAbort.
''' </summary>
Public Class frmDeckSetup
    Inherits Form

    ''' <summary>
    ''' This is set only by Abort. Closing the window with its close box also returns Cancel but
    ''' leaves IsAbort False.
    ''' </summary>
    Public IsAbort As Boolean

    Public Sub New(ByVal appName As String)
        Text = appName
        Size = New Size(500, 250)
        StartPosition = FormStartPosition.CenterScreen
        Dim name As New Label With {.Text = appName, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                    .Font = New Font(Font.FontFamily, 20, FontStyle.Bold)}
        Dim abortButton As New Button With {.Text = "Abort", .DialogResult = DialogResult.Cancel, .TabIndex = 1}
        AddHandler abortButton.Click, Sub() IsAbort = True
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        ' The panel flows right to left, so Abort is added first to sit at the right edge, with
        ' Start to its left.
        buttons.Controls.Add(abortButton)
        buttons.Controls.Add(New Button With {.Text = "Start", .DialogResult = DialogResult.OK, .TabIndex = 0})
        Controls.AddRange({name, buttons})
    End Sub
End Class
