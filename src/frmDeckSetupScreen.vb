Imports System.IO

''' <summary>
''' Shows the pages of a screen one at a time with Previous / Next, then Continue (OK), or Abort
''' (Cancel), which sets IsAbort. LEXdlg_Picture_presentation_dialog shows its pages through this
''' form too.
''' </summary>
Public Class frmDeckSetupScreen
    Inherits Form

    Public IsAbort As Boolean

    ''' <summary>
    ''' The field is Protected so that a subclass can relabel it. LEXdlg_Picture_presentation_dialog
    ''' renames it "Cancel" while keeping the IsAbort handler.
    ''' </summary>
    Protected m_AbortButton As New Button With {.Text = "Abort", .DialogResult = DialogResult.Cancel, .TabIndex = 1}
    Private m_Pages As New List(Of CImagePage)
    ''' <summary>
    ''' This is the index of the page shown. With no pages it stays 0 even though there is no page
    ''' 0.
    ''' </summary>
    Private m_PageIndex As Integer
    Private m_Picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
    Private m_Description As New Label With {.Dock = DockStyle.Bottom, .Height = 60}
    Private m_PageLabel As New Label With {.AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}
    Private m_PreviousButton As New Button With {.Text = "Previous"}
    Private m_NextButton As New Button With {.Text = "Next"}

    Public Sub New()
        Size = New Size(800, 600)
        StartPosition = FormStartPosition.CenterScreen
        AddHandler m_AbortButton.Click, Sub() IsAbort = True
        AddHandler m_PreviousButton.Click, Sub() ShowPage(m_PageIndex - 1)
        AddHandler m_NextButton.Click, Sub() ShowPage(m_PageIndex + 1)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        ' From the right edge the buttons read Abort, Continue, Next, Previous, then the page
        ' label.
        buttons.Controls.AddRange({m_AbortButton, New Button With {.Text = "Continue", .DialogResult = DialogResult.OK, .TabIndex = 0},
                                   m_NextButton, m_PreviousButton, m_PageLabel})
        ' The filled picture is added first so that it takes the room the docked description and
        ' buttons leave.
        Controls.AddRange({m_Picture, m_Description, buttons})
    End Sub

    ''' <summary>
    ''' Loads the pages of folder\screenName, each a PictureN.jpg with its description in TextN.txt,
    ''' in the order of N, and shows the first.
    ''' </summary>
    Public Sub SetUserScreen(ByVal screenName As String, ByVal folder As String, ByVal appName As String)
        Text = appName
        m_Pages.Clear()
        ' GetFiles does not promise any order, so the pages are sorted by number below.
        For Each f As String In Directory.GetFiles(Path.Combine(folder, screenName), "Picture*.jpg")
            ' N is the text after "Picture". A name such as Picture.jpg or PictureA.jpg makes CInt
            ' throw, which ends the load.
            Dim number As Integer = CInt(Path.GetFileNameWithoutExtension(f).Substring("Picture".Length))
            ' The image is built from the file's bytes, so the jpg is not kept open the way
            ' Image.FromFile keeps it. A missing TextN.txt throws FileNotFoundException.
            m_Pages.Add(New CImagePage With {.AppName = appName, .ImageFile = f, .ImagePageNumber = number,
                                             .DeckImage = Image.FromStream(New MemoryStream(File.ReadAllBytes(f))),
                                             .Description = File.ReadAllText(Path.Combine(folder, screenName, "Text" & number & ".txt"))})
        Next
        ' The sort is numeric, so Picture10 follows Picture2, where name order would put it first.
        m_Pages.Sort(Function(a, b) a.ImagePageNumber.CompareTo(b.ImagePageNumber))
        ShowPage(0)
    End Sub

    ''' <summary>
    ''' The buttons are set before the guard, so with no pages both stay disabled, and the picture
    ''' and text keep whatever they held.
    ''' </summary>
    Private Sub ShowPage(ByVal index As Integer)
        m_PageIndex = index
        m_PreviousButton.Enabled = index > 0
        ' With 3 pages at index 2, Previous is enabled and Next is disabled. The buttons therefore
        ' keep index between 0 and Count - 1.
        m_NextButton.Enabled = index < m_Pages.Count - 1
        If index >= m_Pages.Count Then Return
        m_Picture.Image = m_Pages(index).DeckImage
        m_Description.Text = m_Pages(index).Description
        ' The label counts from 1, so index 0 shows "Page 1 of 3".
        m_PageLabel.Text = "Page " & (index + 1) & " of " & m_Pages.Count
    End Sub
End Class
