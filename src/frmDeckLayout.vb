Imports System.IO

Namespace Global.DeckConfirmation
    ''' <summary>
    ''' Shows the operator what the deck must hold in one major step: the step's name, a table of
    ''' its locations and, when the deck layout folder holds StepName.jpg, that picture. Confirm
    ''' closes it; Abort also sets g_ApplicationAborted.
    ''' </summary>
    Public Class frmDeckLayout
        Inherits Form

        Private ReadOnly m_StepLabel As New Label With {.Dock = DockStyle.Top, .Height = 32, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 14)}
        Private ReadOnly m_Table As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .GridLines = True, .FullRowSelect = True}
        Private ReadOnly m_Picture As New PictureBox With {.Dock = DockStyle.Right, .Width = 480, .SizeMode = PictureBoxSizeMode.Zoom, .Visible = False}
        Private WithEvents m_ConfirmButton As New Button With {.Text = "Confirm", .DialogResult = DialogResult.OK}
        Private WithEvents m_AbortButton As New Button With {.Text = "Abort", .DialogResult = DialogResult.Abort}

        Public Sub New()
            Text = "Deck Confirmation"
            Size = New Size(1000, 640)
            StartPosition = FormStartPosition.CenterScreen
            For Each column As String In {"Location", "Consumable", "Location type", "Stacked", "Lid"}
                m_Table.Columns.Add(column, 100)
            Next
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            buttons.Controls.AddRange({m_AbortButton, m_ConfirmButton})
            ' The filled table is added first so that it takes the room the others leave.
            Controls.AddRange({m_Table, m_Picture, buttons, m_StepLabel})
            AcceptButton = m_ConfirmButton
        End Sub

        ''' <summary>Fills the form with the deck of majorStep.</summary>
        Public Sub PrepareContentForDisplay(ByVal folder As String, ByVal majorStep As Integer, ByVal population As CDeckPopulation)
            Dim deck As CDeck = population.DeckList(majorStep)
            Text = population.ApplicationName & " - Deck Confirmation"
            m_StepLabel.Text = deck.StepName
            For Each location As CDeckLocation In deck.DeckLayoutList.Values
                m_Table.Items.Add(New ListViewItem({location.DeckPosition, location.ConsumableName, location.LocationType.ToString(),
                                                    CStr(location.NumberOfStackedConsumables), CStr(location.Lid)}))
            Next
            Dim picture As String = Path.Combine(folder, deck.StepName & ".jpg")
            If File.Exists(picture) Then
                m_Picture.Image = Image.FromFile(picture)
                m_Picture.Visible = True
            End If
        End Sub

        Private Sub m_AbortButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_AbortButton.Click
            MainModule._maestro.SetGlobalVariableValue("g_ApplicationAborted", True)
        End Sub
    End Class
End Namespace
