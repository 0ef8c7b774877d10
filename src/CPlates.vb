''' <summary>
''' Reads the plate layout sheet and has the operator confirm it. B1 holds the number of sample
''' columns; from row 3 down to the first empty A cell, one row per plate column: A plate name,
''' B deck ID, C plate column (1 to 12), D reagent column, E reagent name, F volume per well (ul).
''' </summary>
Public Class CPlates
    ''' <summary>Owner of the confirmation dialog.</summary>
    Public Property HostWindow As IWin32Window
    ''' <summary>Named in the confirmation dialog.</summary>
    Public Property ExcelWorkBookName As String
    ''' <summary>True when the operator cancelled the confirmation.</summary>
    Public Property IsCancel As Boolean
    Public Property NumberOfColumns As Integer
    ''' <summary>One entry per plate name, in the order of the sheet.</summary>
    Public Property PlateList As List(Of CPlateLayout)

    ''' <summary>
    ''' Reads sheetName of fileName into NumberOfColumns and PlateList, then shows the plates for
    ''' confirmation: with isShowSimplePlateInfo one line per plate, else its reagents too. A
    ''' missing sheet throws.
    ''' </summary>
    Public Sub ReadPlateLayoutSpreadSheet(ByVal fileName As String, ByVal sheetName As String, ByVal isShowSimplePlateInfo As Boolean)
        PlateList = New List(Of CPlateLayout)
        ReadWorksheet(fileName, sheetName,
            Sub(oSheet As Object)
                If oSheet Is Nothing Then Throw New ArgumentException("Workbook " & fileName & " has no sheet " & sheetName & ".")
                NumberOfColumns = CInt(oSheet.Cells(1, 2).Value)
                Dim row As Integer = 3
                While oSheet.Cells(row, 1).Value IsNot Nothing
                    Dim plateName As String = CStr(oSheet.Cells(row, 1).Value)
                    Dim plate As CPlateLayout = PlateList.FirstOrDefault(Function(p) p.PlateName = plateName)
                    If plate Is Nothing Then
                        plate = New CPlateLayout With {.PlateName = plateName, .PlateDeckID = CStr(oSheet.Cells(row, 2).Value)}
                        PlateList.Add(plate)
                    End If
                    Dim volume As Double = CDbl(oSheet.Cells(row, 6).Value)
                    plate.Columns.Add(New CPlateColumn With {.PlateColumn = CInt(oSheet.Cells(row, 3).Value),
                                                             .ReagentColumn = CStr(oSheet.Cells(row, 4).Value),
                                                             .ReagentName = CStr(oSheet.Cells(row, 5).Value),
                                                             .VolumePerWell = volume,
                                                             .WellVolumes = Enumerable.Repeat(volume, 8).ToArray()})
                    row += 1
                End While
            End Sub)
        IsCancel = Not ConfirmPlates(isShowSimplePlateInfo)
    End Sub

    ''' <summary>Shows the plates over HostWindow; True when the operator clicks Continue.</summary>
    Private Function ConfirmPlates(ByVal isShowSimplePlateInfo As Boolean) As Boolean
        Dim lines As New List(Of String)
        For Each plate As CPlateLayout In PlateList
            lines.Add(plate.PlateName & " at " & plate.PlateDeckID)
            If Not isShowSimplePlateInfo Then
                For Each reagent In plate.Columns.GroupBy(Function(c) c.ReagentColumn)
                    lines.Add("    Reagent " & reagent.Key & " " & reagent.First.ReagentName & ": columns " & _
                              String.Join(", ", reagent.Select(Function(c) c.PlateColumn).OrderBy(Function(c) c)) & ", " & _
                              reagent.First.VolumePerWell & " ul per well")
                Next
            End If
        Next
        Using dialog As New Form With {.Text = "Plate layout", .Width = 520, .Height = 400, .StartPosition = FormStartPosition.CenterParent}
            Dim heading As New Label With {.Dock = DockStyle.Top, .Height = 40, .Text = "Workbook " & ExcelWorkBookName & _
                                           ", " & NumberOfColumns & " sample columns. Please confirm the plates:"}
            Dim list As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, _
                                          .Text = String.Join(Environment.NewLine, lines)}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim continueButton As New Button With {.Text = "Continue", .DialogResult = DialogResult.OK}
            buttons.Controls.AddRange(New Control() {cancelButton, continueButton})
            dialog.Controls.AddRange(New Control() {list, heading, buttons})
            dialog.AcceptButton = continueButton
            dialog.CancelButton = cancelButton
            dialog.ActiveControl = continueButton
            Return dialog.ShowDialog(HostWindow) = DialogResult.OK
        End Using
    End Function
End Class
