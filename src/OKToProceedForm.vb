''' <summary>
''' Lists the vision features told to the operator (CVisionExecutor.Diagnosed, emptied here) and asks
''' whether to go on: Proceed sets OKToProceed, Abort leaves it False.
''' </summary>
Public Class OKToProceedForm
    Inherits Form

    ''' <summary>
    ''' This stays False unless Proceed is clicked. Abort, Esc and the window's close box all leave
    ''' it False.
    ''' </summary>
    Public Property OKToProceed As Boolean

    Public Sub New()
        Text = "Vision check"
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent

        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(10)}
        Dim list As New ListBox With {.Width = 600, .Height = 120, .HorizontalScrollbar = True}
        ' The list is copied before Diagnosed is emptied, so each form shows only the features
        ' diagnosed since the last form was built. Building the form empties the list even if the
        ' form is never shown.
        list.Items.AddRange(CVisionExecutor.Diagnosed.Select(Function(f) f.ToString()).ToArray())
        CVisionExecutor.Diagnosed.Clear()
        Dim proceed As New Button With {.Text = "Proceed", .DialogResult = DialogResult.OK}
        Dim abort As New Button With {.Text = "Abort", .DialogResult = DialogResult.Cancel}
        AddHandler proceed.Click, Sub() OKToProceed = True

        panel.Controls.Add(New Label With {.Text = "The camera does not see what the protocol expects:", .AutoSize = True})
        panel.Controls.Add(list)
        panel.Controls.Add(proceed)
        panel.Controls.Add(abort)
        Controls.Add(panel)
        ' Esc clicks Abort, so it closes the form with Cancel.
        CancelButton = abort
    End Sub
End Class
