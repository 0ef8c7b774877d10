''' <summary>
''' Reads the normalization sheet and lists its samples for the operator. B1 holds the total volume
''' (ul) and B2 the target concentration (ng/ul); from row 4 down to the first empty A cell: A sample
''' ID, B source well, C concentration (ng/ul).
''' </summary>
Public Class frmNorm
    Inherits Form

    ''' <summary>True unless the operator clicked Continue on a sheet that was read.</summary>
    Public Property IsCancel As Boolean = True
    Public Property NormalizationList As New List(Of CNorm)
    ''' <summary>Highest column among the source wells.</summary>
    Public Property NumberOfSampleColumns As Integer
    Public Property TotalVolume As Double

    ''' <summary>
    ''' Each sample takes total volume x target / concentration, rounded to 0.1 ul; a concentration
    ''' at or below the target takes the whole total volume. A sheet that can't be read is said in
    ''' the form, and Continue is then disabled.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal sheetName As String)
        Text = "Normalization"
        Width = 520
        Height = 400
        StartPosition = FormStartPosition.CenterParent
        Dim heading As New Label With {.Dock = DockStyle.Top, .Height = 40}
        Dim list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        list.Columns.Add("Sample", 150)
        list.Columns.Add("Source well", 100)
        list.Columns.Add("ng/ul", 100)
        list.Columns.Add("Volume (ul)", 100)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancelButton As New Button With {.Text = "Cancel"}
        Dim continueButton As New Button With {.Text = "Continue"}
        AddHandler cancelButton.Click, Sub() Close()
        AddHandler continueButton.Click, Sub()
                                             IsCancel = False
                                             Close()
                                         End Sub
        buttons.Controls.AddRange(New Control() {cancelButton, continueButton})
        Controls.AddRange(New Control() {list, heading, buttons})
        Me.CancelButton = cancelButton
        AcceptButton = continueButton
        ActiveControl = continueButton

        Try
            ReadWorksheet(fileName, sheetName,
                Sub(oSheet As Object)
                    If oSheet Is Nothing Then Throw New ArgumentException("Workbook " & fileName & " has no sheet " & sheetName & ".")
                    TotalVolume = CDbl(oSheet.Cells(1, 2).Value)
                    Dim target As Double = CDbl(oSheet.Cells(2, 2).Value)
                    Dim row As Integer = 4
                    While oSheet.Cells(row, 1).Value IsNot Nothing
                        Dim concentration As Double = CDbl(oSheet.Cells(row, 3).Value)
                        Dim sample As New CSample With {.SampleID = CStr(oSheet.Cells(row, 1).Value),
                                                        .SourceWellID = CStr(oSheet.Cells(row, 2).Value)}
                        If concentration <= target Then
                            sample.ConcentrationVolume = TotalVolume
                        Else
                            sample.ConcentrationVolume = Math.Round(TotalVolume * target / concentration, 1)
                        End If
                        NormalizationList.Add(New CNorm With {.SourceWellID = sample.SourceWellID, .Sample = sample})
                        Dim wellRow, wellCol As Integer
                        GetRowColBasedOnWellID(sample.SourceWellID, wellRow, wellCol)
                        NumberOfSampleColumns = Math.Max(NumberOfSampleColumns, wellCol)
                        list.Items.Add(New ListViewItem({sample.SampleID, sample.SourceWellID, CStr(concentration), CStr(sample.ConcentrationVolume)}))
                        row += 1
                    End While
                    heading.Text = fileName & ": " & NormalizationList.Count & " samples, " & TotalVolume & " ul at " & target & " ng/ul"
                End Sub)
        Catch ex As Exception
            heading.Text = "Unable to read sheet " & sheetName & " of " & fileName & ": " & ex.Message
            continueButton.Enabled = False
        End Try
    End Sub
End Class
