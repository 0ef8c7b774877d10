''' <summary>
''' Asks for the number of sample columns (1 to 12) and whether the adapters are pre-broadcast,
''' with OK (OK) and Cancel (Cancel).
''' </summary>
Public Class DlgSampleSetup
    Inherits Form

    ''' <summary>
    ''' The range is 1 to 12 and the dialog opens at 12. Setting Value outside that range throws
    ''' ArgumentOutOfRangeException, so SampleColumn's setter does too.
    ''' </summary>
    Private m_Columns As New NumericUpDown With {.Minimum = 1, .Maximum = 12, .Value = 12, .Location = New Point(200, 20)}
    Private m_PreBroadcast As New CheckBox With {.Text = "Pre-broadcast adapters", .AutoSize = True, .Location = New Point(20, 60)}

    Public Sub New()
        Text = "Sample Setup"
        Size = New Size(360, 180)
        StartPosition = FormStartPosition.CenterScreen
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        ' The panel flows right to left, so the first button added sits at the right edge. Cancel
        ' therefore appears to the right of OK. Each button's DialogResult closes the modal dialog
        ' with that result.
        buttons.Controls.Add(New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .TabIndex = 1})
        buttons.Controls.Add(New Button With {.Text = "OK", .DialogResult = DialogResult.OK})
        Controls.AddRange({New Label With {.Text = "Sample columns (1-12):", .AutoSize = True, .Location = New Point(20, 22)},
                           m_Columns, m_PreBroadcast, buttons})
    End Sub

    Public Property SampleColumn As Integer
        Get
            ' Value is a Decimal. CInt turns it into the whole column count that the caller reads
            ' after ShowDialog.
            Return CInt(m_Columns.Value)
        End Get
        Set(ByVal value As Integer)
            ' A value outside 1 to 12, such as 0 or 13, throws here rather than being clamped.
            m_Columns.Value = value
        End Set
    End Property

    Public Property IsPreBroadcastAdapters As Boolean
        Get
            Return m_PreBroadcast.Checked
        End Get
        Set(ByVal value As Boolean)
            m_PreBroadcast.Checked = value
        End Set
    End Property
End Class
