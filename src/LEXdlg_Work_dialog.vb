''' <summary>
''' The work dialog: an upper and a lower text pane over Continue (OK) and Cancel (Cancel)
''' buttons. The button fields and PanelSingleLineText / LowerPanelText are set before ShowDialog
''' and applied when the dialog loads; a Nothing text leaves its pane as it is. The title is the
''' host's CurrentApplicationName.
''' </summary>
Public Class LEXdlg_Work_dialog
    Inherits Form

    Public LEXrtb_workDlg_Textpane_Upper As New RichTextBox With {.Dock = DockStyle.Top, .Height = 120, .ReadOnly = True}
    ''' <summary>
    ''' Not word-wrapped: Mono's RichTextBox fails laying out the wrapped lines of the workbook
    ''' summary.
    ''' </summary>
    Public LEXrtb_workDlg_Textpane_Lower As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .WordWrap = False}
    Public ContinueButtonVisibility As Boolean = True
    Public CancelButtonVisibility As Boolean = True
    Public ContinueButtonText As String = "Continue"
    Public CancelButtonText As String = "Cancel"
    ''' <summary>Shown large and centred in the upper pane.</summary>
    Public PanelSingleLineText As String
    ''' <summary>Shown as plain text in the lower pane.</summary>
    Public LowerPanelText As String

    Private m_ContinueButton As New Button With {.DialogResult = DialogResult.OK, .AutoSize = True}
    Private m_CancelButton As New Button With {.DialogResult = DialogResult.Cancel, .AutoSize = True, .TabIndex = 1}
    Private WithEvents m_AbortWatch As New Timer With {.Interval = 100}

    Public Sub New(ByVal host As Maestro)
        Text = host.CurrentApplicationName
        Size = New Size(800, 500)
        StartPosition = FormStartPosition.CenterScreen
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange({m_CancelButton, m_ContinueButton})
        Controls.AddRange({LEXrtb_workDlg_Textpane_Lower, LEXrtb_workDlg_Textpane_Upper, buttons})
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        m_ContinueButton.Visible = ContinueButtonVisibility
        m_ContinueButton.Text = ContinueButtonText
        m_CancelButton.Visible = CancelButtonVisibility
        m_CancelButton.Text = CancelButtonText
        If PanelSingleLineText IsNot Nothing Then
            LEXrtb_workDlg_Textpane_Upper.Text = PanelSingleLineText
            LEXrtb_workDlg_Textpane_Upper.SelectAll()
            LEXrtb_workDlg_Textpane_Upper.SelectionAlignment = HorizontalAlignment.Center
            LEXrtb_workDlg_Textpane_Upper.SelectionFont = New Font(Font.FontFamily, 24, FontStyle.Bold)
        End If
        If LowerPanelText IsNot Nothing Then
            LEXrtb_workDlg_Textpane_Lower.Text = LowerPanelText
        End If
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' LEX_ClosePermanentDisplay ends the permanent display by aborting the thread that shows it.
    ''' An abort waits while a Finally block runs, so the dialog runs in one: a timer sees the
    ''' request and closes the dialog, which is disposed before the abort goes on. Under Mono an
    ''' abort in the middle of a repaint leaves the X connection broken, and the window of an
    ''' aborted thread would stay open.
    ''' </summary>
    Public Shadows Function ShowDialog() As DialogResult
        Try
        Finally
            m_AbortWatch.Start()
            ShowDialog = MyBase.ShowDialog()
            m_AbortWatch.Stop()
            If AbortRequested() Then Dispose()
        End Try
    End Function

    Private Shared Function AbortRequested() As Boolean
        Return (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0
    End Function

    Private Sub m_AbortWatch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_AbortWatch.Tick
        If AbortRequested() Then DialogResult = DialogResult.Abort
    End Sub

    ''' <summary>
    ''' Sets the lower pane's Rtf. From a thread other than the dialog's, the call is passed to the
    ''' dialog's thread.
    ''' </summary>
    Public Sub SetTextOfLowerRTFBox(ByVal rtf As String)
        If InvokeRequired Then
            Invoke(New Action(Of String)(AddressOf SetTextOfLowerRTFBox), rtf)
        Else
            LEXrtb_workDlg_Textpane_Lower.Rtf = rtf
        End If
    End Sub
End Class
