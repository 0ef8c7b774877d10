''' <summary>
''' Counts TimeRemain seconds down once a second, showing the time left under DelayTimeTitle, and
''' closes itself at zero (OK). Stop sets StopDelay and closes it at once (Cancel). It closes by
''' setting DialogResult, not with Close: under Mono a modal dialog of another thread (the
''' permanent display) disables this form, and Close ignores a disabled form.
''' </summary>
Public Class LEXdlg_Delay_Time_dialog
    Inherits Form

    ''' <summary>Seconds to count down, as text; a value that is not a number throws here.</summary>
    Public WriteOnly Property TimeRemain As String
        Set(ByVal value As String)
            m_Seconds = CInt(value)
        End Set
    End Property
    Public DelayTimeTitle As String
    Public StopDelay As Boolean

    Private m_Seconds As Integer
    Private m_TimeLabel As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private WithEvents m_Timer As New Timer With {.Interval = 1000}

    Public Sub New()
        Size = New Size(400, 200)
        StartPosition = FormStartPosition.CenterScreen
        m_TimeLabel.Font = New Font(Font.FontFamily, 24, FontStyle.Bold)
        Dim stopButton As New Button With {.Text = "Stop", .Dock = DockStyle.Bottom}
        AddHandler stopButton.Click, Sub()
                                         StopDelay = True
                                         DialogResult = DialogResult.Cancel
                                     End Sub
        Controls.AddRange({m_TimeLabel, stopButton})
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Text = DelayTimeTitle
        ShowTimeLeft()
        m_Timer.Start()
        MyBase.OnLoad(e)
    End Sub

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        m_Seconds -= 1
        ShowTimeLeft()
        If m_Seconds <= 0 Then DialogResult = DialogResult.OK
    End Sub

    Private Sub ShowTimeLeft()
        m_TimeLabel.Text = TimeSpan.FromSeconds(Math.Max(m_Seconds, 0)).ToString()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        m_Timer.Stop()
        MyBase.OnFormClosed(e)
    End Sub
End Class
